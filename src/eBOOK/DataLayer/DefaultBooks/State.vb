' Maps rows of the table behind the eEstate book to State objects and back. The constructors and
' GetData fill an instance from an id or a DataRow, Insert and Update send its fields through the
' book functions, and the shared helpers query the same table. Every query first resolves the
' table name from BookName, and every column name comes from IdField and the shared NameField,
' AbbreviationField and CountryIdField, so changing one of those strings changes every statement
' built here. FindBy treats a default-constructed State as the template that means "no criteria".
' VerifyStateData runs its script only while the book has no document number assigned yet.
Imports System.Text
Imports LORVAVEX.MINETRA.CoreFoundation.Common.Attributes
Imports LORVAVEX.MINETRA.CoreFoundation.Common.Base
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.BusinessBase
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL

Namespace eBOOK.DataLayer.DefaultBooks

    Public Class State

        ''' <summary>
        ''' Key passed to GetHeaderTableName, InsertinBook, UpdateinBook, GetBookId and
        ''' GetLastAssignedDocumentNumber; each member finds its table and book id through this
        ''' value.
        ''' </summary>
        Public Const BookName As String = "eEstate"

        Protected m_Id As Integer

        Protected m_Name05 As String = String.Empty

        Protected m_Abbreviation05 As String = String.Empty

        ''' <summary>
        ''' These column names are Shared and not ReadOnly, so reassigning one at runtime changes it
        ''' for all instances and for every query built below, including the variables declared in
        ''' VerifyStateData.
        ''' </summary>
        Public Shared NameField As String = "ES_05"
        Public Shared AbbreviationField As String = "ES_02"
        Public Shared CountryIdField As String = "ES_03"

        Private Shared ReadOnly sqlEscape As Func(Of Object, String) = AddressOf SqlQuote ' bare sqlEscape in this class gives a quoted literal


        ''' <summary>
        ''' Leaves Id and CountryId05 at 0 and both strings empty; FindBy compares against these
        ''' defaults to decide which properties are search criteria.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' If the table name cannot be resolved or no row matches, the instance silently keeps its
        ''' defaults instead of failing.
        ''' </summary>
        Public Sub New(ByVal Id As Integer)
            GetData(Id)
        End Sub

        ''' <summary>
        ''' Used by FindBy for each result row; a Nothing row leaves the defaults in place.
        ''' </summary>
        Public Sub New(ByVal Row As DataRow)
            GetData(Row)
        End Sub


        Public Property Id As Integer
            Get
                Return m_Id
            End Get
            Set(ByVal value As Integer)
                m_Id = value
            End Set
        End Property

        Public Property Name05 As String
            Get
                Return m_Name05
            End Get
            Set(ByVal value As String)
                m_Name05 = value
            End Set
        End Property

        Public Property Abbreviation05 As String
            Get
                Return m_Abbreviation05
            End Get
            Set(ByVal value As String)
                m_Abbreviation05 = value
            End Set
        End Property

        ''' <summary>
        ''' Auto-implemented, so it has no m_ backing field; it stays 0 when the column is NULL.
        ''' </summary>
        Public Property CountryId05 As Integer


        ''' <summary>
        ''' Uses SELECT * so GetData(Row) can read each column by name; if more than one row matched
        ''' the id, only the first is used.
        ''' </summary>
        Protected Overridable Sub GetData(ByVal Id As Integer)
            Try
                Dim TableName = GetHeaderTableName(BookName)
                If TableName IsNot Nothing Then
                    If TableName.Trim() <> String.Empty Then
                        ' Id is an Integer, so it lands in the WHERE clause as a plain number,
                        ' e.g. Id 7 gives WHERE <IdField> = 7.
                        Dim data = SQLDisconectedSchema.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE " & IdField & " = {1}", TableName, Id), SystemConnectionString)
                        If data IsNot Nothing Then
                            If data.Rows.Count > 0 Then GetData(data.Rows(0))
                        End If
                    End If
                End If
            Catch ex As Exception
                Console.WriteLine("GetData ERROR: " + ex.Message)
                ' Errors are logged to the console and rethrown, so the Id constructor can throw.
                Throw ex
            End Try
        End Sub

        Protected Overridable Sub GetData(ByVal Row As DataRow)
            Try
                If Row Is Nothing Then Return
                ' Id is left unchanged when its column is NULL; Name05 and Abbreviation05 need no
                ' such check because DBNull.ToString() returns an empty string, which stays empty
                ' after Trim.
                If Not IsDBNull(Row(IdField)) Then Id = Row(IdField)
                Me.Name05 = Row(NameField).ToString().Trim()      'Nombre del Estado
                Me.Abbreviation05 = Row(AbbreviationField).ToString().Trim()
                If Not IsDBNull(Row(CountryIdField)) Then
                    ' Relies on implicit conversion of the column value to Integer; a value that
                    ' cannot convert throws and is reported through the catch below.
                    Me.CountryId05 = Row(CountryIdField)    ' ID del País
                End If
            Catch ex As Exception
                Dim msg = "GetData ERROR: " + ex.Message
                Console.WriteLine(msg)
                ' Rethrows as a new Exception that carries only the prefixed message text.
                Throw New Exception(msg)
            End Try
        End Sub

#Region "Operaciones CRUD"

        ''' <summary>
        ''' Id is not sent; the value returned by InsertinBook is passed straight back and m_Id is
        ''' not updated from it.
        ''' </summary>
        Public Overridable Function Insert() As Integer
            Try
                Dim lFieldValues02 As New List(Of CLS_FieldValues)
                lFieldValues02.Add(New CLS_FieldValues(NameField, Name05, FieldType.Texto))
                lFieldValues02.Add(New CLS_FieldValues(AbbreviationField, Abbreviation05, FieldType.Clave))
                ' Insert and Update must list the same columns with the same FieldType, so a new
                ' persisted property has to be added to both lists.
                lFieldValues02.Add(New CLS_FieldValues(CountryIdField, CountryId05, FieldType.Numero))


                Dim Documentos As Integer = Functions.InsertinBook(BookName, lFieldValues02, Nothing)
                Return Documentos
            Catch ex As Exception
                Console.WriteLine("Insert ERROR: " + ex.TargetSite.Name & " : " & ex.Message)
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Uses m_Id both as a field value and as the target row id, so call it only after Id has
        ''' been loaded or set.
        ''' </summary>
        Public Overridable Function Update() As Integer
            Try
                Dim lFieldValues02 As New List(Of CLS_FieldValues)
                lFieldValues02.Add(New CLS_FieldValues(IdField, m_Id, FieldType.Numero))
                lFieldValues02.Add(New CLS_FieldValues(NameField, Name05, FieldType.Texto))
                lFieldValues02.Add(New CLS_FieldValues(AbbreviationField, Abbreviation05, FieldType.Clave))
                lFieldValues02.Add(New CLS_FieldValues(CountryIdField, CountryId05, FieldType.Numero))

                Dim Documentos As Integer = Functions.UpdateinBook(BookName, lFieldValues02, Nothing, m_Id)
                Return Documentos
            Catch ex As Exception
                Console.WriteLine("Update ERROR: " + ex.TargetSite.Name & " : " & ex.Message)
                ' Unlike Insert, failures are not rethrown: the error is logged and -1 is
                ' returned, so callers must check the result instead of catching.
                Return -1
            End Try
        End Function


#End Region

#Region "Helpers"

        ''' <summary>
        ''' Query-by-example: each property of Estate that differs from a new State's default
        ''' becomes an AND clause. For example, Name05 = Nue and CountryId05 = 5, with the rest at
        ''' defaults, give the filter ES_05 LIKE '%Nue%' AND ES_03 = 5, ordered by ES_05. Returns
        ''' Nothing, not an empty list, when Estate is Nothing or no rows match.
        ''' </summary>
        Public Shared Function FindBy(ByVal Estate As State) As List(Of State)
            Dim lst As List(Of State) = Nothing
            Try
                If Estate IsNot Nothing Then
                    Dim TableName = GetHeaderTableName(BookName)
                    If Not String.IsNullOrEmpty(TableName) Then
                        Dim Filter As New StringBuilder
                        Dim Buscador As New State
                        With Estate
                            ' An Id of 0 equals the default and adds no clause, so a search can
                            ' never target Id 0.
                            If .Id <> Buscador.Id Then
                                ' The AND separator is added only after a clause already exists,
                                ' so the first clause never starts with AND.
                                If Filter.ToString().Trim <> "" Then Filter.Append(" AND ")
                                Filter.AppendFormat(" {0} = {1} ", IdField, .Id)
                            End If

                            ' The comparison is trimmed and case-insensitive, so a whitespace-only
                            ' value adds no filter; Abbreviation05 and Name05 must not be Nothing
                            ' here because Trim is called on them. The LIKE itself uses the
                            ' untrimmed value.
                            If .Abbreviation05.Trim.ToUpper() <> Buscador.Abbreviation05.Trim.ToUpper() Then
                                If Filter.ToString().Trim <> "" Then Filter.Append(" AND ")
                                ' Single quotes are doubled so a value containing an apostrophe
                                ' stays inside the SQL literal; the % on both sides makes it a
                                ' substring match.
                                Filter.AppendFormat(" {0} LIKE '%{1}%' ", AbbreviationField, .Abbreviation05.Replace("'", "''"))
                            End If

                            If .Name05.Trim.ToUpper() <> Buscador.Name05.Trim.ToUpper() Then
                                If Filter.ToString().Trim <> "" Then Filter.Append(" AND ")
                                Filter.AppendFormat(" {0} LIKE '%{1}%' ", NameField, .Name05.Replace("'", "''"))
                            End If

                            If .CountryId05 <> Buscador.CountryId05 Then
                                If Filter.ToString().Trim <> "" Then Filter.Append(" AND ")
                                Filter.AppendFormat(" {0} = {1} ", CountryIdField, .CountryId05)
                            End If
                        End With

                        ' With no criteria the filter becomes 1=1, so the WHERE clause stays valid
                        ' and every row is returned.
                        If Not Filter.ToString().Trim <> "" Then
                            Filter.Append(" 1=1 ")
                        Else
                            Filter.Append(" ")
                        End If
                        Dim data As DataTable = SQLDisconectedSchema.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {1} ORDER By {2}  ", TableName, Filter, NameField), SystemConnectionString)
                        If data IsNot Nothing AndAlso Not data.Rows.Count = 0 Then
                            Dim lst2 As New List(Of State)
                            For Each newEstate As DataRow In data.Rows
                                ' Rows with a NULL id are skipped; each kept row becomes a State
                                ' through the DataRow constructor.
                                If Not IsDBNull(newEstate(IdField)) Then lst2.Add(New State(newEstate))
                            Next
                            lst = lst2
                        End If
                    Else
                        ' Raised when the table name is empty or Nothing; the catch below logs it
                        ' and rethrows it.
                        Throw New Exception("State.FindBy(Estate) ERROR: EXISTE MAS DE DOS DOCUMENTOS")
                    End If
                End If
            Catch ex As Exception
                Console.WriteLine("State.FindBy(Estate) ERROR: " + ex.Message)
                Throw ex
            End Try
            Return lst
        End Function

        ''' <summary>
        ''' Returns id, abbreviation, name and country id for every row, in that column order,
        ''' sorted by id ascending.
        ''' </summary>
        Public Shared Function GetSimpleHelpTable() As DataTable
            Dim data As DataTable = Nothing
            Try
                Dim HeaderTableName = GetHeaderTableName(BookName)
                If Not String.IsNullOrEmpty(HeaderTableName) Then


                    ' Every column line ends with a comma except the last one before FROM, so
                    ' adding a column means moving that comma.
                    Dim sql As New StringBuilder("SELECT ")
                    sql.AppendLine()
                    sql.AppendLine(String.Format(" {0}, ", IdField))
                    sql.AppendLine(String.Format(" {0}, ", AbbreviationField))
                    sql.AppendLine(String.Format(" {0}, ", NameField))
                    sql.AppendLine(String.Format(" {0} ", CountryIdField))
                    sql.AppendLine(String.Format(" FROM {0} ", HeaderTableName))
                    sql.AppendLine(String.Format(" ORDER BY {0} ASC", IdField))

                    data = SQLDisconectedSchema.ExecuteDatatable(sql.ToString(), SystemConnectionString)

                Else
                    ' This exception is caught by the handler below and wrapped again, so its
                    ' message arrives with the method prefix twice.
                    Throw New Exception("State.GetSimpleHelpTable ERROR: EXISTE MAS DE UN DOCUMENTO")
                End If
            Catch ex As Exception
                Dim msg As String = "State.GetSimpleHelpTable ERROR: " + ex.Message
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
            Return data
        End Function

        ''' <summary>
        ''' Returns only abbreviation and name for one country; there is no ORDER BY, so rows come
        ''' in whatever order the server returns.
        ''' </summary>
        Public Shared Function GetSimpleHelpTable(ByVal CountryId As Integer) As DataTable
            Dim data As DataTable = Nothing
            Try
                Dim TableName = GetHeaderTableName(BookName)
                If Not String.IsNullOrEmpty(TableName) Then
                    ' The WHERE text is concatenated into the pattern before String.Format runs,
                    ' so only {0} to {2} are placeholders; CountryId 5 yields WHERE ES_03=5.
                    data = SQLDisconectedSchema.ExecuteDatatable(String.Format("SELECT {0},{1} FROM {2} WHERE " + CountryIdField + "=" & CountryId, AbbreviationField, NameField, TableName), SystemConnectionString)
                Else
                    Throw New Exception("State.GetSimpleHelpTable ERROR: EXISTE MAS DE UN DOCUMENTO")
                End If
            Catch ex As Exception
                Dim msg = "State.GetSimpleHelpTable ERROR: " + ex.Message
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
            Return data
        End Function

        ''' <summary>
        ''' Does its work only while GetLastAssignedDocumentNumber reports 0 for the book; otherwise
        ''' it returns 0 without touching the database. When the script runs, the returned status is
        ''' the ExecuteNonQuery result.
        ''' </summary>
        Public Shared Function VerifyStateData() As Integer
            Dim status As Integer = 0
            Try
                If CLS_Book.GetLastAssignedDocumentNumber(BookName) = 0 Then
                    Dim sql_SA As New StringBuilder()
                    'Aquí se destruyen los índices
                    Dim TableName = GetHeaderTableName(BookName)
                    If TableName IsNot Nothing Then
                        If TableName.Trim() <> String.Empty Then
                            ' The prefix is written once at the start of the batch, so the table,
                            ' field and book id variables are declared only once.
                            Dim sqlPrefix = String.Format("DECLARE @TableName SYSNAME = '{0}', @TableState05 SYSNAME = '{1}', @TableState03 SYSNAME = '{2}' " + vbCrLf + CLS_Book.MinetraVariables() +
                                                          "DECLARE @BookId INT = " + CLS_Book.MinetraWrite(CStr(New CLS_Conf_Bloq().GetBookId(BookName))) +
                                                          " " + vbCrLf + "SET NOCOUNT ON " + vbCrLf, TableName, NameField, CountryIdField)
                            ' The prefix binds the table name, NameField and CountryIdField to SQL
                            ' variables, adds the shared variables from CLS_Book.MinetraVariables,
                            ' sets @BookId from the book id passed through MinetraWrite, and turns
                            ' on SET NOCOUNT.
                            sql_SA.AppendLine(sqlPrefix)
                            ' Each event name is inserted into STR as a quoted literal built by
                            ' sqlEscape; all of these rows are written before dbo.SP_STR is
                            ' executed later in the same script.
                            sql_SA.AppendLine(String.Format("INSERT INTO [STR] (Event) VALUES ({0})", sqlEscape("DISABLE INDEXES"), 1))
                            sql_SA.AppendLine(String.Format("INSERT INTO [STR] (Event) VALUES ({0})", sqlEscape("DISABLE KEYS"), 1))
                            sql_SA.AppendLine(String.Format("INSERT INTO [STR] (Event) VALUES ({0})", sqlEscape("DISABLE LOOKUP KEYS"), 1))
                            sql_SA.AppendLine(String.Format("INSERT INTO [STR] (Event) VALUES ({0})", sqlEscape("DISABLE WARNINGS"), 1))
                            sql_SA.AppendLine(String.Format("INSERT INTO [STR] (Event) VALUES ({0})", sqlEscape("DISABLE ALERTS"), 1))
                            sql_SA.AppendLine(String.Format("INSERT INTO [STR] (Event) VALUES ({0})", sqlEscape("DISABLE DEFAULTS"), 1))
                            sql_SA.AppendLine(String.Format("INSERT INTO [STR] (Event) VALUES ({0})", sqlEscape("DISABLE CONTROL CLUSTER"), 1))
                            sql_SA.AppendLine(String.Format("INSERT INTO [STR] (Event) VALUES ({0})", sqlEscape("DISABLE MENUS"), 1))
                            sql_SA.AppendLine(String.Format("INSERT INTO [STR] (Event) VALUES ({0})", sqlEscape("DISABLE KEYS REFERENCE"), 1))
                            sql_SA.AppendLine(String.Format("INSERT INTO [STR] (Event) VALUES ({0})", sqlEscape("DISABLE CONSISTENCY CHECK"), 1))
                            sql_SA.AppendLine(String.Format("INSERT INTO [STR] (Event) VALUES ({0})", sqlEscape("DISABLE ASSIGNMENT CHECK"), 1))
                            sql_SA.AppendLine(String.Format("INSERT INTO [STR] (Event) VALUES ({0})", sqlEscape("DISABLE FULL ASSIGNMENT"), 1))
                            sql_SA.AppendLine(String.Format("INSERT INTO [STR] (Event) VALUES ({0})", sqlEscape("DISABLE FULL CONSISTENCY CHECK"), 1))
                            sql_SA.AppendLine(String.Format("INSERT INTO [STR] (Event) VALUES ({0})", sqlEscape("DISABLE COMPLETE ASSIGNMENT"), 1))
                            sql_SA.AppendLine(String.Format("INSERT INTO [STR] (Event) VALUES ({0})", sqlEscape("DISABLE COMPLETE CONSISTENCY CHECK"), 1))
                            sql_SA.AppendLine(String.Format("INSERT INTO [STR] (Event) VALUES ({0})", sqlEscape("DISABLE REPLICATION"), 1))
                            sql_SA.AppendLine(String.Format("INSERT INTO [STR] (Event) VALUES ({0})", sqlEscape("DISABLE PRIMARY KEY"), 1))
                            sql_SA.AppendLine(String.Format("INSERT INTO [STR] (Event) VALUES ({0})", sqlEscape("DISABLE REFERENTIAL KEY"), 1))
                            sql_SA.AppendLine(String.Format("INSERT INTO [STR] (Event) VALUES ({0})", sqlEscape("DISABLE BOOK NAME KEY"), 1))
                            sql_SA.AppendLine(String.Format("INSERT INTO [STR] (Event) VALUES ({0})", sqlEscape("DISABLE UNIQUE KEY"), 1))
                            sql_SA.AppendLine(String.Format("INSERT INTO [STR] (Event) VALUES ({0})", sqlEscape("DISABLE CHECK KEY"), 1))
                            sql_SA.AppendLine(String.Format("INSERT INTO [STR] (Event) VALUES ({0})", sqlEscape("DISABLE KEY EXPRESSION"), 1))
                            sql_SA.AppendLine(String.Format("INSERT INTO [STR] (Event) VALUES ({0})", sqlEscape("DISABLE DELETE TRIGGER"), 1))
                            sql_SA.AppendLine(String.Format("INSERT INTO [STR] (Event) VALUES ({0})", sqlEscape("DISABLE UPDATE TRIGGER"), 1))
                            sql_SA.AppendLine(String.Format("INSERT INTO [STR] (Event) VALUES ({0})", sqlEscape("DISABLE TRIGGER"), 1))
                            sql_SA.AppendLine(String.Format("INSERT INTO [STR] (Event) VALUES ({0})", sqlEscape("DISABLE INSERT"), 1))
                            sql_SA.AppendLine(String.Format("INSERT INTO [STR] (Event) VALUES ({0})", sqlEscape("DISABLE DELETE"), 1))
                            sql_SA.AppendLine(String.Format("INSERT INTO [STR] (Event) VALUES ({0})", sqlEscape("DISABLE UPDATE"), 1))
                            sql_SA.AppendLine(String.Format("INSERT INTO [STR] (Event) VALUES ({0})", sqlEscape("DISABLE CONSTRAINTS"), 1))
                            sql_SA.AppendLine(String.Format("INSERT INTO [STR] (Event) VALUES ({0})", sqlEscape("DISABLE STATISTICS"), 1))
                            sql_SA.AppendLine(String.Format("INSERT INTO [STR] (Event) VALUES ({0})", sqlEscape("DISABLE IDENTITY"), 1))
                            sql_SA.AppendLine(String.Format("INSERT INTO [STR] (Event) VALUES ({0})", sqlEscape("DISABLE DEFAULT VALUES"), 1))
                            ' After the event rows, the table is deactivated and the rows whose
                            ' TABLEID equals this book's id are deleted; GetBookId is called again
                            ' here instead of reusing @BookId.
                            sql_SA.AppendLine(String.Format("DEACTIVATE [{0}]", TableName))
                            sql_SA.AppendLine(String.Format("DELETE FROM [{0}] WHERE TABLEID = {1}", TableName, New CLS_Conf_Bloq().GetBookId(BookName)))
                            Dim sql As New StringBuilder("")
                            sql.AppendLine()
                            sql.Append(sql_SA.ToString())
                            ' The script ends with GO lines around exec dbo.SP_STR and EXEC
                            ' dbo.SP_CRP, in that order, and the whole text is sent as one string
                            ' to SqlHelper.ExecuteNonQuery.
                            sql.AppendLine("GO")
                            sql.AppendLine("exec dbo.SP_STR")
                            sql.AppendLine("GO")
                            sql.AppendLine("EXEC [dbo].[SP_CRP]")
                            status = SqlHelper.ExecuteNonQuery(sql.ToString(), SystemConnectionString)
                        End If
                    Else
                        ' Reached only when the table name is Nothing; a blank name instead skips
                        ' the inner If and also ends up returning 0.
                        Return status
                    End If
                Else
                    ' A book that already has an assigned document number is left alone and
                    ' reported as 0.
                    status = 0
                End If
            Catch ex As Exception
                Dim txt = "ACTUALIZACION DE ESTADOS ERROR: " + ex.Message
                Console.WriteLine(txt)
                ' Failures are wrapped with a prefixed message and rethrown to the caller.
                Throw New Exception(txt)
            End Try
            Return status
        End Function

#End Region


    End Class

End Namespace
