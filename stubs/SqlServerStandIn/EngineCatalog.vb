' Stand-in for Microsoft SQL Server: the catalog (side table __tsql_objects, sysobjects, sys.*,
' INFORMATION_SCHEMA, OBJECT_ID and friends), DDL (CREATE/ALTER/DROP of tables, views, procedures,
' functions, triggers, databases; sp_rename) and BACKUP/RESTORE of a database file.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace SqlServerStandIn

    Friend Class ColDef
        Public Name As String
        Public Type As TypeSpec
        Public NotNull As Boolean
        Public DefaultSql As String
        Public Pk As Boolean
        Public IsIdentity As Boolean
        ''' <summary>A computed column (Name AS expr): its SQLite expression when being created.</summary>
        Public Computed As String
        Public IsComputed As Boolean
    End Class

    Friend Class ModuleInfo
        Public Id As Long
        Public Name As String
        Public Type As String
        Public Definition As String
        Public Parent As String
    End Class

    Friend Module Catalog
        Private ReadOnly Names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "sysobjects", "syscolumns", "sysusers", "sysdatabases", "syscomments", "sys.objects", "sys.tables", "sys.views",
            "sys.procedures", "sys.triggers", "sys.columns", "sys.types", "sys.schemas", "sys.foreign_keys",
            "sys.foreign_key_columns", "sys.databases", "sys.sql_modules", "sys.all_objects", "sys.all_columns",
            "INFORMATION_SCHEMA.TABLES", "INFORMATION_SCHEMA.COLUMNS", "INFORMATION_SCHEMA.ROUTINES", "INFORMATION_SCHEMA.VIEWS"}

        Public Function IsCatalogName(n As String) As Boolean
            Return Names.Contains(n)
        End Function

        Public ReadOnly TypeIds As New Dictionary(Of String, Integer) From {
            {"int", 56}, {"bigint", 127}, {"smallint", 52}, {"tinyint", 48}, {"bit", 104}, {"decimal", 106}, {"numeric", 108},
            {"money", 60}, {"smallmoney", 122}, {"float", 62}, {"real", 59}, {"datetime", 61}, {"datetime2", 42},
            {"smalldatetime", 58}, {"date", 40}, {"time", 41}, {"datetimeoffset", 43}, {"char", 175}, {"varchar", 167},
            {"nchar", 239}, {"nvarchar", 231}, {"text", 35}, {"ntext", 99}, {"xml", 241}, {"binary", 173}, {"varbinary", 165},
            {"image", 34}, {"uniqueidentifier", 36}, {"timestamp", 189}, {"sql_variant", 98}}

        Public Function TypeDesc(t As String) As String
            Select Case t
                Case "U" : Return "USER_TABLE"
                Case "V" : Return "VIEW"
                Case "P" : Return "SQL_STORED_PROCEDURE"
                Case "FN" : Return "SQL_SCALAR_FUNCTION"
                Case "TF" : Return "SQL_TABLE_VALUED_FUNCTION"
                Case "IF" : Return "SQL_INLINE_TABLE_VALUED_FUNCTION"
                Case "TR" : Return "SQL_TRIGGER"
            End Select
            Return t
        End Function
    End Module

    Partial Friend Class EngineSession

        Private Shared Function Q(n As String) As String
            Return Translator.Q(n)
        End Function

        Private Function SchemaOf(schema As String, table As String) As String
            If Not String.IsNullOrEmpty(schema) Then Return schema
            If table.StartsWith("#") OrElse table.StartsWith("tv_") OrElse table.StartsWith("tvf_") Then Return "temp"
            Return "main"
        End Function

        ''' <summary>Columns of a table or view (Nothing when there is none), with the T-SQL types.</summary>
        Friend Function GetColumns(schema As String, table As String) As List(Of ColDef)
            Dim s = SchemaOf(schema, table)
            Dim p As New Dictionary(Of String, Object) From {{"@t", table}, {"@s", s}}
            Dim raw = RunQuery("SELECT name, type, ""notnull"", dflt_value, pk, hidden FROM pragma_table_xinfo(@t, @s)", p)
            If raw.Rows.Count = 0 Then
                If s = "main" AndAlso Not table.StartsWith("#") Then
                    raw = RunQuery("SELECT name, type, ""notnull"", dflt_value, pk, hidden FROM pragma_table_xinfo(@t, 'temp')", p)
                    s = "temp"
                End If
                If raw.Rows.Count = 0 Then Return Nothing
            End If
            Dim ident = RunQuery("SELECT idcol, idtype FROM " & s & ".__tsql_objects WHERE name = @t AND type = 'U' AND idcol IS NOT NULL", p)
            Dim idcol = If(ident.Rows.Count > 0, CStr(ident.Rows(0)(0)), Nothing)
            Dim list As New List(Of ColDef)
            For Each r In raw.Rows
                Dim c As New ColDef With {.Name = CStr(r(0)), .NotNull = CLng(r(2)) <> 0, .DefaultSql = If(NullOrDb(r(3)), Nothing, CStr(r(3))), .Pk = CLng(r(4)) > 0, .IsComputed = CLng(r(5)) <> 0}
                c.IsIdentity = idcol IsNot Nothing AndAlso c.Name.Equals(idcol, StringComparison.OrdinalIgnoreCase)
                c.Type = If(c.IsIdentity, TypeSpec.Parse(CStr(ident.Rows(0)(1))), TypeSpec.Parse(TextOf(r(1))))
                If c.Type Is Nothing Then c.Type = If(TextOf(r(1)).ToUpperInvariant().Contains("INT"), New TypeSpec("int"), New TypeSpec("nvarchar", -1))
                If c.IsIdentity Then c.NotNull = True
                list.Add(c)
            Next
            Return list
        End Function

        Friend Function TableExists(schema As String, name As String) As Boolean
            Dim master = If(schema = "temp", "temp.sqlite_master", schema & ".sqlite_master")
            Return RunQuery("SELECT 1 FROM " & master & " WHERE name = @n AND type IN ('table','view')", New Dictionary(Of String, Object) From {{"@n", name}}).Rows.Count > 0
        End Function

        Friend Function HasIdentity(schema As String, table As String) As Boolean
            Dim cols = GetColumns(schema, table)
            Return cols IsNot Nothing AndAlso cols.Any(Function(c) c.IsIdentity)
        End Function

        Private Sub SyncObjects(s As String)
            Dim master = If(s = "temp", "temp.sqlite_master", s & ".sqlite_master")
            Dim missing = Scalar("SELECT (SELECT COUNT(*) FROM " & master & " m WHERE m.type IN ('table','view') AND m.name NOT LIKE 'sqlite%' AND m.name NOT LIKE '\_\_tsql%' ESCAPE '\' AND NOT EXISTS (SELECT 1 FROM " & s & ".__tsql_objects o WHERE o.name = m.name AND o.type IN ('U','V'))) + " &
                                 "(SELECT COUNT(*) FROM " & s & ".__tsql_objects WHERE type IN ('U','V') AND name NOT IN (SELECT name FROM " & master & " WHERE type IN ('table','view')))")
            If CLng(missing) = 0 Then Return
            Exec("INSERT INTO " & s & ".__tsql_objects (name, type, created, modified) SELECT m.name, CASE m.type WHEN 'view' THEN 'V' ELSE 'U' END, @d, @d FROM " & master & " m " &
                 "WHERE m.type IN ('table','view') AND m.name NOT LIKE 'sqlite%' AND m.name NOT LIKE '\_\_tsql%' ESCAPE '\' AND NOT EXISTS (SELECT 1 FROM " & s & ".__tsql_objects o WHERE o.name = m.name AND o.type IN ('U','V'));" &
                 "DELETE FROM " & s & ".__tsql_objects WHERE type IN ('U','V') AND name NOT IN (SELECT name FROM " & master & " WHERE type IN ('table','view'));",
                 New Dictionary(Of String, Object) From {{"@d", Canon(DateTime.Now)}})
        End Sub

        Friend Function FindModule(name As String, ParamArray types As String()) As ModuleInfo
            EnsureOpen()
            Dim n = name
            Dim dot = n.LastIndexOf("."c)
            If dot >= 0 Then n = n.Substring(dot + 1)
            n = n.Trim("["c, "]"c)
            Dim raw = RunQuery("SELECT id, name, type, definition, parent FROM main.__tsql_objects WHERE name = @n AND type IN ('" & String.Join("','", types) & "')",
                               New Dictionary(Of String, Object) From {{"@n", n}})
            If raw.Rows.Count = 0 Then Return Nothing
            Dim r = raw.Rows(0)
            Return New ModuleInfo With {.Id = CLng(r(0)), .Name = CStr(r(1)), .Type = CStr(r(2)), .Definition = TextOf(r(3)), .Parent = If(NullOrDb(r(4)), Nothing, CStr(r(4)))}
        End Function

        Private Function ObjectsOf(s As String) As List(Of Object())
            SyncObjects(s)
            Return RunQuery("SELECT id, name, type, parent, definition, created, modified FROM " & s & ".__tsql_objects WHERE name NOT LIKE 'sqlite%' AND name NOT LIKE '\_\_tsql%' ESCAPE '\' ORDER BY id").Rows
        End Function

        ''' <summary>OBJECT_ID: the id from the side table, or NULL.</summary>
        Friend Function ObjectId(name As String, type As String) As Object
            Dim parts = Regex.Matches(name, "\[([^\]]*)\]|([^.\[\]]+)|(?<=\.)(?=\.)").Cast(Of Match)().Select(Function(m) If(m.Groups(1).Success, m.Groups(1).Value, m.Value.Trim())).ToList()
            If parts.Count = 0 Then Return DBNull.Value
            Dim obj = parts.Last()
            If obj.StartsWith("#") Then
                Dim n = Scalar("SELECT rowid FROM temp.sqlite_master WHERE type = 'table' AND name = @n", New Dictionary(Of String, Object) From {{"@n", obj}})
                Return If(NullOrDb(n), DBNull.Value, CObj(-1000L - CLng(n)))
            End If
            ' Only a three-part name picks another database. In a two-part name the schema is
            ' dropped, so 'other.t' finds the same object as 't', where SQL Server would give NULL
            ' for a schema that does not hold it.
            Dim s = If(parts.Count >= 3, SchemaFor(parts(0)), "main")
            SyncObjects(s)
            Dim r = RunQuery("SELECT id, type FROM " & s & ".__tsql_objects WHERE name = @n", New Dictionary(Of String, Object) From {{"@n", obj}})
            For Each row In r.Rows
                If String.IsNullOrEmpty(type) OrElse CStr(row(1)).Equals(type.Trim(), StringComparison.OrdinalIgnoreCase) Then Return row(0)
            Next
            Return DBNull.Value
        End Function

        Private Function ObjectRow(id As Object) As Object()
            If NullOrDb(id) Then Return Nothing
            Dim r = RunQuery("SELECT id, name, type, definition FROM main.__tsql_objects WHERE id = @i", New Dictionary(Of String, Object) From {{"@i", id}})
            Return If(r.Rows.Count > 0, r.Rows(0), Nothing)
        End Function

        ''' <summary>Built-in functions answered from the session: OBJECT_ID, DB_NAME, SCOPE_IDENTITY, ERROR_MESSAGE...</summary>
        Friend Function SessionFunction(u As String, v As List(Of Object)) As Object
            Dim a = Function(k As Integer) If(k < v.Count AndAlso Not NullOrDb(v(k)), TextOf(v(k)), Nothing)
            Select Case u
                Case "OBJECT_ID" : Return If(a(0) Is Nothing, DBNull.Value, ObjectId(a(0), a(1)))
                Case "OBJECT_NAME"
                    Dim r = ObjectRow(If(v.Count > 0, v(0), Nothing))
                    Return If(r Is Nothing, DBNull.Value, r(1))
                Case "OBJECT_DEFINITION"
                    Dim r = ObjectRow(If(v.Count > 0, v(0), Nothing))
                    Return If(r Is Nothing, DBNull.Value, r(3))
                Case "OBJECTPROPERTY"
                    Dim r = ObjectRow(If(v.Count > 0, v(0), Nothing))
                    If r Is Nothing Then Return DBNull.Value
                    Dim t = CStr(r(2))
                    Select Case If(a(1), "").ToLowerInvariant()
                        Case "isusertable", "istable" : Return If(t = "U", 1L, 0L)
                        Case "isview" : Return If(t = "V", 1L, 0L)
                        Case "isprocedure" : Return If(t = "P", 1L, 0L)
                        Case "istrigger" : Return If(t = "TR", 1L, 0L)
                        Case "isscalarfunction" : Return If(t = "FN", 1L, 0L)
                        Case "istablefunction" : Return If(t = "TF" OrElse t = "IF", 1L, 0L)
                    End Select
                    ' An unrecognised property name gives 0 here, while SQL Server returns NULL
                    ' for it.
                    Return 0L
                Case "DB_ID" : Return Engine.DatabaseId(If(a(0), dbName))
                Case "DB_NAME"
                    If a(0) Is Nothing Then Return dbName
                    For Each n In New String() {"master", "tempdb", "model", "msdb"}.Concat(Engine.DatabaseNames())
                        If Engine.DatabaseId(n).Equals(CInt(CLng(v(0)))) Then Return n
                    Next
                    Return DBNull.Value
                Case "COL_LENGTH"
                    Dim tn = a(0).Split("."c).Last().Trim("["c, "]"c)
                    Dim cols = GetColumns(Nothing, tn)
                    Dim c = If(cols Is Nothing, Nothing, cols.FirstOrDefault(Function(x) x.Name.Equals(a(1), StringComparison.OrdinalIgnoreCase)))
                    Return If(c Is Nothing, DBNull.Value, CObj(CLng(c.Type.ByteLength())))
                Case "IDENT_CURRENT"
                    Dim tn = a(0).Split("."c).Last().Trim("["c, "]"c)
                    ' This reads only main's sqlite_sequence, which gets a row at creation only
                    ' when the seed is not 1 (RegisterTable). So a table with seed 1 and no
                    ' inserts gives NULL here, where SQL Server returns the seed.
                    Return Scalar("SELECT seq FROM main.sqlite_sequence WHERE name = @n", New Dictionary(Of String, Object) From {{"@n", tn}})
                Case "SCOPE_IDENTITY" : Return Scope.ScopeIdentity
                ' SUSER_SNAME and the other login functions return a fixed login name whatever
                ' login the connection used. SQL Server reports the actual login.
                Case "SUSER_SNAME", "SUSER_NAME", "SYSTEM_USER" : Return "sa"
                ' USER_NAME and CURRENT_USER always give dbo, and any user id argument is ignored,
                ' unlike SQL Server.
                Case "USER_NAME", "CURRENT_USER" : Return "dbo"
                ' HOST_NAME gives the machine this engine runs on, whereas SQL Server reports the
                ' client's workstation name. APP_NAME below is fixed and ignores the Application
                ' Name the client put in its connection string.
                Case "HOST_NAME" : Return Environment.MachineName
                Case "APP_NAME" : Return ".Net SqlClient Data Provider"
                Case "SCHEMA_NAME" : Return "dbo"
                ' These ignore their arguments and always give 1. SQL Server returns NULL for
                ' unknown names, and IS_MEMBER or IS_SRVROLEMEMBER gives 0 for a group or role the
                ' user is not in.
                Case "SCHEMA_ID", "USER_ID", "SUSER_ID", "HAS_DBACCESS", "IS_MEMBER", "IS_SRVROLEMEMBER" : Return 1L
                ' Both only say whether a transaction is open. @@TRANCOUNT is 1 at any nesting
                ' depth, where SQL Server counts each BEGIN TRAN (two nested give 2). XACT_STATE
                ' never gives the -1 SQL Server uses for an uncommittable transaction.
                Case "XACT_STATE", "@@TRANCOUNT" : Return If(TranDepth > 0, 1L, 0L)
                Case "TYPE_NAME"
                    Dim kv = TypeIds.FirstOrDefault(Function(x) x.Value = CInt(CLng(v(0))))
                    Return If(kv.Key, DBNull.Value)
                Case "COLUMNPROPERTY"
                    Dim r = ObjectRow(v(0))
                    If r Is Nothing Then Return DBNull.Value
                    Dim c = GetColumns(Nothing, CStr(r(1)))?.FirstOrDefault(Function(x) x.Name.Equals(a(1), StringComparison.OrdinalIgnoreCase))
                    If c Is Nothing Then Return DBNull.Value
                    Select Case If(a(2), "").ToLowerInvariant()
                        Case "isidentity" : Return If(c.IsIdentity, 1L, 0L)
                        Case "allowsnull" : Return If(c.NotNull, 0L, 1L)
                        Case "precision" : Return CLng(If(c.Type.IsDecimal, c.Type.Precision, c.Type.Length))
                    End Select
                    Return DBNull.Value
                Case "DATABASEPROPERTYEX"
                    Select Case If(a(1), "").ToLowerInvariant()
                        ' The same collation and SIMPLE recovery come back for any name, even a
                        ' database that does not exist, where SQL Server returns NULL for an
                        ' unknown database.
                        Case "status" : Return If(Engine.DatabasePath(a(0)) Is Nothing, DBNull.Value, CObj("ONLINE"))
                        Case "collation" : Return "SQL_Latin1_General_CP1_CI_AS"
                        Case "recovery" : Return "SIMPLE"
                    End Select
                    Return DBNull.Value
                Case "SERVERPROPERTY"
                    Select Case If(a(0), "").ToLowerInvariant()
                        Case "productversion" : Return "15.0.2000.5"
                        Case "productlevel" : Return "RTM"
                        Case "edition" : Return "Developer Edition (64-bit)"
                        Case "engineedition" : Return 3L
                        Case "machinename", "servername" : Return Environment.MachineName
                        Case "collation" : Return "SQL_Latin1_General_CP1_CI_AS"
                        Case "isfulltextinstalled", "isclustered", "isintegratedsecurityonly" : Return 0L
                    End Select
                    Return DBNull.Value
                Case "ERROR_MESSAGE" : Return If(CurrentError Is Nothing, DBNull.Value, CObj(CurrentError.Message))
                Case "ERROR_NUMBER" : Return If(CurrentError Is Nothing, DBNull.Value, CObj(CLng(CurrentError.Number)))
                Case "ERROR_SEVERITY" : Return If(CurrentError Is Nothing, DBNull.Value, CObj(CLng(CurrentError.Severity)))
                Case "ERROR_STATE" : Return If(CurrentError Is Nothing, DBNull.Value, CObj(CLng(CurrentError.State)))
                ' ERROR_LINE is always 1 and ERROR_PROCEDURE always NULL. SQL Server gives the
                ' line of the failing statement and the name of the procedure or trigger it ran
                ' in.
                Case "ERROR_LINE" : Return If(CurrentError Is Nothing, DBNull.Value, CObj(1L))
                Case "ERROR_PROCEDURE" : Return DBNull.Value
            End Select
            Throw New TsqlError(195, "'" & u & "' is not a recognized built-in function name.")
        End Function

        ''' <summary>Fills a temporary table with a catalog view (sysobjects, sys.columns, INFORMATION_SCHEMA.COLUMNS...) and names it.</summary>
        Friend Function BuildCatalog(db As String, name As String) As String
            Dim key = name.ToLowerInvariant()
            If key = "sys.databases" OrElse key = "sysdatabases" Then db = Nothing
            Dim s = SchemaFor(db)
            Dim catName = If(db, dbName)
            Dim tname = "cat_" & s & "_" & Regex.Replace(key, "\W", "_")
            Dim defs As String
            Dim rows As New List(Of Object())
            Dim objs = If(key.Contains("databases"), Nothing, ObjectsOf(s))
            ' A catalogue view is built again only when the database's schema or objects changed since this session built it.
            Dim stamp = If(objs Is Nothing, Nothing, TextOf(Scalar("PRAGMA " & s & ".schema_version")) & "|" & String.Join(";", objs.Select(Function(o) TextOf(o(0)) & ":" & TextOf(o(6)))))
            Dim built As String = Nothing
            If stamp IsNot Nothing AndAlso CatalogStamps.TryGetValue(tname, built) AndAlso built = stamp Then Return tname
            Dim idOf = Function(n As String) objs.FirstOrDefault(Function(o) CStr(o(2)) = "U" AndAlso CStr(o(1)).Equals(n, StringComparison.OrdinalIgnoreCase))?(0)
            Dim objCols = "name nvarchar(128), object_id int, principal_id int, schema_id int, parent_object_id int, type char(2), type_desc nvarchar(60), create_date datetime, modify_date datetime, is_ms_shipped bit, is_published bit, is_schema_published bit"
            Dim objRow = Function(o As Object()) New Object() {o(1), o(0), DBNull.Value, 1L, If(NullOrDb(o(3)), 0L, If(idOf(CStr(o(3))), 0L)), o(2), TypeDesc(CStr(o(2))), o(5), o(6), 0L, 0L, 0L}
            Dim forCols = Sub(f As Action(Of Object(), ColDef, Integer))
                              For Each o In objs.Where(Function(x) CStr(x(2)) = "U" OrElse CStr(x(2)) = "V")
                                  Dim cols = GetColumns(s, CStr(o(1)))
                                  If cols Is Nothing Then Continue For
                                  For i = 0 To cols.Count - 1
                                      f(o, cols(i), i + 1)
                                  Next
                              Next
                          End Sub
            Dim charLen = Function(t As TypeSpec) As Object
                              If Not t.IsString AndAlso Not t.IsBinary Then Return DBNull.Value
                              If t.Name = "text" OrElse t.Name = "ntext" OrElse t.Name = "image" Then Return 2147483647L
                              Return CLng(If(t.Length = -2, 1, t.Length))
                          End Function
            Select Case key
                Case "sysobjects"
                    defs = "name nvarchar(128), id int, xtype char(2), uid smallint, info smallint, status int, parent_obj int, crdate datetime, type char(2), userstat smallint, sysstat smallint, refdate datetime, category int"
                    For Each o In objs
                        rows.Add({o(1), o(0), o(2), 1L, 0L, 0L, If(NullOrDb(o(3)), 0L, If(idOf(CStr(o(3))), 0L)), o(5), o(2), 0L, 0L, o(5), 0L})
                    Next
                Case "syscolumns"
                    defs = "name nvarchar(128), id int, xtype tinyint, xusertype smallint, length smallint, xprec tinyint, xscale tinyint, colid smallint, colorder smallint, isnullable int, iscomputed int, prec smallint, scale int, collation nvarchar(128)"
                    ' iscomputed is always 0 in syscolumns, even for a column that sys.columns
                    ' marks is_computed 1. SQL Server reports 1 in both.
                    forCols(Sub(o, c, i) rows.Add({c.Name, o(0), CLng(TypeIds(c.Type.Name)), CLng(TypeIds(c.Type.Name)), CLng(c.Type.ByteLength()), CLng(If(c.Type.IsDecimal, c.Type.Precision, 0)), CLng(c.Type.Scale), CLng(i), CLng(i), If(c.NotNull, 0L, 1L), 0L, CLng(If(c.Type.IsDecimal, c.Type.Precision, c.Type.ByteLength())), CLng(c.Type.Scale), If(c.Type.IsString, "SQL_Latin1_General_CP1_CI_AS", Nothing)}))
                Case "syscomments", "sys.sql_modules"
                    defs = If(key = "syscomments", "id int, colid smallint, text nvarchar(max)", "object_id int, colid smallint, definition nvarchar(max)")
                    For Each o In objs.Where(Function(x) Not NullOrDb(x(4)))
                        rows.Add({o(0), 1L, o(4)})
                    Next
                Case "sysusers"
                    defs = "uid smallint, name nvarchar(128), issqluser int"
                    rows.Add({1L, "dbo", 1L}) : rows.Add({2L, "guest", 1L})
                Case "sys.schemas"
                    defs = "name nvarchar(128), schema_id int, principal_id int"
                    rows.Add({"dbo", 1L, 1L}) : rows.Add({"guest", 2L, 2L}) : rows.Add({"INFORMATION_SCHEMA", 3L, 3L}) : rows.Add({"sys", 4L, 4L})
                Case "sys.databases", "sysdatabases"
                    defs = "name nvarchar(128), database_id int, dbid smallint, create_date datetime, crdate datetime, state_desc nvarchar(60), compatibility_level tinyint, collation_name nvarchar(128), recovery_model_desc nvarchar(60)"
                    For Each n In New String() {"master", "tempdb", "model", "msdb"}.Concat(Engine.DatabaseNames()).Distinct(StringComparer.OrdinalIgnoreCase)
                        Dim f = Engine.DatabasePath(n)
                        Dim d = Canon(If(f Is Nothing, New DateTime(2003, 4, 8), File.GetCreationTime(f)))
                        ' Every database reports compatibility level 150 and SIMPLE recovery. A
                        ' system database with no file gets a fixed creation date, unlike SQL
                        ' Server's real values.
                        rows.Add({n, Engine.DatabaseId(n), Engine.DatabaseId(n), d, d, "ONLINE", 150L, "SQL_Latin1_General_CP1_CI_AS", "SIMPLE"})
                    Next
                Case "sys.objects", "sys.all_objects"
                    defs = objCols
                    For Each o In objs : rows.Add(objRow(o)) : Next
                Case "sys.tables", "sys.views", "sys.procedures"
                    defs = objCols
                    Dim want = If(key = "sys.tables", "U", If(key = "sys.views", "V", "P"))
                    For Each o In objs.Where(Function(x) CStr(x(2)) = want) : rows.Add(objRow(o)) : Next
                Case "sys.triggers"
                    defs = "name nvarchar(128), object_id int, parent_class tinyint, parent_id int, type char(2), type_desc nvarchar(60), create_date datetime, modify_date datetime, is_disabled bit, is_instead_of_trigger bit"
                    For Each o In objs.Where(Function(x) CStr(x(2)) = "TR")
                        rows.Add({o(1), o(0), 1L, If(NullOrDb(o(3)), 0L, If(idOf(CStr(o(3))), 0L)), "TR", "SQL_TRIGGER", o(5), o(6), 0L, 0L})
                    Next
                Case "sys.columns", "sys.all_columns"
                    defs = "object_id int, name nvarchar(128), column_id int, system_type_id tinyint, user_type_id int, max_length smallint, precision tinyint, scale tinyint, collation_name nvarchar(128), is_nullable bit, is_identity bit, is_computed bit"
                    ' Every type that TypeSpec marks as integer gets precision 10. SQL Server
                    ' gives 3 for tinyint, 5 for smallint, 10 for int and 19 for bigint.
                    forCols(Sub(o, c, i) rows.Add({o(0), c.Name, CLng(i), CLng(TypeIds(c.Type.Name)), CLng(TypeIds(c.Type.Name)), CLng(c.Type.ByteLength()), CLng(If(c.Type.IsDecimal, c.Type.Precision, If(c.Type.IsInteger, 10, 0))), CLng(c.Type.Scale), If(c.Type.IsString, "SQL_Latin1_General_CP1_CI_AS", Nothing), If(c.NotNull, 0L, 1L), If(c.IsIdentity, 1L, 0L), If(c.IsComputed, 1L, 0L)}))
                Case "sys.types"
                    defs = "name nvarchar(128), system_type_id tinyint, user_type_id int, schema_id int, max_length smallint, precision tinyint, scale tinyint, is_nullable bit, is_user_defined bit"
                    For Each kv In TypeIds
                        Dim t = TypeSpec.Parse(kv.Key)
                        ' sys.types gives precision 38 to decimal types and 0 to all others, where
                        ' SQL Server lists per-type figures such as 10 for int and 53 for float.
                        rows.Add({kv.Key, CLng(kv.Value), CLng(kv.Value), 4L, CLng(t.ByteLength()), CLng(If(t.IsDecimal, 38, 0)), 0L, 1L, 0L})
                    Next
                Case "sys.foreign_keys", "sys.foreign_key_columns"
                    defs = If(key = "sys.foreign_keys", "name nvarchar(128), object_id int, schema_id int, parent_object_id int, referenced_object_id int, type char(2), type_desc nvarchar(60), delete_referential_action tinyint, update_referential_action tinyint",
                              "constraint_object_id int, constraint_column_id int, parent_object_id int, parent_column_id int, referenced_object_id int, referenced_column_id int")
                    For Each o In objs.Where(Function(x) CStr(x(2)) = "U")
                        Dim fks = RunQuery("SELECT id, seq, ""table"", ""from"", ""to"", on_delete FROM pragma_foreign_key_list(@t, @s)", New Dictionary(Of String, Object) From {{"@t", o(1)}, {"@s", s}})
                        Dim pcols = GetColumns(s, CStr(o(1)))
                        For Each fk In fks.Rows
                            ' Foreign keys get made-up object ids from the table id and SQLite's
                            ' key number, so table id 5, key 0 gives 100000000 + 500 + 0 =
                            ' 100000500. Their names are built as FK_table_referenced, because
                            ' declared constraint names are not kept.
                            Dim fid = 100000000L + CLng(o(0)) * 100 + CLng(fk(0))
                            Dim rid = If(idOf(CStr(fk(2))), 0L)
                            If key = "sys.foreign_keys" Then
                                ' update_referential_action is always 0, and delete only tells
                                ' CASCADE (1) from the rest. SET NULL and SET DEFAULT, which SQL
                                ' Server reports as 2 and 3, show as 0 here.
                                If CLng(fk(1)) = 0 Then rows.Add({"FK_" & CStr(o(1)) & "_" & CStr(fk(2)) & If(CLng(fk(0)) > 0, "_" & CStr(fk(0)), ""), fid, 1L, o(0), rid, "F", "FOREIGN_KEY_CONSTRAINT", If(CStr(fk(5)) = "CASCADE", 1L, 0L), 0L})
                            Else
                                Dim rcols = GetColumns(s, CStr(fk(2)))
                                Dim pc = pcols.FindIndex(Function(c) c.Name.Equals(CStr(fk(3)), StringComparison.OrdinalIgnoreCase)) + 1
                                Dim rc = If(rcols Is Nothing OrElse NullOrDb(fk(4)), 0, rcols.FindIndex(Function(c) c.Name.Equals(CStr(fk(4)), StringComparison.OrdinalIgnoreCase)) + 1)
                                rows.Add({fid, CLng(fk(1)) + 1, o(0), CLng(pc), rid, CLng(rc)})
                            End If
                        Next
                    Next
                Case "information_schema.tables"
                    defs = "TABLE_CATALOG nvarchar(128), TABLE_SCHEMA nvarchar(128), TABLE_NAME nvarchar(128), TABLE_TYPE varchar(10)"
                    For Each o In objs.Where(Function(x) CStr(x(2)) = "U" OrElse CStr(x(2)) = "V")
                        rows.Add({catName, "dbo", o(1), If(CStr(o(2)) = "U", "BASE TABLE", "VIEW")})
                    Next
                Case "information_schema.columns"
                    defs = "TABLE_CATALOG nvarchar(128), TABLE_SCHEMA nvarchar(128), TABLE_NAME nvarchar(128), COLUMN_NAME nvarchar(128), ORDINAL_POSITION int, COLUMN_DEFAULT nvarchar(4000), IS_NULLABLE varchar(3), DATA_TYPE nvarchar(128), CHARACTER_MAXIMUM_LENGTH int, CHARACTER_OCTET_LENGTH int, NUMERIC_PRECISION tinyint, NUMERIC_SCALE int, DATETIME_PRECISION smallint, CHARACTER_SET_NAME nvarchar(128), COLLATION_NAME nvarchar(128)"
                    forCols(Sub(o, c, i)
                                Dim cl = charLen(c.Type)
                                Dim octet = If(NullOrDb(cl), DBNull.Value, If(CLng(cl) < 0 OrElse CLng(cl) = 2147483647L, cl, CObj(CLng(c.Type.ByteLength()))))
                                ' Every date type gets DATETIME_PRECISION 3, where SQL Server
                                ' gives 0 for date and 7 for datetime2. Every string column gets
                                ' CHARACTER_SET_NAME iso_1, where SQL Server gives UNICODE for
                                ' nchar and nvarchar. Numeric types other than decimal, int,
                                ' bigint and float get precision 5 rather than their own figures.
                                rows.Add({catName, "dbo", o(1), c.Name, CLng(i), If(c.DefaultSql Is Nothing, Nothing, "(" & c.DefaultSql.Replace("tsql_", "") & ")"), If(c.NotNull, "NO", "YES"), c.Type.Name, cl, octet,
                                          If(c.Type.IsNumeric, CObj(CLng(If(c.Type.IsDecimal, c.Type.Precision, If(c.Type.Name = "int", 10, If(c.Type.Name = "bigint", 19, If(c.Type.Name = "float", 53, 5)))))), DBNull.Value),
                                          If(c.Type.IsNumeric, CObj(CLng(c.Type.Scale)), DBNull.Value), If(c.Type.IsDate, CObj(3L), DBNull.Value),
                                          If(c.Type.IsString, "iso_1", Nothing), If(c.Type.IsString, "SQL_Latin1_General_CP1_CI_AS", Nothing)})
                            End Sub)
                Case "information_schema.routines"
                    defs = "ROUTINE_CATALOG nvarchar(128), ROUTINE_SCHEMA nvarchar(128), ROUTINE_NAME nvarchar(128), ROUTINE_TYPE nvarchar(20), ROUTINE_DEFINITION nvarchar(4000), CREATED datetime, LAST_ALTERED datetime"
                    For Each o In objs.Where(Function(x) "P FN TF IF".Split(" "c).Contains(CStr(x(2))))
                        rows.Add({catName, "dbo", o(1), If(CStr(o(2)) = "P", "PROCEDURE", "FUNCTION"), o(4), o(5), o(6)})
                    Next
                Case "information_schema.views"
                    defs = "TABLE_CATALOG nvarchar(128), TABLE_SCHEMA nvarchar(128), TABLE_NAME nvarchar(128), VIEW_DEFINITION nvarchar(4000), CHECK_OPTION varchar(7), IS_UPDATABLE varchar(2)"
                    For Each o In objs.Where(Function(x) CStr(x(2)) = "V")
                        ' CHECK_OPTION is always NONE, since views are stored without WITH CHECK
                        ' OPTION. SQL Server shows CASCADE for a view created with it.
                        rows.Add({catName, "dbo", o(1), o(4), "NONE", "NO"})
                    Next
                Case "information_schema.parameters"
                    defs = ParameterColumns : rows = ParameterRows(objs, catName)
                Case Else
                    Throw New TsqlError(208, "Invalid object name '" & name & "'.")
            End Select
            MaterializeTemp(tname, defs.Split(","c).Select(Function(d) d.Trim().Split({" "c}, 2)).Select(Function(p) Tuple.Create(p(0), TypeSpec.Parse(p(1)))).ToList(), rows)
            If stamp IsNot Nothing Then CatalogStamps(tname) = stamp
            Return tname
        End Function

        ''' <summary>The catalogue views this session's connection holds, each with the state of the database it was built from.</summary>
        Private ReadOnly CatalogStamps As New Dictionary(Of String, String)

        ''' <summary>(Re)creates a temporary table with the given columns and rows.</summary>
        Friend Sub MaterializeTemp(tname As String, cols As List(Of Tuple(Of String, TypeSpec)), rows As IEnumerable(Of Object()))
            Exec("DROP TABLE IF EXISTS temp." & Q(tname))
            Exec("CREATE TEMP TABLE " & Q(tname) & " (" & String.Join(", ", cols.Select(Function(c) Q(c.Item1) & " " & c.Item2.SqliteDecl())) & ")")
            InsertRows("temp", tname, cols.Select(Function(c) c.Item1).ToList(), rows)
        End Sub

        Friend Function InsertRows(schema As String, table As String, cols As List(Of String), rows As IEnumerable(Of Object())) As Integer
            Dim target = If(String.IsNullOrEmpty(schema) OrElse schema = "main", "", schema & ".") & Q(table)
            Dim sql = "INSERT INTO " & target & " (" & String.Join(", ", cols.Select(Function(c) Q(c))) & ") VALUES (" & String.Join(", ", Enumerable.Range(0, cols.Count).Select(Function(i) "@r" & i)) & ")"
            Dim n = 0
            For Each r In rows
                Dim p As New Dictionary(Of String, Object)
                For i = 0 To cols.Count - 1
                    p("@r" & i) = If(i < r.Length, FromNet(r(i)), DBNull.Value)
                Next
                n += Exec(sql, p)
            Next
            Return n
        End Function

        ' ---------------------------------------------------------------- DDL

        Private Function NameTok(toks As List(Of Token)) As Token
            Return New Translator(Me).ResolveNames(toks)(0)
        End Function

        Private Shared Function TName(t As Token) As String
            Return If(t.Kind = TK.Name, t.Parts.Last(), t.Text)
        End Function

        Private Function TSchema(t As Token) As String
            Return SchemaOf(If(t.Kind = TK.Name, t.Schema, Nothing), TName(t))
        End Function

        Private Shared Function Qualified(schema As String, name As String) As String
            Return If(schema = "main", "", schema & ".") & Q(name)
        End Function

        ''' <summary>End index (exclusive) of a dotted name starting at i.</summary>
        Private Shared Function NameEnd(toks As List(Of Token), i As Integer) As Integer
            Dim j = i + 1
            While j < toks.Count AndAlso toks(j).IsOp(".")
                j += 1
                If j < toks.Count AndAlso (toks(j).Kind = TK.Word OrElse toks(j).Kind = TK.QIdent) Then j += 1
            End While
            Return j
        End Function

        Private Shared ReadOnly ColOptions As String() = {"IDENTITY", "NULL", "NOT", "CONSTRAINT", "DEFAULT", "PRIMARY", "UNIQUE", "REFERENCES", "CHECK", "COLLATE", "ROWGUIDCOL", "FOREIGN", "SPARSE", "FILESTREAM", "WITH", "INDEX", "CLUSTERED", "NONCLUSTERED"}

        ''' <summary>A T-SQL column definition as a ColDef (Unique/Fk/Seed in the ByRef arguments).</summary>
        Private Function ParseColumn(el As List(Of Token), ByRef seed As Long, ByRef extra As String, Optional prior As List(Of ColDef) = Nothing) As ColDef
            Dim c As New ColDef With {.Name = If(el(0).Kind = TK.Name, el(0).Parts.Last(), el(0).Text)}
            extra = ""
            If el.Count > 1 AndAlso el(1).IsWord("AS") Then
                Dim body = el.Skip(2).TakeWhile(Function(x) Not x.IsWord("PERSISTED", "NOT", "NULL", "CONSTRAINT", "PRIMARY", "UNIQUE")).ToList()
                c.Computed = New Translator(Me).Expr(body)
                While body.Count >= 2 AndAlso body(0).IsOp("(") AndAlso Translator.Match(body, 0) = body.Count - 1
                    body = body.GetRange(1, body.Count - 2)
                End While
                Dim src = If(body.Count = 1 AndAlso prior IsNot Nothing, prior.FirstOrDefault(Function(x) x.Name.Equals(TName(body(0)), StringComparison.OrdinalIgnoreCase)), Nothing)
                c.Type = If(src Is Nothing, Nothing, src.Type)
                c.IsComputed = True
                Return c
            End If
            Dim k = 1
            While k < el.Count AndAlso Not (el(k).Kind = TK.Word AndAlso ColOptions.Contains(el(k).U))
                k += 1
            End While
            Dim typeText = Translator.TokText(el.GetRange(1, k - 1))
            c.Type = TypeSpec.Parse(typeText)
            If c.Type Is Nothing Then Throw New TsqlError(2715, "Column, parameter, or variable #1: Cannot find data type " & typeText & ".")
            If (c.Type.IsString OrElse c.Type.IsBinary) AndAlso c.Type.Length = -2 Then c.Type.Length = 1
            While k < el.Count
                Dim t = el(k)
                Select Case t.U
                    Case "IDENTITY"
                        c.IsIdentity = True
                        seed = 1
                        If k + 1 < el.Count AndAlso el(k + 1).IsOp("(") Then
                            Dim j = Translator.Match(el, k + 1)
                            ' Only the seed is read from IDENTITY(seed, increment). The increment
                            ' is ignored and the column becomes SQLite AUTOINCREMENT, so
                            ' IDENTITY(1, 2) yields 1, 2, 3 instead of SQL Server's 1, 3, 5.
                            seed = CLng(Val(el(k + 2).Text)) * If(el(k + 2).IsOp("-"), -1, 1)
                            If el(k + 2).IsOp("-") Then seed = -CLng(Val(el(k + 3).Text))
                            k = j
                        End If
                    Case "NOT" : c.NotNull = True : k += 1
                    Case "CONSTRAINT" : k += 1
                    Case "DEFAULT"
                        Dim j = k + 1
                        While j < el.Count AndAlso Not (el(j).Kind = TK.Word AndAlso ColOptions.Contains(el(j).U))
                            j += 1
                        End While
                        c.DefaultSql = DefaultSql(el.GetRange(k + 1, j - k - 1), c.Type)
                        k = j - 1
                    Case "PRIMARY" : c.Pk = True : k += 1
                    Case "UNIQUE" : extra &= " UNIQUE"
                    Case "REFERENCES"
                        Dim j = NameEnd(el, k + 1)
                        extra &= " REFERENCES " & Q(TName(NameTok(el.GetRange(k + 1, j - k - 1))))
                        If j < el.Count AndAlso el(j).IsOp("(") Then
                            Dim m = Translator.Match(el, j)
                            extra &= " (" & String.Join(", ", el.GetRange(j + 1, m - j - 1).Where(Function(x) Not x.IsOp(",")).Select(Function(x) Q(x.Text))) & ")"
                            j = m + 1
                        End If
                        While j + 2 < el.Count AndAlso el(j).IsWord("ON")
                            Dim act = If(el(j + 2).IsWord("NO"), "NO ACTION", If(el(j + 2).IsWord("SET"), "SET " & el(j + 3).Text, el(j + 2).Text))
                            extra &= " ON " & el(j + 1).Text & " " & act
                            j += If(el(j + 2).IsWord("NO", "SET"), 4, 3)
                        End While
                        k = j - 1
                    ' Column CHECK constraints and WITH options are skipped, not enforced, while
                    ' SQL Server rejects rows that fail a CHECK. The only CHECK added is the
                    ' type-fit one from FitsCheck.
                    Case "CHECK", "WITH"
                        If k + 1 < el.Count AndAlso el(k + 1).IsOp("(") Then k = Translator.Match(el, k + 1)
                    Case "COLLATE"
                        If el(k + 1).Text.IndexOf("_CS", StringComparison.OrdinalIgnoreCase) >= 0 Then extra &= " COLLATE BINARY"
                        k += 1
                End Select
                k += 1
            End While
            Return c
        End Function

        Private Function DefaultSql(toks As List(Of Token), t As TypeSpec) As String
            Dim inner = toks
            While inner.Count >= 2 AndAlso inner(0).IsOp("(") AndAlso Translator.Match(inner, 0) = inner.Count - 1
                inner = inner.GetRange(1, inner.Count - 2)
            End While
            If inner.Count = 1 AndAlso inner(0).Kind = TK.Str Then
                Dim v = If(t.IsDate OrElse t.Name = "bit", ConvertTo(inner(0).Text, t, -1, DateFormat), inner(0).Text)
                Return If(TypeOf v Is String, "'" & CStr(v).Replace("'", "''") & "'", v.ToString())
            End If
            If inner.Count = 1 AndAlso inner(0).Kind = TK.Num OrElse inner.Count = 2 AndAlso inner(0).IsOp("-") AndAlso inner(1).Kind = TK.Num OrElse inner.Count = 1 AndAlso inner(0).IsWord("NULL") Then
                Return String.Join("", inner.Select(Function(x) x.Text))
            End If
            Dim tr As New Translator(Me)
            Return "(" & InlineParams(tr.Expr(inner), tr.Params) & ")"
        End Function

        ''' <summary>Puts parameter values into SQL as literals (views and defaults cannot take parameters).</summary>
        Friend Shared Function InlineParams(sql As String, p As Dictionary(Of String, Object)) As String
            For Each kv In p.OrderByDescending(Function(x) x.Key.Length)
                Dim v = kv.Value
                Dim lit = If(NullOrDb(v), "NULL", If(TypeOf v Is String, "'" & CStr(v).Replace("'", "''") & "'", If(TypeOf v Is Byte(), "X'" & BitConverter.ToString(CType(v, Byte())).Replace("-", "") & "'", TextOf(v))))
                sql = Regex.Replace(sql, Regex.Escape(kv.Key) & "\b", lit.Replace("$", "$$"))
            Next
            Return sql
        End Function

        Private Function ColumnSql(c As ColDef, extra As String, inlinePk As Boolean) As String
            If c.Computed IsNot Nothing Then Return Q(c.Name) & If(c.Type Is Nothing, "", " " & c.Type.SqliteDecl()) & " GENERATED ALWAYS AS (" & c.Computed & ") VIRTUAL"
            If c.IsIdentity Then Return Q(c.Name) & " INTEGER PRIMARY KEY AUTOINCREMENT"
            Return Q(c.Name) & " " & c.Type.SqliteDecl() & If(c.NotNull, " NOT NULL", "") & If(c.DefaultSql IsNot Nothing, " DEFAULT " & If(Regex.IsMatch(c.DefaultSql, "^('(?:[^']|'')*'|-?[\d.]+|NULL|\(.*\))$", RegexOptions.Singleline), c.DefaultSql, "(" & c.DefaultSql & ")"), "") &
                If(c.Pk AndAlso inlinePk, " PRIMARY KEY", If(c.Pk, " UNIQUE", "")) & extra & FitsCheck(c)
        End Function

        ''' <summary>A CHECK raising SQL Server's conversion (245) and truncation (8152) errors, which SQLite's type affinity lets through.</summary>
        Private Shared Function FitsCheck(c As ColDef) As String
            If Not (c.Type.IsString AndAlso c.Type.Length > 0 OrElse c.Type.Name.EndsWith("int")) Then Return ""
            Return " CHECK (tsql_fits(" & Q(c.Name) & ", '" & c.Type.Text() & "'))"
        End Function

        ''' <summary>CREATE TABLE from the T-SQL element list inside its parentheses.</summary>
        Friend Sub CreateTable(schema As String, name As String, defs As List(Of Token))
            If TableExists(schema, name) Then
                Throw New TsqlError(2714, "There is already an object named '" & name & "' in the database.")
            End If
            Dim cols As New List(Of ColDef), extras As New List(Of String), constraints As New List(Of String)
            Dim pkCols As List(Of String) = Nothing
            Dim seed As Long = 1, idSeed As Long = 1
            For Each el In Translator.SplitTop(defs)
                If el.Count = 0 Then Continue For
                Dim k = 0
                If el(0).IsWord("CONSTRAINT") Then k = 2
                Dim colList = Function() As List(Of String)
                                  Dim p = el.FindIndex(k, Function(x) x.IsOp("("))
                                  Return el.GetRange(p + 1, Translator.Match(el, p) - p - 1).Where(Function(x) Not x.IsOp(",") AndAlso Not x.IsWord("ASC", "DESC")).Select(Function(x) If(x.Kind = TK.Name, x.Parts.Last(), x.Text)).ToList()
                              End Function
                If el(k).IsWord("PRIMARY") Then
                    pkCols = colList()
                ElseIf el(k).IsWord("UNIQUE") Then
                    constraints.Add("UNIQUE (" & String.Join(", ", colList().Select(Function(c) Q(c))) & ")")
                ElseIf el(k).IsWord("FOREIGN") Then
                    Dim fc = colList()
                    Dim r = el.FindIndex(k, Function(x) x.IsWord("REFERENCES"))
                    Dim dummySeed As Long, ex As String = ""
                    Dim refCol = ParseColumn(New List(Of Token) From {New Token(TK.Word, "x"), New Token(TK.Word, "int")}.Concat(el.Skip(r)).ToList(), dummySeed, ex)
                    constraints.Add("FOREIGN KEY (" & String.Join(", ", fc.Select(Function(c) Q(c))) & ")" & ex)
                ElseIf el(k).IsWord("CHECK", "INDEX") Then
                Else
                    Dim ex As String = ""
                    Dim c = ParseColumn(el, seed, ex, cols)
                    If c.IsIdentity Then idSeed = seed
                    cols.Add(c) : extras.Add(ex)
                End If
            Next
            Dim hasId = cols.Any(Function(c) c.IsIdentity)
            Dim body As New List(Of String)
            For i = 0 To cols.Count - 1
                body.Add(ColumnSql(cols(i), extras(i), Not hasId))
            Next
            If pkCols IsNot Nothing Then
                Dim idc = cols.FirstOrDefault(Function(c) c.IsIdentity)
                If Not (idc IsNot Nothing AndAlso pkCols.Count = 1 AndAlso pkCols(0).Equals(idc.Name, StringComparison.OrdinalIgnoreCase)) Then
                    body.Add(If(hasId, "UNIQUE", "PRIMARY KEY") & " (" & String.Join(", ", pkCols.Select(Function(c) Q(c))) & ")")
                End If
            End If
            body.AddRange(constraints)
            Exec("CREATE " & If(schema = "temp", "TEMP ", "") & "TABLE " & Qualified(schema, name) & " (" & String.Join(", ", body) & ")")
            RegisterTable(schema, name, cols.FirstOrDefault(Function(c) c.IsIdentity), idSeed)
        End Sub

        Private Sub RegisterTable(schema As String, name As String, idc As ColDef, seed As Long)
            Dim p As New Dictionary(Of String, Object) From {{"@n", name}, {"@c", If(idc Is Nothing, Nothing, idc.Name)}, {"@t", If(idc Is Nothing, Nothing, idc.Type.Text())}, {"@d", Canon(DateTime.Now)}, {"@s", seed - 1}}
            Exec("DELETE FROM " & schema & ".__tsql_objects WHERE name = @n AND type IN ('U','V');" &
                 "INSERT INTO " & schema & ".__tsql_objects (name, type, idcol, idtype, created, modified) VALUES (@n, 'U', @c, @t, @d, @d)", p)
            If idc IsNot Nothing AndAlso seed <> 1 Then Exec("INSERT INTO " & schema & ".sqlite_sequence (name, seq) VALUES (@n, @s)", p)
        End Sub

        ''' <summary>Rebuilds a table with changed columns (what SQLite's ALTER TABLE cannot do).</summary>
        Private Sub Rebuild(schema As String, name As String, cols0 As List(Of ColDef))
            Dim old = GetColumns(schema, name)
            Dim cols = cols0.Where(Function(c) Not c.IsComputed OrElse c.Computed IsNot Nothing).ToList()
            Dim fks = RunQuery("SELECT id, ""table"", ""from"", ""to"" FROM pragma_foreign_key_list(@t, @s) ORDER BY id, seq", New Dictionary(Of String, Object) From {{"@t", name}, {"@s", schema}})
            Dim hasId = cols.Any(Function(c) c.IsIdentity)
            Dim pks = cols.Where(Function(c) c.Pk AndAlso Not c.IsIdentity).ToList()
            Dim body = cols.Select(Function(c) ColumnSql(New ColDef With {.Name = c.Name, .Type = c.Type, .NotNull = c.NotNull, .DefaultSql = c.DefaultSql, .IsIdentity = c.IsIdentity, .Computed = c.Computed}, "", False)).ToList()
            If pks.Count > 0 Then body.Add(If(hasId, "UNIQUE", "PRIMARY KEY") & " (" & String.Join(", ", pks.Select(Function(c) Q(c.Name))) & ")")
            For Each g In fks.Rows.GroupBy(Function(r) CLng(r(0)))
                If Not g.All(Function(r) cols.Any(Function(c) c.Name.Equals(CStr(r(2)), StringComparison.OrdinalIgnoreCase))) Then Continue For
                body.Add("FOREIGN KEY (" & String.Join(", ", g.Select(Function(r) Q(CStr(r(2))))) & ") REFERENCES " & Q(CStr(g.First()(1))) &
                         If(NullOrDb(g.First()(3)), "", " (" & String.Join(", ", g.Select(Function(r) Q(TextOf(r(3))))) & ")"))
            Next
            Dim common = cols.Where(Function(c) Not c.IsComputed AndAlso old.Any(Function(o) o.Name.Equals(c.Name, StringComparison.OrdinalIgnoreCase))).Select(Function(c) Q(c.Name)).ToList()
            Dim tmp = "__tsql_rebuild"
            Exec("PRAGMA legacy_alter_table = ON")
            Try
                Atomic(Function()
                           Exec("DROP TABLE IF EXISTS " & Qualified(schema, tmp))
                           Exec("CREATE " & If(schema = "temp", "TEMP ", "") & "TABLE " & Qualified(schema, tmp) & " (" & String.Join(", ", body) & ")")
                           If common.Count > 0 Then Exec("INSERT INTO " & Qualified(schema, tmp) & " (" & String.Join(", ", common) & ") SELECT " & String.Join(", ", common) & " FROM " & Qualified(schema, name))
                           Dim seq = Scalar("SELECT seq FROM " & schema & ".sqlite_sequence WHERE name = @n", New Dictionary(Of String, Object) From {{"@n", name}})
                           Exec("DROP TABLE " & Qualified(schema, name))
                           Exec("ALTER TABLE " & Qualified(schema, tmp) & " RENAME TO " & Q(name))
                           If hasId AndAlso Not NullOrDb(seq) Then Exec("UPDATE " & schema & ".sqlite_sequence SET seq = max(seq, @q) WHERE name = @n", New Dictionary(Of String, Object) From {{"@n", name}, {"@q", seq}})
                           Dim idc = cols.FirstOrDefault(Function(c) c.IsIdentity)
                           Exec("UPDATE " & schema & ".__tsql_objects SET idcol = @c, idtype = @t WHERE name = @n AND type = 'U'",
                                New Dictionary(Of String, Object) From {{"@n", name}, {"@c", If(idc Is Nothing, Nothing, idc.Name)}, {"@t", If(idc Is Nothing, Nothing, idc.Type.Text())}})
                           Return 0
                       End Function)
            Finally
                Exec("PRAGMA legacy_alter_table = OFF")
            End Try
        End Sub

        Private Sub AlterTable(toks As List(Of Token))
            Dim ne = NameEnd(toks, 2)
            Dim nt = NameTok(toks.GetRange(2, ne - 2))
            Dim schema = TSchema(nt), name = TName(nt)
            Dim cols = GetColumns(schema, name)
            If cols Is Nothing Then Throw New TsqlError(4902, "Cannot find the object """ & name & """ because it does not exist or you do not have permissions.")
            Dim i = ne
            If i < toks.Count AndAlso toks(i).IsWord("WITH") Then i += 2
            If i >= toks.Count Then Return
            Dim rest = toks.GetRange(i + 1, toks.Count - i - 1)
            Select Case toks(i).U
                Case "ADD"
                    Dim changed = False
                    For Each el In Translator.SplitTop(rest)
                        If el.Count = 0 Then Continue For
                        If el(0).IsWord("COLUMN") Then el = el.Skip(1).ToList()
                        If el(0).IsWord("CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK") Then
                            Dim d = el.FindIndex(Function(x) x.IsWord("DEFAULT"))
                            Dim f = el.FindIndex(Function(x) x.IsWord("FOR"))
                            If d >= 0 AndAlso f > d Then
                                Dim col = cols.FirstOrDefault(Function(x) x.Name.Equals(TName(el(f + 1)), StringComparison.OrdinalIgnoreCase))
                                If col Is Nothing Then Throw New TsqlError(1752, "Column '" & TName(el(f + 1)) & "' in table '" & name & "' is invalid for creating a default constraint.")
                                col.DefaultSql = DefaultSql(el.GetRange(d + 1, f - d - 1), col.Type)
                                changed = True
                            End If
                            Continue For
                        End If
                        Dim seed As Long = 1, ex As String = ""
                        Dim c = ParseColumn(New Translator(Me).ResolveNames(el), seed, ex)
                        If cols.Any(Function(x) x.Name.Equals(c.Name, StringComparison.OrdinalIgnoreCase)) Then Throw New TsqlError(2705, "Column names in each table must be unique. Column name '" & c.Name & "' in table '" & name & "' is specified more than once.")
                        Dim simple = Not c.IsIdentity AndAlso Not c.Pk AndAlso ex = "" AndAlso (c.DefaultSql Is Nothing OrElse Not c.DefaultSql.StartsWith("(")) AndAlso Not (c.NotNull AndAlso c.DefaultSql Is Nothing)
                        If simple AndAlso Not changed Then
                            Exec("ALTER TABLE " & Qualified(schema, name) & " ADD COLUMN " & ColumnSql(c, "", False))
                        Else
                            changed = True
                        End If
                        cols.Add(c)
                    Next
                    If changed Then Rebuild(schema, name, cols)
                Case "ALTER"
                    If rest.Count > 0 AndAlso rest(0).IsWord("COLUMN") Then rest.RemoveAt(0)
                    If rest.Count > 1 AndAlso rest(1).IsWord("SET", "DROP", "ADD") Then Throw New TsqlError(156, "Incorrect syntax near the keyword '" & rest(1).Text.ToUpperInvariant() & "'.", 15)
                    Dim seed As Long = 1, ex As String = ""
                    Dim c = ParseColumn(New Translator(Me).ResolveNames(rest), seed, ex)
                    Dim idx = cols.FindIndex(Function(x) x.Name.Equals(c.Name, StringComparison.OrdinalIgnoreCase))
                    If idx < 0 Then Throw New TsqlError(4924, "ALTER TABLE ALTER COLUMN failed because column '" & c.Name & "' does not exist in table '" & name & "'.")
                    c.Name = cols(idx).Name : c.DefaultSql = cols(idx).DefaultSql : c.Pk = cols(idx).Pk : c.IsIdentity = cols(idx).IsIdentity
                    cols(idx) = c
                    Rebuild(schema, name, cols)
                Case "DROP"
                    ' DROP CONSTRAINT returns without changing the table, so the default, unique
                    ' or foreign-key rule stays in force, unlike SQL Server.
                    If rest.Count > 0 AndAlso rest(0).IsWord("CONSTRAINT") Then Return
                    If rest.Count > 0 AndAlso rest(0).IsWord("COLUMN") Then rest.RemoveAt(0)
                    Dim ifExists = rest.Count > 1 AndAlso rest(0).IsWord("IF") AndAlso rest(1).IsWord("EXISTS")
                    If ifExists Then rest.RemoveRange(0, 2)
                    For Each el In Translator.SplitTop(rest)
                        Dim cn = TName(el(0))
                        Dim idx = cols.FindIndex(Function(x) x.Name.Equals(cn, StringComparison.OrdinalIgnoreCase))
                        If idx < 0 AndAlso Not ifExists Then Throw New TsqlError(4924, "ALTER TABLE DROP COLUMN failed because column '" & cn & "' does not exist in table '" & name & "'.")
                        If idx >= 0 Then cols.RemoveAt(idx)
                    Next
                    Rebuild(schema, name, cols)
            End Select
        End Sub

        Friend Sub SpRename(objName As String, newName As String, kind As String)
            Dim parts = objName.Split("."c).Select(Function(p) p.Trim("["c, "]"c)).ToList()
            newName = newName.Trim("["c, "]"c)
            If parts.Count > 1 AndAlso parts(0).Equals("dbo", StringComparison.OrdinalIgnoreCase) Then parts.RemoveAt(0)
            If String.Equals(kind, "COLUMN", StringComparison.OrdinalIgnoreCase) Then
                Dim cols = If(parts.Count >= 2, GetColumns(Nothing, parts(parts.Count - 2)), Nothing)
                If cols Is Nothing OrElse Not cols.Any(Function(c) c.Name.Equals(parts.Last(), StringComparison.OrdinalIgnoreCase)) Then
                    Throw New TsqlError(15248, "Either the parameter @objname is ambiguous or the claimed @objtype (COLUMN) is wrong.")
                End If
                Dim schema = SchemaOf(Nothing, parts(parts.Count - 2))
                Exec("ALTER TABLE " & Qualified(schema, parts(parts.Count - 2)) & " RENAME COLUMN " & Q(parts.Last()) & " TO " & Q(newName))
                Exec("UPDATE " & schema & ".__tsql_objects SET idcol = @c WHERE name = @t AND idcol = @o", New Dictionary(Of String, Object) From {{"@c", newName}, {"@t", parts(parts.Count - 2)}, {"@o", parts.Last()}})
            ElseIf String.Equals(kind, "INDEX", StringComparison.OrdinalIgnoreCase) Then
                ' Renaming an index does nothing here, and no caution message is sent. SQL Server
                ' renames the index.
                Return
            Else
                Dim id = ObjectId(parts.Last(), Nothing)
                If NullOrDb(id) Then Throw New TsqlError(15248, "Either the parameter @objname is ambiguous or the claimed @objtype (OBJECT) is wrong.")
                If Not NullOrDb(ObjectId(newName, Nothing)) Then Throw New TsqlError(15335, "Error: The new name '" & newName & "' is already in use as a OBJECT name and would cause a duplicate that is not permitted.")
                Dim r = ObjectRow(id)
                If CStr(r(2)) = "U" Then
                    Exec("PRAGMA legacy_alter_table = ON")
                    Try
                        Exec("ALTER TABLE " & Q(CStr(r(1))) & " RENAME TO " & Q(newName))
                    Finally
                        Exec("PRAGMA legacy_alter_table = OFF")
                    End Try
                ElseIf CStr(r(2)) = "V" Then
                    Dim sql = CStr(Scalar("SELECT sql FROM main.sqlite_master WHERE type = 'view' AND name = @n", New Dictionary(Of String, Object) From {{"@n", r(1)}}))
                    Exec("DROP VIEW " & Q(CStr(r(1))))
                    Exec(Regex.Replace(sql, "^\s*CREATE\s+VIEW\s+(""(?:[^""]|"""")*""|\S+)", "CREATE VIEW " & Q(newName).Replace("$", "$$"), RegexOptions.IgnoreCase))
                End If
                Exec("UPDATE main.__tsql_objects SET name = @n, modified = @d WHERE id = @i", New Dictionary(Of String, Object) From {{"@n", newName}, {"@i", id}, {"@d", Canon(DateTime.Now)}})
                Exec("UPDATE main.__tsql_objects SET parent = @n WHERE parent = @o", New Dictionary(Of String, Object) From {{"@n", newName}, {"@o", r(1)}})
            End If
            Output.Add(New InfoMessage With {.Message = "Caution: Changing any part of an object name could break scripts and stored procedures."})
        End Sub

        ''' <summary>CREATE/ALTER/DROP/TRUNCATE statements.</summary>
        Friend Sub DoDdl(s As Stmt)
            Dim toks = s.Toks
            Dim verb = toks(0).U
            Dim k = 1
            Dim orAlter = False
            If verb = "CREATE" AndAlso toks(k).IsWord("OR") Then k += 2 : orAlter = True
            While k < toks.Count AndAlso toks(k).IsWord("UNIQUE", "CLUSTERED", "NONCLUSTERED")
                k += 1
            End While
            Dim what = If(k < toks.Count, toks(k).U, "")
            If what = "PROC" Then what = "PROCEDURE"
            Dim isUnique = toks.Take(k).Any(Function(t) t.IsWord("UNIQUE"))
            If verb = "TRUNCATE" Then
                Dim nt = NameTok(toks.GetRange(2, NameEnd(toks, 2) - 2))
                If GetColumns(TSchema(nt), TName(nt)) Is Nothing Then Throw New TsqlError(4701, "Cannot find the object """ & TName(nt) & """ because it does not exist or you do not have permissions.")
                Exec("DELETE FROM " & Qualified(TSchema(nt), TName(nt)) & "; DELETE FROM " & TSchema(nt) & ".sqlite_sequence WHERE name = @n", New Dictionary(Of String, Object) From {{"@n", TName(nt)}})
                Return
            End If
            Select Case verb & " " & what
                Case "CREATE TABLE"
                    Dim ne = NameEnd(toks, k + 1)
                    Dim nt = NameTok(toks.GetRange(k + 1, ne - k - 1))
                    Dim p = ne
                    If p >= toks.Count OrElse Not toks(p).IsOp("(") Then Throw New TsqlError(102, "Incorrect syntax near '" & TName(nt) & "'.", 15)
                    Dim defs = New Translator(Me).ResolveNames(toks.GetRange(p + 1, Translator.Match(toks, p) - p - 1))
                    CreateTable(TSchema(nt), TName(nt), defs)
                Case "ALTER TABLE" : AlterTable(toks)
                Case "CREATE INDEX"
                    Dim onAt = toks.FindIndex(Function(t) t.IsWord("ON"))
                    Dim nt = NameTok(toks.GetRange(onAt + 1, NameEnd(toks, onAt + 1) - onAt - 1))
                    Dim p = toks.FindIndex(onAt, Function(t) t.IsOp("("))
                    Dim cols = toks.GetRange(p + 1, Translator.Match(toks, p) - p - 1).Where(Function(t) Not t.IsOp(",") AndAlso Not t.IsWord("ASC", "DESC")).Select(Function(t) Q(t.Text))
                    Dim schema = TSchema(nt)
                    Exec("CREATE " & If(isUnique, "UNIQUE ", "") & "INDEX " & If(schema = "main", "", schema & ".") & Q(TName(nt) & "_" & toks(k + 1).Text) & " ON " & Q(TName(nt)) & " (" & String.Join(", ", cols) & ")")
                Case "CREATE DATABASE"
                    If Not Engine.CreateDatabase(toks(k + 1).Text) Then Throw New TsqlError(1801, "Database '" & toks(k + 1).Text & "' already exists. Choose a different database name.")
                Case "DROP DATABASE"
                    For Each el In Translator.SplitTop(toks.Skip(k + 1).ToList())
                        If el.Count >= 2 AndAlso el(0).IsWord("IF") Then el = el.Skip(2).ToList()
                        Dim n = el(0).Text
                        Dim path = Engine.DatabasePath(n)
                        If path Is Nothing Then
                            If toks(k + 1).IsWord("IF") Then Continue For
                            Throw New TsqlError(3701, "Cannot drop the database '" & n & "', because it does not exist or you do not have permission.")
                        End If
                        If n.Equals(dbName, StringComparison.OrdinalIgnoreCase) Then Throw New TsqlError(3702, "Cannot drop database """ & n & """ because it is currently in use.")
                        If attached.ContainsKey(n) Then Exec("DETACH DATABASE " & attached(n)) : attached.Remove(n)
                        File.Delete(path)
                        Threading.Interlocked.Increment(Engine.DropCount)
                    Next
                ' These statements are accepted and do nothing. SQL Server would create or change
                ' the schema, user, login, role, statistics, synonym or database settings.
                Case "ALTER DATABASE", "ALTER INDEX", "CREATE SCHEMA", "CREATE USER", "CREATE LOGIN", "CREATE ROLE", "CREATE STATISTICS", "DROP STATISTICS", "CREATE SYNONYM", "DROP USER", "DROP LOGIN", "ALTER AUTHORIZATION", "CREATE FULLTEXT", "DROP SYNONYM"
                Case "DROP TABLE", "DROP VIEW", "DROP PROCEDURE", "DROP FUNCTION", "DROP TRIGGER", "DROP INDEX", "DROP TYPE"
                    Dim rest = toks.Skip(k + 1).ToList()
                    Dim ifExists = rest.Count > 1 AndAlso rest(0).IsWord("IF") AndAlso rest(1).IsWord("EXISTS")
                    If ifExists Then rest.RemoveRange(0, 2)
                    For Each el In Translator.SplitTop(rest)
                        If el.Count = 0 Then Continue For
                        Dim nt = NameTok(el.Take(NameEnd(el, 0)).ToList())
                        Dim schema = TSchema(nt), n = TName(nt)
                        Select Case what
                            Case "TABLE", "VIEW"
                                Dim exists = Not NullOrDb(Scalar("SELECT 1 FROM " & If(schema = "temp", "temp.sqlite_master", schema & ".sqlite_master") & " WHERE type = @t AND name = @n", New Dictionary(Of String, Object) From {{"@t", what.ToLowerInvariant()}, {"@n", n}}))
                                If Not exists Then
                                    If ifExists Then Continue For
                                    Throw New TsqlError(3701, "Cannot drop the " & what.ToLowerInvariant() & " '" & n & "', because it does not exist or you do not have permission.")
                                End If
                                Exec("DROP " & what & " " & Qualified(schema, n) & "; DELETE FROM " & schema & ".__tsql_objects WHERE name = @n AND type IN ('U','V')", New Dictionary(Of String, Object) From {{"@n", n}})
                            Case "INDEX"
                                Dim onAt = el.FindIndex(Function(t) t.IsWord("ON"))
                                Dim iname = If(onAt > 0, TName(NameTok(el.Skip(onAt + 1).ToList())) & "_" & el(0).Text, If(nt.Kind = TK.Name AndAlso nt.Parts.Length >= 2, nt.Parts(nt.Parts.Length - 2) & "_" & n, n))
                                Exec("DROP INDEX IF EXISTS " & Q(iname))
                            ' DROP TYPE succeeds without doing anything, even for a type that does
                            ' not exist, where SQL Server raises an error.
                            Case "TYPE"
                            Case Else
                                ' Any module kind matches whatever the verb, so DROP PROCEDURE on
                                ' a function's name drops the function. SQL Server refuses a DROP
                                ' whose kind does not match the object.
                                Dim m = FindModule(n, "P", "FN", "TF", "IF", "TR")
                                If m Is Nothing Then
                                    If ifExists Then Continue For
                                    Throw New TsqlError(3701, "Cannot drop the " & what.ToLowerInvariant() & " '" & n & "', because it does not exist or you do not have permission.")
                                End If
                                Exec("DELETE FROM main.__tsql_objects WHERE id = @i", New Dictionary(Of String, Object) From {{"@i", m.Id}})
                        End Select
                    Next
                Case "CREATE VIEW", "ALTER VIEW", "CREATE PROCEDURE", "ALTER PROCEDURE", "CREATE FUNCTION", "ALTER FUNCTION", "CREATE TRIGGER", "ALTER TRIGGER"
                    CreateModule(s, verb = "ALTER" OrElse orAlter, what, k)
                Case Else
                    Throw New TsqlError(156, "Incorrect syntax near the keyword '" & If(k < toks.Count, toks(k).Text, verb) & "'.", 15)
            End Select
        End Sub

        Private Sub CreateModule(s As Stmt, replace As Boolean, what As String, k As Integer)
            Dim toks = s.Toks
            Dim ne = NameEnd(toks, k + 1)
            Dim nameParts = toks.GetRange(k + 1, ne - k - 1).Where(Function(t) Not t.IsOp(".")).Select(Function(t) t.Text).ToList()
            Dim name = nameParts.Last()
            Dim type = "P"
            Dim parent As String = Nothing
            If what = "VIEW" Then type = "V"
            If what = "TRIGGER" Then
                type = "TR"
                Dim onAt = toks.FindIndex(ne, Function(t) t.IsWord("ON"))
                parent = TName(NameTok(toks.GetRange(onAt + 1, NameEnd(toks, onAt + 1) - onAt - 1)))
            End If
            If what = "FUNCTION" Then
                Dim r = toks.FindIndex(ne, Function(t) t.IsWord("RETURNS"))
                type = If(toks(r + 1).IsWord("TABLE"), "IF", If(toks(r + 1).Kind = TK.Var, "TF", "FN"))
            End If
            Dim existing = ObjectId(name, Nothing)
            If Not NullOrDb(existing) AndAlso Not replace Then Throw New TsqlError(2714, "There is already an object named '" & name & "' in the database.")
            If NullOrDb(existing) AndAlso replace AndAlso s.Toks(0).IsWord("ALTER") Then Throw New TsqlError(208, "Invalid object name '" & name & "'.")
            Dim def = Regex.Replace(s.Source.TrimEnd(), "^\s*(?:CREATE\s+OR\s+ALTER|ALTER|CREATE)\s+", "CREATE ", RegexOptions.IgnoreCase)
            If type = "V" Then
                Dim asAt = toks.FindIndex(ne, Function(t) t.IsWord("AS"))
                Dim vq = toks.Skip(asAt + 1).ToList()
                ' WITH CHECK OPTION is cut off the view query, so writes through the view are not
                ' checked against its WHERE, unlike SQL Server.
                If vq.Count >= 3 AndAlso vq(vq.Count - 3).IsWord("WITH") AndAlso vq(vq.Count - 2).IsWord("CHECK") Then vq = vq.Take(vq.Count - 3).ToList()
                Dim tr As New Translator(Me)
                Dim sql = InlineParams(tr.Query(vq), tr.Params)
                Atomic(Function()
                           Exec("DROP VIEW IF EXISTS " & Q(name))
                           Exec("CREATE VIEW " & Q(name) & " AS " & sql)
                           CreateUpdatableViewTriggers(name, vq)
                           Return 0
                       End Function)
            End If
            Dim p As New Dictionary(Of String, Object) From {{"@n", name}, {"@t", type}, {"@p", parent}, {"@def", def}, {"@d", Canon(DateTime.Now)}}
            If NullOrDb(existing) Then
                Exec("INSERT INTO main.__tsql_objects (name, type, parent, definition, created, modified) VALUES (@n, @t, @p, @def, @d, @d)", p)
            Else
                p("@i") = existing
                Exec("UPDATE main.__tsql_objects SET name = @n, type = @t, parent = @p, definition = @def, modified = @d WHERE id = @i", p)
            End If
        End Sub

        ''' <summary>SELECT ... INTO: a new table typed from the result set, filled with its rows.</summary>
        Friend Sub CreateTableFromResult(nt As Token, rs As ResultSet)
            Dim schema = TSchema(nt), name = TName(nt)
            Dim cols = rs.Columns.Select(Function(c, i)
                                             Dim t = TypeSpec.FromWire(c.Type)
                                             If t.IsString OrElse t.IsBinary Then t.Length = c.Length
                                             If t.IsDecimal Then t.Precision = c.Precision : t.Scale = c.Scale
                                             Return Tuple.Create(If(c.Name = "", "Column" & (i + 1), c.Name), t)
                                         End Function).ToList()
            If TableExists(schema, name) Then Throw New TsqlError(2714, "There is already an object named '" & name & "' in the database.")
            Exec("CREATE " & If(schema = "temp", "TEMP ", "") & "TABLE " & Qualified(schema, name) & " (" & String.Join(", ", cols.Select(Function(c) Q(c.Item1) & " " & c.Item2.SqliteDecl())) & ")")
            RegisterTable(schema, name, Nothing, 1)
            InsertRows(schema, name, cols.Select(Function(c) c.Item1).ToList(), rs.Rows)
        End Sub

        ' ---------------------------------------------------------------- BACKUP / RESTORE

        Private Shared Function DiskPath(toks As List(Of Token)) As String
            Dim d = toks.FindIndex(Function(t) t.IsWord("DISK"))
            If d < 0 OrElse d + 2 >= toks.Count Then Throw New TsqlError(102, "Incorrect syntax near 'DISK'.", 15)
            Return toks(d + 2).Text
        End Function

        Private Shared Function BackupDbName(path As String) As String
            If Not File.Exists(path) Then Throw New TsqlError(3201, "Cannot open backup device '" & path & "'. Operating system error 2(The system cannot find the file specified.).")
            Dim head(15) As Byte
            Using f = File.OpenRead(path)
                f.Read(head, 0, 16)
            End Using
            ' Only a SQLite database file is accepted as backup media. A real SQL Server backup
            ' file fails here with error 3241.
            If Text.Encoding.ASCII.GetString(head, 0, 15) <> "SQLite format 3" Then Throw New TsqlError(3241, "The media family on device '" & path & "' is incorrectly formed. SQL Server cannot process this media family.")
            Using c As New SqliteConnection("Data Source=" & path & ";Version=3;Read Only=True")
                c.Open()
                Using cmd = c.CreateCommand()
                    cmd.CommandText = "SELECT value FROM __tsql_info WHERE key = 'dbname'"
                    Try
                        Return TextOf(cmd.ExecuteScalar())
                    Catch ex As SqliteException
                        Return IO.Path.GetFileNameWithoutExtension(path)
                    End Try
                End Using
            End Using
        End Function

        Friend Sub DoBackup(toks As List(Of Token))
            ' Only BACKUP DATABASE does anything. BACKUP LOG and other forms return silently
            ' without writing a file.
            If Not toks(1).IsWord("DATABASE") Then Return
            Dim db = toks(2).Text
            If toks(2).Kind = TK.Var Then db = TextOf(VarValue(db))
            If Engine.DatabasePath(db) Is Nothing Then Throw New TsqlError(911, "Database '" & db & "' does not exist. Make sure that the name is entered correctly.")
            If TranDepth > 0 Then Throw New TsqlError(3021, "Cannot perform a backup or restore operation within a transaction.")
            Dim path = DiskPath(toks)
            Dim dir = IO.Path.GetDirectoryName(IO.Path.GetFullPath(path))
            If Not Directory.Exists(dir) Then Throw New TsqlError(3201, "Cannot open backup device '" & path & "'. Operating system error 3(The system cannot find the path specified.).")
            ' An existing file at the path is deleted, so every backup overwrites it, where SQL
            ' Server by default appends a new backup set. The file written is a SQLite copy made
            ' by VACUUM INTO, not SQL Server's backup format.
            If File.Exists(path) Then File.Delete(path)
            Exec("VACUUM " & SchemaFor(db) & " INTO @p", New Dictionary(Of String, Object) From {{"@p", path}})
            ' The page count comes from the copy's size in 8192-byte units plus one, so a
            ' 40960-byte file reports 6 pages. The elapsed time is fixed, unlike SQL Server's
            ' measured figures.
            Dim pages = New FileInfo(path).Length \ 8192 + 1
            Output.Add(New InfoMessage With {.Message = "Processed " & pages & " pages for database '" & db & "', file '" & db & "' on file 1."})
            Output.Add(New InfoMessage With {.Message = "BACKUP DATABASE successfully processed " & pages & " pages in 0.010 seconds."})
        End Sub

        Friend Sub DoRestore(toks As List(Of Token))
            Dim path = DiskPath(toks)
            Dim src = BackupDbName(path)
            If toks(1).IsWord("FILELISTONLY") Then
                Dim rs As New ResultSet
                For Each c In Regex.Split("LogicalName nvarchar(128), PhysicalName nvarchar(260), Type char(1), FileGroupName nvarchar(128), Size numeric(20;0), MaxSize numeric(20;0), FileId bigint, CreateLSN numeric(25;0), DropLSN numeric(25;0), UniqueId uniqueidentifier, ReadOnlyLSN numeric(25;0), ReadWriteLSN numeric(25;0), BackupSizeInBytes bigint, SourceBlockSize int, FileGroupId int, IsReadOnly bit, IsPresent bit".Replace(";", ","), ",(?![^(]*\))")
                    Dim p = c.Trim().Split({" "c}, 2)
                    rs.Columns.Add(TypeSpec.Parse(p(1)).ToColumn(p(0)))
                Next
                Dim size = CDec(New FileInfo(path).Length)
                ' FILELISTONLY rows are made up: sizes come from the SQLite file, maximum sizes
                ' are fixed, and a new UniqueId is generated on each call. SQL Server reads all of
                ' these from the backup.
                rs.Rows.Add({src, IO.Path.Combine(Engine.DataFolder, src & ".mdf"), "D", "PRIMARY", size, 35184372080640D, 1L, 0D, 0D, Guid.NewGuid(), 0D, 0D, CLng(size), 4096, 1, False, True})
                rs.Rows.Add({src & "_log", IO.Path.Combine(Engine.DataFolder, src & "_log.ldf"), "L", DBNull.Value, 0D, 2199023255552D, 2L, 0D, 0D, Guid.NewGuid(), 0D, 0D, 0L, 4096, 0, False, True})
                Output.Add(rs)
                Return
            End If
            ' HEADERONLY and LABELONLY send an info message instead of the result set SQL Server
            ' returns. RESTORE LOG does nothing but send that message.
            If toks(1).IsWord("HEADERONLY", "VERIFYONLY", "LABELONLY", "LOG") Then
                Output.Add(New InfoMessage With {.Message = "The backup set on file 1 is valid."})
                Return
            End If
            Dim target = toks(2).Text
            If toks(2).Kind = TK.Var Then target = TextOf(VarValue(target))
            If TranDepth > 0 Then Throw New TsqlError(3021, "Cannot perform a backup or restore operation within a transaction.")
            If target.Equals(dbName, StringComparison.OrdinalIgnoreCase) Then Throw New TsqlError(3101, "Exclusive access could not be obtained because the database is in use.")
            Dim replace = toks.Any(Function(t) t.IsWord("REPLACE"))
            Dim existing = Engine.DatabasePath(target)
            If existing IsNot Nothing AndAlso Not replace AndAlso Not src.Equals(target, StringComparison.OrdinalIgnoreCase) Then
                Throw New TsqlError(3154, "The backup set holds a backup of a database other than the existing '" & target & "' database.")
            End If
            If attached.ContainsKey(target) Then Exec("DETACH DATABASE " & attached(target)) : attached.Remove(target)
            If existing Is Nothing Then
                SyncLock Engine.FileLock
                    ' WITH MOVE is never read, so a new database always goes to DataFolder as the
                    ' target name with .sqlite. SQL Server places the files where MOVE says.
                    existing = IO.Path.Combine(Engine.DataFolder, target & ".sqlite")
                    File.Copy(path, existing, True)
                End SyncLock
            End If
            Using c As New SqliteConnection("Data Source=" & existing & ";Version=3")
                c.Open()
                Dim run = Sub(sql As String)
                              Using cmd = c.CreateCommand()
                                  cmd.CommandText = sql
                                  cmd.Parameters.AddWithValue("@p", path)
                                  cmd.Parameters.AddWithValue("@n", target)
                                  cmd.ExecuteNonQuery()
                              End Using
                          End Sub
                run("PRAGMA busy_timeout = 30000")
                If Not IO.Path.GetFullPath(existing).Equals(IO.Path.GetFullPath(path)) Then
                    run("ATTACH DATABASE @p AS src")
                    run("BEGIN IMMEDIATE")
                    Try
                        Dim objs As New List(Of String())
                        Using cmd = c.CreateCommand()
                            cmd.CommandText = "SELECT type, name, sql, 'main' FROM main.sqlite_master WHERE name NOT LIKE 'sqlite%' UNION ALL SELECT type, name, sql, 'src' FROM src.sqlite_master WHERE name NOT LIKE 'sqlite%'"
                            Using r = cmd.ExecuteReader()
                                While r.Read()
                                    objs.Add({r.GetString(0), r.GetString(1), If(r.IsDBNull(2), Nothing, r.GetString(2)), r.GetString(3)})
                                End While
                            End Using
                        End Using
                        For Each o In objs.Where(Function(x) x(3) = "main" AndAlso (x(0) = "view" OrElse x(0) = "trigger"))
                            run("DROP " & o(0) & " IF EXISTS " & Q(o(1)))
                        Next
                        For Each o In objs.Where(Function(x) x(3) = "main" AndAlso x(0) = "table")
                            run("DROP TABLE IF EXISTS " & Q(o(1)))
                        Next
                        For Each t In {"table", "index", "view", "trigger"}
                            For Each o In objs.Where(Function(x) x(3) = "src" AndAlso x(0) = t AndAlso x(2) IsNot Nothing)
                                run(o(2))
                                If t = "table" Then run("INSERT INTO main." & Q(o(1)) & " SELECT * FROM src." & Q(o(1)))
                            Next
                        Next
                        If objs.Any(Function(x) x(3) = "src" AndAlso x(2) IsNot Nothing AndAlso x(2).ToUpperInvariant().Contains("AUTOINCREMENT")) Then
                            run("DELETE FROM main.sqlite_sequence; INSERT INTO main.sqlite_sequence SELECT * FROM src.sqlite_sequence")
                        End If
                        run("COMMIT")
                    Catch
                        run("ROLLBACK")
                        Throw
                    End Try
                    run("DETACH DATABASE src")
                End If
                run(SideTablesSql("main") & "INSERT OR REPLACE INTO __tsql_info (key, value) VALUES ('dbname', @n)")
            End Using
            Dim pages = New FileInfo(path).Length \ 8192 + 1
            If toks.Any(Function(t) t.IsWord("STATS")) Then Output.Add(New InfoMessage With {.Message = "100 percent processed."})
            Output.Add(New InfoMessage With {.Message = "RESTORE DATABASE successfully processed " & pages & " pages in 0.010 seconds."})
        End Sub
    End Class

End Namespace
