' Stand-in for Microsoft SQL Server: the T-SQL engine's entry point (one SQLite file per database in
' the data folder), T-SQL data types, date literals and value conversions.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Text.RegularExpressions

Namespace SqlServerStandIn

    ''' <summary>The T-SQL engine: each database is a SQLite file &lt;name&gt;.sqlite in the data folder.</summary>
    Public Class SqlEngine
        Friend ReadOnly DataFolder As String
        Friend ReadOnly DefaultDateFormat As String
        Friend ReadOnly FileLock As New Object
        ''' <summary>Counts DROP DATABASE statements, so that other sessions reopen their files.</summary>
        Friend DropCount As Integer

        Public Sub New(dataFolder As String, defaultDateFormat As String)
            Me.DataFolder = Path.GetFullPath(dataFolder)
            Directory.CreateDirectory(Me.DataFolder)
            Me.DefaultDateFormat = If(String.IsNullOrEmpty(defaultDateFormat), "mdy", defaultDateFormat.Trim().ToLowerInvariant())
            EngineFunctions.RegisterAll()
        End Sub

        Public Function OpenSession() As ISqlSession
            Return New EngineSession(Me)
        End Function

        ''' <summary>Path of an existing database file (names are case-insensitive), or Nothing.</summary>
        Friend Function DatabasePath(name As String) As String
            If String.IsNullOrEmpty(name) Then Return Nothing
            For Each f In Directory.GetFiles(DataFolder, "*.sqlite")
                If String.Equals(Path.GetFileNameWithoutExtension(f), name, StringComparison.OrdinalIgnoreCase) Then Return f
            Next
            Return Nothing
        End Function

        Friend Function DatabaseNames() As List(Of String)
            Dim names As New List(Of String)
            For Each f In Directory.GetFiles(DataFolder, "*.sqlite")
                names.Add(Path.GetFileNameWithoutExtension(f))
            Next
            names.Sort(StringComparer.OrdinalIgnoreCase)
            Return names
        End Function

        ''' <summary>database_id as DB_ID and sys.databases report it: system ones 1-4, the others in name order.</summary>
        Friend Function DatabaseId(name As String) As Object
            ' Non-system databases get ids by position in name order, so an id here can change
            ' when a database whose name sorts earlier is created or dropped; SQL Server fixes a
            ' database's id when it is created.
            Dim sys = Array.IndexOf(New String() {"master", "tempdb", "model", "msdb"}, name.ToLowerInvariant())
            If sys >= 0 Then Return sys + 1
            Dim i = 5
            For Each n In DatabaseNames()
                If Array.IndexOf(New String() {"master", "tempdb", "model", "msdb"}, n.ToLowerInvariant()) >= 0 Then Continue For
                If String.Equals(n, name, StringComparison.OrdinalIgnoreCase) Then Return i
                i += 1
            Next
            Return DBNull.Value
        End Function

        ''' <summary>Creates the database file; False when it already exists.</summary>
        Friend Function CreateDatabase(name As String) As Boolean
            If Not Regex.IsMatch(name, "^[\w\-\. $']+$") Then Throw New TsqlError(102, "Incorrect syntax near '" & name & "'.")
            SyncLock FileLock
                If DatabasePath(name) IsNot Nothing Then Return False
                Dim p = Path.Combine(DataFolder, name & ".sqlite")
                Using c As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & p)
                    c.Open()
                    Using cmd = c.CreateCommand()
                        cmd.CommandText = EngineSession.SideTablesSql("main") &
                            "INSERT OR REPLACE INTO __tsql_info (key, value) VALUES ('dbname', @n), ('created', @d);"
                        cmd.Parameters.AddWithValue("@n", name)
                        cmd.Parameters.AddWithValue("@d", DateUtil.Canon(DateTime.Now))
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
                Return True
            End SyncLock
        End Function
    End Class

    ''' <summary>A T-SQL error: stops the batch (or goes to CATCH) and reaches the client as an ERROR token.</summary>
    Friend Class TsqlError
        Inherits Exception
        Public ReadOnly Number As Integer
        Public ReadOnly Severity As Byte
        Public State As Integer = 1
        Public Sub New(number As Integer, message As String, Optional severity As Byte = 16)
            MyBase.New(message)
            Me.Number = number : Me.Severity = severity
        End Sub
    End Class

    ''' <summary>A T-SQL data type: name (lower case, synonyms folded), length, precision and scale.</summary>
    Friend Class TypeSpec
        Public Name As String = "nvarchar"
        ''' <summary>Characters (string types) or bytes (binary types); -1 for MAX, -2 when not given.</summary>
        Public Length As Integer = -2
        Public Precision As Integer = 18
        Public Scale As Integer = 0

        Public Sub New()
        End Sub
        Public Sub New(name As String, Optional length As Integer = -2, Optional precision As Integer = 18, Optional scale As Integer = 0)
            Me.Name = name : Me.Length = length : Me.Precision = precision : Me.Scale = scale
        End Sub

        Private Shared ReadOnly Synonyms As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"integer", "int"}, {"dec", "decimal"}, {"double precision", "float"}, {"character varying", "varchar"},
            {"char varying", "varchar"}, {"character", "char"}, {"national character varying", "nvarchar"},
            {"national char varying", "nvarchar"}, {"nchar varying", "nvarchar"}, {"national character", "nchar"},
            {"national char", "nchar"}, {"national text", "ntext"}, {"rowversion", "timestamp"}, {"binary varying", "varbinary"}}

        Private Shared ReadOnly Known As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "int", "bigint", "smallint", "tinyint", "bit", "decimal", "numeric", "money", "smallmoney", "float", "real",
            "datetime", "datetime2", "smalldatetime", "date", "time", "datetimeoffset", "char", "varchar", "nchar", "nvarchar",
            "text", "ntext", "xml", "binary", "varbinary", "image", "uniqueidentifier", "timestamp", "sql_variant", "sysname"}

        ''' <summary>Parses "nvarchar(50)", "T_decimal(18,2)", "character varying(20)", "INTEGER"; Nothing when unknown.</summary>
        Public Shared Function Parse(text As String) As TypeSpec
            If text Is Nothing Then Return Nothing
            Dim m = Regex.Match(text.Trim(), "^(?:T_)?\[?([A-Za-z_][A-Za-z_0-9 ]*?)\]?\s*(?:\(\s*(max|-?\d+)\s*(?:,\s*(\d+)\s*)?\))?$", RegexOptions.IgnoreCase)
            If Not m.Success Then Return Nothing
            Dim n = Regex.Replace(m.Groups(1).Value.Trim(), "\s+", " ")
            If Synonyms.ContainsKey(n) Then n = Synonyms(n)
            If Not Known.Contains(n) Then Return Nothing
            Dim t As New TypeSpec(n.ToLowerInvariant())
            If t.Name = "sysname" Then t.Name = "nvarchar" : t.Length = 128
            If m.Groups(2).Success Then
                Dim a = m.Groups(2).Value
                Dim v = If(a.Equals("max", StringComparison.OrdinalIgnoreCase), -1, Integer.Parse(a))
                If t.IsDecimal Then
                    t.Precision = v
                    If m.Groups(3).Success Then t.Scale = Integer.Parse(m.Groups(3).Value)
                ElseIf t.IsString OrElse t.IsBinary Then
                    t.Length = v
                End If
            End If
            If t.Name = "money" Then t.Precision = 19 : t.Scale = 4
            If t.Name = "smallmoney" Then t.Precision = 10 : t.Scale = 4
            Return t
        End Function

        Public ReadOnly Property IsString As Boolean
            Get
                Return Name = "char" OrElse Name = "varchar" OrElse Name = "nchar" OrElse Name = "nvarchar" OrElse Name = "text" OrElse Name = "ntext" OrElse Name = "xml" OrElse Name = "sql_variant"
            End Get
        End Property
        Public ReadOnly Property IsBinary As Boolean
            Get
                Return Name = "binary" OrElse Name = "varbinary" OrElse Name = "image" OrElse Name = "timestamp"
            End Get
        End Property
        Public ReadOnly Property IsDate As Boolean
            Get
                Return Name = "datetime" OrElse Name = "datetime2" OrElse Name = "smalldatetime" OrElse Name = "date" OrElse Name = "datetimeoffset"
            End Get
        End Property
        Public ReadOnly Property IsInteger As Boolean
            Get
                Return Name = "int" OrElse Name = "bigint" OrElse Name = "smallint" OrElse Name = "tinyint" OrElse Name = "bit"
            End Get
        End Property
        Public ReadOnly Property IsDecimal As Boolean
            Get
                Return Name = "decimal" OrElse Name = "numeric" OrElse Name = "money" OrElse Name = "smallmoney"
            End Get
        End Property
        Public ReadOnly Property IsNumeric As Boolean
            Get
                Return IsInteger OrElse IsDecimal OrElse Name = "float" OrElse Name = "real"
            End Get
        End Property

        ''' <summary>T-SQL text, e.g. nvarchar(50), decimal(18,2).</summary>
        Public Function Text() As String
            If IsDecimal AndAlso Name <> "money" AndAlso Name <> "smallmoney" Then Return String.Format("{0}({1},{2})", Name, Precision, Scale)
            If (IsString OrElse IsBinary) AndAlso Length <> -2 AndAlso Name <> "text" AndAlso Name <> "ntext" AndAlso Name <> "image" AndAlso Name <> "xml" AndAlso Name <> "timestamp" Then
                Return Name & "(" & If(Length = -1, "max", Length.ToString()) & ")"
            End If
            Return Name
        End Function

        ''' <summary>Column declaration in SQLite: T_ prefix keeps Mono.Data.Sqlite from converting values.</summary>
        Public Function SqliteDecl() As String
            Return "T_" & Text().Replace("(max)", "(-1)") & If(IsString OrElse Name = "uniqueidentifier", " COLLATE TSQL", "")
        End Function

        Public Function WireType() As TsqlType
            Select Case Name
                Case "int" : Return TsqlType.Int
                Case "bigint" : Return TsqlType.BigInt
                Case "smallint" : Return TsqlType.SmallInt
                Case "tinyint" : Return TsqlType.TinyInt
                Case "bit" : Return TsqlType.Bit
                Case "decimal", "numeric" : Return TsqlType.Decimal
                Case "money", "smallmoney" : Return TsqlType.Money
                Case "float" : Return TsqlType.Float
                Case "real" : Return TsqlType.Real
                Case "datetime", "smalldatetime", "datetimeoffset" : Return TsqlType.DateTime
                Case "datetime2" : Return TsqlType.DateTime2
                Case "date" : Return TsqlType.Date
                Case "varchar", "char" : Return TsqlType.VarChar
                Case "text" : Return TsqlType.Text
                Case "ntext", "xml" : Return TsqlType.NText
                Case "binary", "varbinary", "timestamp" : Return TsqlType.VarBinary
                Case "image" : Return TsqlType.Image
                Case "uniqueidentifier" : Return TsqlType.UniqueIdentifier
                Case Else : Return TsqlType.NVarChar
            End Select
        End Function

        Public Shared Function FromWire(t As TsqlType) As TypeSpec
            Select Case t
                Case TsqlType.Int : Return New TypeSpec("int")
                Case TsqlType.BigInt : Return New TypeSpec("bigint")
                Case TsqlType.SmallInt : Return New TypeSpec("smallint")
                Case TsqlType.TinyInt : Return New TypeSpec("tinyint")
                Case TsqlType.Bit : Return New TypeSpec("bit")
                Case TsqlType.Decimal : Return New TypeSpec("decimal", , 38, 10)
                Case TsqlType.Money : Return New TypeSpec("money", , 19, 4)
                Case TsqlType.Float : Return New TypeSpec("float")
                Case TsqlType.Real : Return New TypeSpec("real")
                Case TsqlType.DateTime : Return New TypeSpec("datetime")
                Case TsqlType.DateTime2 : Return New TypeSpec("datetime2")
                Case TsqlType.Date : Return New TypeSpec("date")
                Case TsqlType.VarChar : Return New TypeSpec("varchar", -1)
                Case TsqlType.Text : Return New TypeSpec("text")
                Case TsqlType.NText : Return New TypeSpec("ntext")
                Case TsqlType.VarBinary : Return New TypeSpec("varbinary", -1)
                Case TsqlType.Image : Return New TypeSpec("image")
                Case TsqlType.UniqueIdentifier : Return New TypeSpec("uniqueidentifier")
                Case Else : Return New TypeSpec("nvarchar", -1)
            End Select
        End Function

        ''' <summary>Column metadata for a result set.</summary>
        Public Function ToColumn(name As String) As ColumnInfo
            Dim c As New ColumnInfo With {.Name = name, .Type = WireType()}
            If IsString OrElse IsBinary Then c.Length = If(Length = -2, If(IsBinary, 8000, 4000), Length)
            If Name = "text" OrElse Name = "ntext" OrElse Name = "image" OrElse Name = "xml" Then c.Length = -1
            If IsDecimal Then c.Precision = CByte(Math.Min(38, Math.Max(1, Precision))) : c.Scale = CByte(Math.Min(Scale, 38))
            Return c
        End Function

        ''' <summary>Bytes as syscolumns.length / COL_LENGTH report them.</summary>
        Public Function ByteLength() As Integer
            Select Case Name
                Case "int", "real", "smalldatetime", "smallmoney" : Return 4
                Case "bigint", "float", "datetime", "money", "timestamp" : Return 8
                Case "smallint" : Return 2
                Case "tinyint", "bit" : Return 1
                Case "date" : Return 3
                Case "time" : Return 5
                Case "datetime2" : Return 8
                Case "uniqueidentifier" : Return 16
                Case "decimal", "numeric" : Return If(Precision <= 9, 5, If(Precision <= 19, 9, If(Precision <= 28, 13, 17)))
                Case "text", "ntext", "image" : Return 16
                Case "xml" : Return -1
            End Select
            If Length = -1 Then Return -1
            Dim n = If(Length = -2, 1, Length)
            Return If(Name = "nchar" OrElse Name = "nvarchar", n * 2, n)
        End Function
    End Class

    ''' <summary>Dates are stored as 'yyyy-MM-dd HH:mm:ss.fff' text, so that comparisons and ORDER BY work.</summary>
    Friend Module DateUtil
        Private ReadOnly TimePart As String = "(\d{1,2}):(\d{1,2})(?::(\d{1,2})(?:[.:](\d{1,7}))?)?\s*([AaPp][Mm])?"
        Private ReadOnly ReIso As New Regex("^(\d{4})-(\d{1,2})-(\d{1,2})(?:(?:T|\s+)" & TimePart & ")?Z?$")
        Private ReadOnly ReCompact As New Regex("^(\d{4})(\d{2})(\d{2})(?:\s+" & TimePart & ")?$")
        Private ReadOnly ReSep As New Regex("^(\d{1,4})([/.\-])(\d{1,2})\2(\d{1,4})(?:\s+" & TimePart & ")?$")
        Private ReadOnly ReTime As New Regex("^" & TimePart & "$")
        Private ReadOnly ReCanon As New Regex("^\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2}\.\d{3}$")

        Public Function Canon(d As DateTime) As String
            Return d.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
        End Function

        Public Function IsCanon(s As String) As Boolean
            Return s IsNot Nothing AndAlso s.Length = 23 AndAlso ReCanon.IsMatch(s)
        End Function

        Private Function Year2(y As Integer, digits As Integer) As Integer
            If digits > 2 Then Return y
            Return If(y < 50, 2000 + y, 1900 + y)
        End Function

        Private Function Build(y As Integer, mo As Integer, d As Integer, g As GroupCollection, first As Integer) As DateTime?
            Try
                Dim dt As New DateTime(y, mo, d)
                If g(first).Success Then
                    Dim h = Integer.Parse(g(first).Value), mi = Integer.Parse(g(first + 1).Value)
                    Dim s = If(g(first + 2).Success, Integer.Parse(g(first + 2).Value), 0)
                    ' Fractions are kept to the whole millisecond, so '10:00:00.002' stays .002;
                    ' SQL Server's datetime rounds to steps of .000, .003 and .007 seconds, and
                    ' datetime2 keeps up to seven digits.
                    Dim ms = If(g(first + 3).Success, CInt(Double.Parse("0." & g(first + 3).Value, CultureInfo.InvariantCulture) * 1000), 0)
                    If g(first + 4).Success Then
                        Dim pm = g(first + 4).Value.ToUpperInvariant() = "PM"
                        If h = 12 Then h = 0
                        If pm Then h += 12
                    End If
                    dt = dt.AddHours(h).AddMinutes(mi).AddSeconds(s).AddMilliseconds(Math.Min(ms, 999))
                End If
                Return dt
            Catch ex As ArgumentOutOfRangeException
                Return Nothing
            End Try
        End Function

        ''' <summary>Reads a date literal as SQL Server does under the given DATEFORMAT (mdy, dmy, ymd...) or CONVERT style.</summary>
        Public Function ParseDate(text As String, dateFormat As String, Optional style As Integer = -1) As DateTime?
            If text Is Nothing Then Return Nothing
            Dim s = text.Trim()
            If s = "" Then Return New DateTime(1900, 1, 1)
            Dim m = ReIso.Match(s)
            If m.Success Then Return Build(CInt(m.Groups(1).Value), CInt(m.Groups(2).Value), CInt(m.Groups(3).Value), m.Groups, 4)
            m = ReCompact.Match(s)
            If m.Success Then Return Build(CInt(m.Groups(1).Value), CInt(m.Groups(2).Value), CInt(m.Groups(3).Value), m.Groups, 4)
            m = ReSep.Match(s)
            If m.Success Then
                Dim a = m.Groups(1).Value, b = m.Groups(3).Value, c = m.Groups(4).Value
                Dim order = If(dateFormat, "mdy")
                Select Case style
                    Case 1, 101, 10, 110 : order = "mdy"
                    Case 3, 103, 4, 104, 5, 105 : order = "dmy"
                    Case 11, 111, 2, 102 : order = "ymd"
                End Select
                If a.Length >= 3 Then order = "ymd"
                Select Case order
                    Case "dmy" : Return Build(Year2(CInt(c), c.Length), CInt(b), CInt(a), m.Groups, 5)
                    Case "ymd" : Return Build(Year2(CInt(a), a.Length), CInt(b), CInt(c), m.Groups, 5)
                    Case "ydm" : Return Build(Year2(CInt(a), a.Length), CInt(c), CInt(b), m.Groups, 5)
                    Case "myd" : Return Build(Year2(CInt(b), b.Length), CInt(a), CInt(c), m.Groups, 5)
                    Case "dym" : Return Build(Year2(CInt(b), b.Length), CInt(c), CInt(a), m.Groups, 5)
                    Case Else : Return Build(Year2(CInt(c), c.Length), CInt(a), CInt(b), m.Groups, 5)
                End Select
            End If
            m = ReTime.Match(s)
            If m.Success Then Return Build(1900, 1, 1, m.Groups, 1)
            Dim d As DateTime
            If DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, d) Then Return d
            Return Nothing
        End Function

        ''' <summary>CONVERT(varchar, date, style).</summary>
        Public Function FormatDate(d As DateTime, style As Integer) As String
            Dim ci = CultureInfo.InvariantCulture
            Dim h12 = Function() (If(d.Hour Mod 12 = 0, 12, d.Hour Mod 12)).ToString().PadLeft(2) & ":" & d.ToString("mm", ci)
            Select Case style
                Case 1 : Return d.ToString("MM/dd/yy", ci)
                Case 101 : Return d.ToString("MM/dd/yyyy", ci)
                Case 2 : Return d.ToString("yy.MM.dd", ci)
                Case 102 : Return d.ToString("yyyy.MM.dd", ci)
                Case 3 : Return d.ToString("dd/MM/yy", ci)
                Case 103 : Return d.ToString("dd/MM/yyyy", ci)
                Case 4 : Return d.ToString("dd.MM.yy", ci)
                Case 104 : Return d.ToString("dd.MM.yyyy", ci)
                Case 5 : Return d.ToString("dd-MM-yy", ci)
                Case 105 : Return d.ToString("dd-MM-yyyy", ci)
                Case 6 : Return d.ToString("dd MMM yy", ci)
                Case 106 : Return d.ToString("dd MMM yyyy", ci)
                Case 7 : Return d.ToString("MMM dd, yy", ci)
                Case 107 : Return d.ToString("MMM dd, yyyy", ci)
                Case 8, 108, 24 : Return d.ToString("HH:mm:ss", ci)
                Case 10 : Return d.ToString("MM-dd-yy", ci)
                Case 110 : Return d.ToString("MM-dd-yyyy", ci)
                Case 11 : Return d.ToString("yy/MM/dd", ci)
                Case 111 : Return d.ToString("yyyy/MM/dd", ci)
                Case 12 : Return d.ToString("yyMMdd", ci)
                Case 112 : Return d.ToString("yyyyMMdd", ci)
                Case 13, 113 : Return d.ToString("dd MMM yyyy HH:mm:ss:fff", ci)
                Case 14, 114 : Return d.ToString("HH:mm:ss:fff", ci)
                Case 20, 120 : Return d.ToString("yyyy-MM-dd HH:mm:ss", ci)
                Case 21, 121, 25 : Return d.ToString("yyyy-MM-dd HH:mm:ss.fff", ci)
                Case 23 : Return d.ToString("yyyy-MM-dd", ci)
                ' Milliseconds are always written, even when they are zero; SQL Server's style 126
                ' leaves out the fraction when the milliseconds are zero.
                Case 126, 127 : Return d.ToString("yyyy-MM-ddTHH:mm:ss.fff", ci)
                Case 9, 109 : Return d.ToString("MMM ", ci) & d.Day.ToString().PadLeft(2) & d.ToString(" yyyy ", ci) & h12().TrimStart() & d.ToString(":ss:fff", ci) & If(d.Hour < 12, "AM", "PM")
                ' Any style number not listed, valid or not, falls back to the 'mon dd yyyy
                ' hh:miAM' form here; SQL Server raises error 281 for a style number it does not
                ' know.
                Case Else : Return d.ToString("MMM ", ci) & d.Day.ToString().PadLeft(2) & d.ToString(" yyyy ", ci) & h12() & If(d.Hour < 12, "AM", "PM")
            End Select
        End Function

        Public Function FromCanon(s As String) As DateTime
            Return DateTime.ParseExact(s, "yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
        End Function
    End Module

    ''' <summary>
    ''' Values inside the engine are what SQLite holds: Long, Double, String (dates in canonical text),
    ''' Byte() or DBNull. These turn .NET values into that form, convert between T-SQL types, and turn
    ''' stored values into the .NET values a result set carries.
    ''' </summary>
    Friend Module ValueUtil
        Public Function NullOrDb(v As Object) As Boolean
            Return v Is Nothing OrElse TypeOf v Is DBNull
        End Function

        Public Function FromNet(v As Object) As Object
            If NullOrDb(v) Then Return DBNull.Value
            ' A decimal of scale 0 is a whole number, so text takes it without a decimal point, as SQL Server's does.
            Dim whole As Long
            If TypeOf v Is Decimal AndAlso Long.TryParse(CDec(v).ToString(CultureInfo.InvariantCulture), NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, whole) Then Return whole
            Select Case True
                Case TypeOf v Is String : Return v
                Case TypeOf v Is Boolean : Return If(CBool(v), 1L, 0L)
                Case TypeOf v Is Integer, TypeOf v Is Short, TypeOf v Is Byte, TypeOf v Is Long, TypeOf v Is SByte, TypeOf v Is UShort, TypeOf v Is UInteger
                    Return Convert.ToInt64(v)
                Case TypeOf v Is Decimal, TypeOf v Is Double, TypeOf v Is Single, TypeOf v Is ULong : Return Convert.ToDouble(v)
                Case TypeOf v Is DateTime : Return Canon(CDate(v))
                Case TypeOf v Is DateTimeOffset : Return Canon(CType(v, DateTimeOffset).DateTime)
                Case TypeOf v Is Guid : Return v.ToString().ToUpperInvariant()
                Case TypeOf v Is Byte() : Return v
                Case TypeOf v Is TimeSpan : Return CType(v, TimeSpan).ToString()
                Case TypeOf v Is Char : Return v.ToString()
            End Select
            Return v.ToString()
        End Function

        Public Function TextOf(v As Object) As String
            If TypeOf v Is Double Then Return CDbl(v).ToString("0.###############", CultureInfo.InvariantCulture)
            If TypeOf v Is Byte() Then Return Text.Encoding.UTF8.GetString(CType(v, Byte()))
            Return Convert.ToString(v, CultureInfo.InvariantCulture)
        End Function

        Public Function TryNumber(v As Object, ByRef result As Object) As Boolean
            If TypeOf v Is Long OrElse TypeOf v Is Double Then result = v : Return True
            Dim s = TextOf(v).Trim()
            Dim l As Long, d As Double
            If Long.TryParse(s, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, l) Then result = l : Return True
            If s <> "" AndAlso Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then result = d : Return True
            Return False
        End Function

        Private Function Fail(v As Object, t As TypeSpec) As TsqlError
            If t.IsDate Then Return New TsqlError(241, "Conversion failed when converting date and/or time from character string.")
            If t.IsDecimal OrElse t.Name = "float" OrElse t.Name = "real" Then Return New TsqlError(8114, "Error converting data type varchar to " & t.Name & ".")
            If t.Name = "uniqueidentifier" Then Return New TsqlError(8169, "Conversion failed when converting from a character string to uniqueidentifier.")
            Return New TsqlError(245, "Conversion failed when converting the varchar value '" & TextOf(v) & "' to data type " & t.Name & ".")
        End Function

        ''' <summary>CONVERT/CAST and assignment to a typed variable, in the engine's value form.</summary>
        Public Function ConvertTo(v As Object, t As TypeSpec, style As Integer, dateFormat As String) As Object
            If NullOrDb(v) Then Return DBNull.Value
            If t.IsString OrElse t.Name = "time" Then
                Dim s As String
                If TypeOf v Is String AndAlso IsCanon(CStr(v)) AndAlso style >= 0 Then
                    s = FormatDate(FromCanon(CStr(v)), style)
                ElseIf TypeOf v Is String AndAlso IsCanon(CStr(v)) AndAlso t.Name = "time" Then
                    s = CStr(v).Substring(11)
                ElseIf TypeOf v Is Double AndAlso style < 0 Then
                    s = CDbl(v).ToString("0.############", CultureInfo.InvariantCulture)
                Else
                    s = TextOf(v)
                End If
                Dim n = If(t.Length = -2, 30, t.Length)
                If n > 0 AndAlso s.Length > n Then s = s.Substring(0, n)
                Return s
            End If
            If t.IsBinary Then
                If TypeOf v Is Byte() Then Return v
                ' Every integer becomes eight bytes, because engine values are Long; SQL Server
                ' gives the width of the source type, so CAST(1 AS int) to varbinary is four bytes
                ' there and eight here.
                If TypeOf v Is Long Then Return BitConverter.GetBytes(CLng(v)).Reverse().ToArray()
                Return Text.Encoding.UTF8.GetBytes(TextOf(v))
            End If
            If t.IsDate Then
                Dim d As DateTime?
                If TypeOf v Is String Then
                    d = If(IsCanon(CStr(v)), FromCanon(CStr(v)), ParseDate(CStr(v), dateFormat, style))
                ElseIf TypeOf v Is Long OrElse TypeOf v Is Double Then
                    ' Numbers become dates as a count of days from 1900-01-01 for every date type;
                    ' SQL Server allows this only for datetime and smalldatetime, and refuses an
                    ' explicit conversion from int to date.
                    d = New DateTime(1900, 1, 1).AddDays(CDbl(v))
                End If
                If d Is Nothing Then Throw Fail(v, t)
                ' Only the year is checked for smalldatetime, so days after 2079-06-06, SQL
                ' Server's last smalldatetime, are still accepted through the end of 2079.
                If (t.Name = "datetime" AndAlso d.Value.Year < 1753) OrElse (t.Name = "smalldatetime" AndAlso (d.Value.Year < 1900 OrElse d.Value.Year > 2079)) Then
                    Throw New TsqlError(242, "The conversion of a varchar data type to a " & t.Name & " data type resulted in an out-of-range value.")
                End If
                If t.Name = "date" Then d = d.Value.Date
                ' Seconds are dropped, so 10:05:45 becomes 10:05; SQL Server rounds smalldatetime
                ' to the nearest minute, giving 10:06.
                If t.Name = "smalldatetime" Then d = New DateTime(d.Value.Year, d.Value.Month, d.Value.Day, d.Value.Hour, d.Value.Minute, 0)
                Return Canon(d.Value)
            End If
            If t.Name = "uniqueidentifier" Then
                Dim g As Guid
                If Not Guid.TryParse(TextOf(v), g) Then Throw Fail(v, t)
                Return g.ToString().ToUpperInvariant()
            End If
            If t.Name = "bit" AndAlso TypeOf v Is String Then
                Dim s = CStr(v).Trim()
                If s.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return 1L
                If s.Equals("false", StringComparison.OrdinalIgnoreCase) Then Return 0L
            End If
            Dim num As Object = Nothing
            If TypeOf v Is String AndAlso IsCanon(CStr(v)) Then
                num = (FromCanon(CStr(v)) - New DateTime(1900, 1, 1)).TotalDays
            ElseIf Not TryNumber(v, num) Then
                Throw Fail(v, t)
            End If
            If t.Name = "bit" Then Return If(CDbl(num) <> 0, 1L, 0L)
            If t.IsInteger Then
                Dim l = If(TypeOf num Is Long, CLng(num), CLng(Math.Truncate(CDbl(num))))
                ' Only int is range-checked, so 300 converted to tinyint is returned as 300 with
                ' no error; SQL Server raises an arithmetic overflow there, while here the CByte
                ' in ToWire fails later and is reported as error 245.
                If t.Name = "int" AndAlso (l > Integer.MaxValue OrElse l < Integer.MinValue) Then Throw New TsqlError(8115, "Arithmetic overflow error converting expression to data type int.")
                Return l
            End If
            If t.IsDecimal Then
                If TypeOf num Is Long AndAlso t.Scale = 0 Then Return num
                Dim r = Math.Round(CDbl(num), Math.Min(t.Scale, 15), MidpointRounding.AwayFromZero)
                ' Precision is never checked, so 12345 cast to decimal(3,0) is kept; SQL Server
                ' raises an arithmetic overflow when a value has more digits than the precision
                ' allows.
                If t.Scale = 0 AndAlso Math.Abs(r) < 9.2E+18 Then Return CLng(r)
                Return r
            End If
            Return CDbl(num)
        End Function

        ''' <summary>A stored value as the .NET value a result set carries for the column type.</summary>
        Public Function ToWire(v As Object, t As TypeSpec) As Object
            If NullOrDb(v) Then Return DBNull.Value
            Try
                Select Case t.WireType()
                    Case TsqlType.Int : Return CInt(ToLongValue(v))
                    Case TsqlType.BigInt : Return ToLongValue(v)
                    Case TsqlType.SmallInt : Return CShort(ToLongValue(v))
                    Case TsqlType.TinyInt : Return CByte(ToLongValue(v))
                    Case TsqlType.Bit
                        If TypeOf v Is String Then Return CLng(ConvertTo(v, t, -1, "mdy")) <> 0
                        Return CDbl(v) <> 0
                    Case TsqlType.Decimal, TsqlType.Money
                        Dim d = If(TypeOf v Is String, Decimal.Parse(CStr(v), NumberStyles.Float, CultureInfo.InvariantCulture), Convert.ToDecimal(v))
                        Return Math.Round(d, Math.Min(t.Scale, 28), MidpointRounding.AwayFromZero)
                    Case TsqlType.Float : Return Convert.ToDouble(If(TypeOf v Is String, ConvertTo(v, t, -1, "mdy"), v))
                    Case TsqlType.Real : Return Convert.ToSingle(If(TypeOf v Is String, ConvertTo(v, t, -1, "mdy"), v))
                    Case TsqlType.DateTime, TsqlType.Date
                        Dim s = TextOf(v)
                        Return If(IsCanon(s), FromCanon(s), FromCanon(CStr(ConvertTo(v, t, -1, "ymd"))))
                    Case TsqlType.UniqueIdentifier : Return Guid.Parse(TextOf(v))
                    Case TsqlType.VarBinary, TsqlType.Image : Return If(TypeOf v Is Byte(), v, ConvertTo(v, t, -1, "mdy"))
                    Case Else
                        Dim s = TextOf(v)
                        If (t.Name = "char" OrElse t.Name = "nchar") AndAlso t.Length > s.Length Then s = s.PadRight(t.Length)
                        Return s
                End Select
            Catch ex As Exception When Not TypeOf ex Is TsqlError
                Throw New TsqlError(245, "Conversion failed when converting the value '" & TextOf(v) & "' to data type " & t.Name & ".")
            End Try
        End Function

        Private Function ToLongValue(v As Object) As Long
            If TypeOf v Is Long Then Return CLng(v)
            If TypeOf v Is Double Then Return CLng(Math.Truncate(CDbl(v)))
            Return CLng(ConvertTo(v, New TypeSpec("bigint"), -1, "mdy"))
        End Function

        ''' <summary>The type of a result column that SQLite could not name, from the values it holds.</summary>
        Public Function InferType(values As IEnumerable(Of Object)) As TypeSpec
            Dim anyLong = False, anyDouble = False, anyString = False, anyBlob = False, allCanon = True, big = False
            For Each v In values
                If NullOrDb(v) Then Continue For
                If TypeOf v Is Long Then
                    anyLong = True
                    If CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue Then big = True
                ElseIf TypeOf v Is Double Then
                    anyDouble = True
                ElseIf TypeOf v Is Byte() Then
                    anyBlob = True
                Else
                    anyString = True
                    If Not IsCanon(CStr(v)) Then allCanon = False
                End If
            Next
            If anyString Then Return If(allCanon AndAlso Not anyLong AndAlso Not anyDouble, New TypeSpec("datetime"), New TypeSpec("nvarchar", 4000))
            If anyBlob Then Return New TypeSpec("varbinary", -1)
            If anyDouble Then Return New TypeSpec("float")
            If big Then Return New TypeSpec("bigint")
            Return New TypeSpec("int")
        End Function
    End Module

End Namespace
