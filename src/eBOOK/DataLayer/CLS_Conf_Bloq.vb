Imports System.Text
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess
Imports LORVAVEX.PROCNASA.Funciones

Namespace eBOOK.DataLayer

    ''' <summary>
    ''' Data access for the CONF_BLOQ book table. Each method builds its SQL text by concatenation
    ''' and runs it through the SqlHelper or SQLDisconectedSchema helpers. Every full-row read goes
    ''' through GetBook(Row), which maps the columns onto a CLS_BookInfo. Writes encode Status 0 as
    ''' 'ENABLED' and any other value as 'DISABLED', and the readers map that text back.
    ''' </summary>
    Public Class CLS_Conf_Bloq
        ''' <summary>
        ''' Every text property embedded in a statement passes through this delegate, so all string
        ''' literals in the class go through SqlQuote. Numeric values, dates and flag literals are
        ''' concatenated straight into the SQL text.
        ''' </summary>
        Private Shared ReadOnly sqlEscape As Func(Of Object, String) = AddressOf SqlQuote ' bare sqlEscape in this class gives a quoted literal

#Region "Properties"

        ''' <summary>
        ''' Every query method reads this except the two-argument GetBookId. If the parameterless
        ''' constructor found no global configuration it stays Nothing. Only the single-argument
        ''' GetBookId falls back to the system connection string by itself.
        ''' </summary>
        Public Property ConnectionString As String

        ''' <summary>
        ''' Only the single-argument GetBookId checks this. When it is set, that lookup runs through
        ''' the transaction's ExecuteScalar instead of the connection string. Every other method
        ''' ignores it and uses ConnectionString.
        ''' </summary>
        Public Property Transaction As PROCNASA.DataAccess.CLS_SqlCommandWithTransaction

#End Region

#Region "Constructors"

        Sub New()
            ' The global configuration may not be loaded yet; checking for Nothing avoids a
            ' NullReferenceException. In that case ConnectionString stays Nothing and must be
            ' assigned before any query method runs.
            If PROCNASA.GLOBAL.CONFIG IsNot Nothing Then
                ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString
            End If
        End Sub

        Sub New(ConnectionString As String)
            ' The parameter has the same name as the property, so Me is needed to reach the
            ' property.
            Me.ConnectionString = ConnectionString
        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' Devuelve el script de inserción del bloq de información
        ''' </summary>
        ''' <param name="BookInfo"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Friend Overridable Function GetInsertScript(BookInfo As EntityObjects.CLS_BookInfo) As String
            ' The only paths that leave this as Nothing end in a throw, so a script that is
            ' returned is never Nothing.
            Dim script As String = Nothing
            Try
                If BookInfo IsNot Nothing Then
                    With BookInfo
                        ' A Nothing or empty table name becomes the bare SQL keyword Null, not a
                        ' quoted empty string, so the column stays NULL. GetBook(Row) later reads
                        ' that NULL back as an empty string through ToString.
                        Dim headerTableName As String = If(Not String.IsNullOrEmpty(.HeaderTableName), sqlEscape(.HeaderTableName), "Null")
                        Dim detailTableName As String = If(Not String.IsNullOrEmpty(.DetailTableName), sqlEscape(.DetailTableName), "Null")
                        ' The column list and the values list must stay aligned position by
                        ' position: 35 of each, with CreateDate, CloseDate and LastModification
                        ' taken from the server clock. Any CreateDate, CloseDate or
                        ' LastModification already set on BookInfo is therefore ignored on insert.
                        ' IsMonthlyBook is written as the text 'TRUE' or 'False', while the other
                        ' flags are written as 1 or 0. The trailing SELECT SCOPE_IDENTITY() turns
                        ' the batch into a scalar query returning the identity created by this
                        ' insert.
                        script = "Insert Into CONF_BLOQ (Name, Description, TemplateId, InitialFolio, ActualFolio, Status, LastUser, Report1" & _
                                ", Position, IsMonthlyBook, Report2, OptionalProcess, OptionalParameters, MandatoryProcess, MandatoryParameters" & _
                                ", IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, PartialName1, PartialName2, PartialName3, PartialName4" & _
                                ", PartialName5, TaskList1, TaskList2, Folder, IsForModule, ModuleName, IdObjetoObligatorio, CreateDate, CloseDate, HeaderTableName, DetailTableName" & _
                                ", LastModification) values " & _
                                "(" & sqlEscape(.Name) & ", " & sqlEscape(.Description) & ", " & .TemplateId & ", " & .InitialFolio & ", " & .ActualFolio & "," & _
                                IIf(.Status = 0, "'ENABLED'", "'DISABLED'") & ", " & sqlEscape(.LastUser) & ", " & sqlEscape(.Report1) & ", " & .Position & ", " & IIf(.isMonthlyBook = True, "'TRUE'", "'False'") & ", " & sqlEscape(.Report2) & _
                                ", " & sqlEscape(.OptionalProcess) & ", " & sqlEscape(.OptionalParameters) & ", " & sqlEscape(.MandatoryProcess) & ", " & sqlEscape(.MandatoryParameters) & "," & IIf(.IsVirtualBook = True, "1", "0") & "," & IIf(.IsWorkSpace = True, 1, 0) & "," & IIf(.IsInternalBook = True, 1, 0) & "," & IIf(.IsExcelBook, 1, 0) & ", " & _
                                sqlEscape(.PartialName1) & ", " & sqlEscape(.PartialName2) & ", " & sqlEscape(.PartialName3) & ", " & sqlEscape(.PartialName4) & ", " & sqlEscape(.PartialName5) & ", " & .TaskList1 & ", " & .TaskList2 & ", " & sqlEscape(.Folder) & ", " & IIf(.IsForModule, 1, 0) & ", " & sqlEscape(If(.ModuleName, String.Empty)) & ", " & .IdObjetoObligatorio & ", " & _
                                "getdate(), getdate(), " & headerTableName & ", " & detailTableName & ", getDate()); " & _
                                "SELECT SCOPE_IDENTITY()"
                    End With
                Else
                    ' This is thrown inside the Try, so the Catch below wraps it. The caller sees
                    ' "CLS_Conf_Bloq.GetInsertScript Error: Parameter BookInfo is nothing."
                    Throw New Exception("Parameter BookInfo is nothing.")
                End If

            Catch ex As Exception
                ' Any failure, including a property conversion during concatenation, is rethrown
                ' as a plain Exception. It carries only the prefixed message: the original
                ' exception type and stack are not attached as an inner exception.
                Dim errorMessage As String = "CLS_Conf_Bloq.GetInsertScript Error: " & ex.Message
                Console.WriteLine(errorMessage)
                Throw New Exception(errorMessage)
            End Try

            Return script
        End Function

        ''' <summary>
        ''' Inserta un bloq en la tabla CONF_BLOQ
        ''' </summary>
        ''' <param name="BookInfo"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Insert(BookInfo As EntityObjects.CLS_BookInfo) As Integer
            Try
                ' Runs the generated batch and converts its scalar result, the new identity value,
                ' to Integer. A Nothing argument is wrapped twice and surfaces as
                ' "CLS_Conf_Bloq.Insert Error: CLS_Conf_Bloq.GetInsertScript Error: Parameter
                ' BookInfo is nothing."
                Dim bookId As Integer = PROCNASA.DataAccess.SqlHelper.ExecuteScalar(GetInsertScript(BookInfo), Me.ConnectionString)
                Return bookId

            Catch ex As Exception
                ' The message only carries the method prefix and the inner message. A caller that
                ' needs the original exception type cannot get it from here.
                Dim errorMessage As String = String.Format("CLS_Conf_Bloq.Insert Error: {0}", ex.Message)
                Console.WriteLine(errorMessage)
                Throw New Exception(errorMessage)
            End Try

        End Function

        ''' <summary>
        ''' Actualiza la información del bloq
        ''' </summary>
        ''' <param name="BookInfo"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Update(BookInfo As EntityObjects.CLS_BookInfo) As Integer
            Try
                ' When BookInfo is Nothing, no statement runs and nothing is thrown. Execution
                ' reaches End Function, and the function returns the Integer default, 0.
                If BookInfo IsNot Nothing Then
                    With BookInfo
                        ' Overwrites every column except InitialFolio, ActualFolio, CreateDate,
                        ' HeaderTableName and DetailTableName, which keep their stored values.
                        ' Unlike Insert, CloseDate and LastModification come from BookInfo. They
                        ' are formatted as year-month-day hour:minute, so seconds and fractions
                        ' are dropped. Status and the flags use the same encodings as
                        ' GetInsertScript, and the row is matched on the Id column.
                        Dim bookId As Integer = PROCNASA.DataAccess.SqlHelper.ExecuteScalar("update CONF_BLOQ set " &
                                "Name = " & sqlEscape(.Name) & ", Description = " & sqlEscape(.Description) & ", TemplateId = " & .TemplateId & ", CloseDate = '" & Format(.CloseDate, "yyyy-MM-dd HH:mm") & "', Status = " & IIf(.Status = 0, "'ENABLED'", "'DISABLED'") & _
                                ", LastUser = " & sqlEscape(.LastUser) & ", LastModification = '" & Format(.LastModification, "yyyy-MM-dd HH:mm") & "', Report1 = " & sqlEscape(.Report1) & ", Position = " & .Position & ", IsMonthlyBook = " & IIf(.isMonthlyBook = True, "'TRUE'", "'False'") & ", Report2 = " & sqlEscape(.Report2) & _
                                ", OptionalProcess = " & sqlEscape(.OptionalProcess) & ", OptionalParameters = " & sqlEscape(.OptionalParameters) & ", MandatoryProcess = " & sqlEscape(.MandatoryProcess) & ", MandatoryParameters = " & sqlEscape(.MandatoryParameters) & _
                                ", IsVirtualBook = " & IIf(.IsVirtualBook = True, 1, 0) & ", IsWorkSpace = " & IIf(.IsWorkSpace = True, 1, 0) & ", IsInternalBook = " & IIf(.IsInternalBook = True, 1, 0) & ", IsExcelBook = " & IIf(.IsExcelBook, 1, 0) & _
                                ", PartialName1 = " & sqlEscape(.PartialName1) & ", PartialName2 = " & sqlEscape(.PartialName2) & ", PartialName3 = " & sqlEscape(.PartialName3) & ", PartialName4 = " & sqlEscape(.PartialName4) & ", PartialName5 = " & sqlEscape(.PartialName5) & _
                                ", TaskList1 = " & .TaskList1 & ", TaskList2 = " & .TaskList2 & ", Folder = " & sqlEscape(.Folder) & ", IsForModule = " & IIf(.IsForModule, 1, 0) & ", ModuleName = " & sqlEscape(If(.ModuleName, String.Empty)) & ", IdObjetoObligatorio = " & .IdObjetoObligatorio & _
                                " where Id= " & .Id, Me.ConnectionString)
                        Return bookId
                    End With
                End If

            Catch ex As Exception
                ' Errors from building or running the statement are rewrapped with an "Update"
                ' prefix. The original exception is not kept as an inner exception.
                Dim errorMessage As String = String.Format("CLS_Conf_Bloq.Update Error: {0}", ex.Message)
                Console.WriteLine(errorMessage)
                Throw New Exception(errorMessage)
            End Try

        End Function

        ''' <summary>
        ''' Elimina un bloq por su Id
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Delete(BookId As Integer) As Integer
            Try
                ' The trailing SELECT @@ROWCOUNT makes the scalar the number of rows the delete
                ' removed. That is 1 when ID_BLOQ matched a row and 0 when nothing matched, so a
                ' missing id comes back as 0 rather than an exception.
                Dim id As Integer = PROCNASA.DataAccess.SqlHelper.ExecuteScalar("Delete from CONF_BLOQ where ID_BLOQ = " & BookId & "; SELECT @@ROWCOUNT", Me.ConnectionString)
                Return id

            Catch ex As Exception
                Dim errorMessage As String = "CLS_Conf_Bloq.Delete Error: " & ex.Message
                Console.WriteLine(errorMessage)
                Throw New Exception(errorMessage)
            End Try

        End Function

        ''' <summary>
        ''' Elimina un bloq por su Id y actualiza las tablas relacionadas
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function DeleteLogic(BookId As Integer) As Integer
            ' The statements are collected here and sent as one batch. Each one is on its own line
            ' and ends with a semicolon.
            Dim sql As New StringBuilder()
            Try
                ' Account rows are detached, not deleted: their ID_BLOQ becomes NULL and ORDEN 0.
                ' Concept and layout rows for the book are then deleted, and system events
                ' referencing the id are deactivated. The batch never issues a statement against
                ' CONF_BLOQ itself.
                sql.AppendLine("UPDATE CONF_CUENTAS SET ID_BLOQ = Null, ORDEN = 0 WHERE ID_BLOQ = " & BookId & ";")
                sql.AppendLine("DELETE FROM CONF_BLOQ_CONCEPTOS WHERE BOOKID = " & BookId & ";")
                sql.AppendLine("DELETE FROM LAYOUT_BLOQ WHERE ID_BLOQ = " & BookId & ";")
                sql.AppendLine("UPDATE SYSTEM_EVENTS SET ACTIVE = 0 WHERE ENTITY_REFERENCE = " & BookId & ";")

                ' The book's header table name is looked up per id and inserted into the SQL as
                ' plain text. It must therefore be a valid table name; an empty result leaves
                ' "Update  Set ..." in the batch, which the server rejects.
                Dim headerTableName As String = Functions.GetHeaderTableName(BookId)
                Dim detailTableName As String = Functions.GetDetailTableName("ID_BLOQ = ")
                ' Clears the book reference in the book's own header table, the table named by the
                ' lookup above. The account, concept, layout and event statements come earlier in
                ' the same batch.
                sql.AppendLine(String.Format("Update {0} Set ID_BLOQ = null where ID_BLOQ = {1};", headerTableName, BookId))

                ' The batch goes through SQLDisconectedSchema rather than SqlHelper. Any failure
                ' in any statement lands in the Catch below and is rewrapped with the
                ' "DeleteLogic" prefix.
                Dim id As Integer = Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteScalar(sql.ToString(), Me.ConnectionString)
                Return id

            Catch ex As Exception
                Dim errorMessage As String = "CLS_Conf_Bloq.DeleteLogic Error: " & ex.Message
                Console.WriteLine(errorMessage)
                Throw New Exception(errorMessage)
            End Try

        End Function

        ''' <summary>
        ''' Recupera la configuración de un bloq
        ''' </summary>
        ''' <param name="BookId"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetBook(BookId As Integer) As EntityObjects.CLS_BookInfo

            Dim bloqInfo As EntityObjects.CLS_BookInfo = Nothing
            Try
                ' Only the first row is mapped. When no row has this ID_BLOQ, or the helper
                ' returns no table, bloqInfo stays Nothing and the method returns Nothing without
                ' an error.
                Dim dt As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable("Select * From CONF_BLOQ Where ID_BLOQ = " & BookId, Me.ConnectionString)

                If dt IsNot Nothing Then
                    If dt.Rows.Count > 0 Then
                        bloqInfo = GetBook(dt.Rows(0))
                    End If
                End If

            Catch ex As Exception
                Dim errorMessage As String = "CLS_Conf_Bloq.GetBook Error: " & ex.Message
                Console.WriteLine(errorMessage)
                Throw New Exception(errorMessage)
            End Try
            Return bloqInfo

        End Function

        ''' <summary>
        ''' Recupera la configuración de un bloq
        ''' </summary>
        ''' <param name="BookName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetBook(BookName As String) As EntityObjects.CLS_BookInfo

            Dim bloqInfo As EntityObjects.CLS_BookInfo = Nothing
            Try
                ' The SQL_Latin1_General_CP1_CI_AS collation makes the name match case-insensitive
                ' but accent-sensitive, and only ENABLED rows qualify. A Nothing name is sent as
                ' an empty literal. The name is not trimmed here, unlike in GetBookId. If several
                ' enabled rows differ only in case, only the first returned row is mapped.
                Dim dt As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable("Select * From CONF_BLOQ Where Name COLLATE SQL_Latin1_General_CP1_CI_AS = " & sqlEscape(If(BookName, String.Empty)) & " and STATUS = 'ENABLED' ", Me.ConnectionString)

                If dt IsNot Nothing Then
                    If dt.Rows.Count > 0 Then
                        bloqInfo = GetBook(dt.Rows(0))
                    End If
                End If

            Catch ex As Exception
                Dim errorMessage As String = "CLS_Conf_Bloq.GetBook Error: " & ex.Message
                Console.WriteLine(errorMessage)
                Throw New Exception(errorMessage)
            End Try
            Return bloqInfo

        End Function

        ''' <summary>
        ''' Devuelve un bloq
        ''' </summary>
        ''' <param name="Row"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetBook(Row As DataRow) As EntityObjects.CLS_BookInfo
            ' Unlike the other readers, this overload has no Try, so its "Parameter Row is
            ' nothing." exception reaches the caller without a prefix. Every column read below
            ' must exist in the row's table, because the DataRow indexer throws ArgumentException
            ' for an unknown column name. Rows from "Select * From CONF_BLOQ" satisfy this.
            If Row IsNot Nothing Then
                Dim BookInfo As New EntityObjects.CLS_BookInfo
                With BookInfo
                    If Not IsDBNull(Row("ID_BLOQ")) Then
                        ' Numeric and date columns are assigned only when not DBNull. A NULL
                        ' therefore leaves the value a new CLS_BookInfo starts with.
                        .Id = Row("ID_BLOQ")
                    End If
                    ' ToString on a DBNull value yields an empty string, so text columns that are
                    ' NULL come back as "", never Nothing.
                    .Name = Row("NAME").ToString.Trim
                    .Description = Row("Description").ToString.Trim

                    If Not IsDBNull(Row("TemplateId")) Then
                        .TemplateId = Row("TemplateId")
                    End If

                    If Not IsDBNull(Row("CreateDate")) Then
                        .CreateDate = Row("CreateDate")
                    End If

                    If Not IsDBNull(Row("CloseDate")) Then
                        .CloseDate = Row("CloseDate")
                    End If

                    If Not IsDBNull(Row("InitialFolio")) Then
                        .InitialFolio = Row("InitialFolio")
                    End If

                    If Not IsDBNull(Row("ActualFolio")) Then
                        .ActualFolio = Row("ActualFolio")
                    End If

                    ' The stored text is trimmed and upper-cased before matching, so ' enabled '
                    ' still maps to Enabled. Any other text, including NULL (which becomes ""),
                    ' matches neither case and leaves Status at its default.
                    Dim status As String = Row("Status").ToString().Trim().ToUpper()
                    Select Case status
                        Case "ENABLED"
                            .Status = EntityObjects.CLS_BookInfo.eStatus.Enabled
                        Case "DISABLED"
                            .Status = EntityObjects.CLS_BookInfo.eStatus.Disabled
                    End Select

                    .LastUser = Row("LastUser").ToString.Trim
                    If Not IsDBNull(Row("LastModification")) Then
                        .LastModification = Row("LastModification")
                    End If

                    .Report1 = Row("Report1").ToString().Trim
                    If Not IsDBNull(Row("Position")) Then
                        .Position = Row("Position")
                    End If

                    If Not IsDBNull(Row("IsMonthlyBook")) Then
                        ' Matches the 'TRUE' text written by Insert and Update, in any letter
                        ' case. 'False' or any other text leaves isMonthlyBook at its default.
                        If (Row("IsMonthlyBook").ToString().Trim.ToUpper = "TRUE") Then
                            .isMonthlyBook = True
                        End If
                    End If

                    .Report2 = Row("Report2").ToString().Trim
                    .OptionalProcess = Row("OptionalProcess").ToString().Trim
                    .OptionalParameters = Row("OptionalParameters").ToString().Trim
                    .MandatoryProcess = Row("MandatoryProcess").ToString().Trim
                    .MandatoryParameters = Row("MandatoryParameters").ToString().Trim

                    If Not IsDBNull(Row("IsVirtualBook")) Then
                        ' Only a value that compares equal to 1 sets the flag. A 0 or any other
                        ' value leaves the default in place.
                        If Row("IsVirtualBook") = 1 Then
                            .IsVirtualBook = True
                        End If
                    End If

                    If Not IsDBNull(Row("IsWorkSpace")) Then
                        ' Assigned directly, so the stored value is converted to Boolean: a bit
                        ' column maps as is, and any nonzero number becomes True.
                        .IsWorkSpace = Row("IsWorkSpace")
                    End If

                    If Not IsDBNull(Row("IsInternalBook")) Then
                        .IsInternalBook = Row("IsInternalBook")
                    End If

                    If Not IsDBNull(Row("IsExcelBook")) Then
                        .IsExcelBook = Row("IsExcelBook")
                    End If
                    .PartialName1 = Row("PartialName1").ToString().Trim
                    .PartialName2 = Row("PartialName2").ToString().Trim
                    .PartialName3 = Row("PartialName3").ToString().Trim
                    .PartialName4 = Row("PartialName4").ToString().Trim
                    .PartialName5 = Row("PartialName5").ToString().Trim

                    If Not IsDBNull(Row("TaskList1")) Then
                        .TaskList1 = Row("TaskList1")
                    End If

                    If Not IsDBNull(Row("TaskList2")) Then
                        .TaskList2 = Row("TaskList2")
                    End If
                    .Folder = Row("Folder").ToString().Trim

                    ' AndAlso keeps the comparisons from running on DBNull. Both tests are needed:
                    ' with late binding, a Boolean True compared with 1 is False, because True
                    ' converts to -1. The OrElse branch covers a bit column, and the first test
                    ' covers an integer column holding 1.
                    If Not IsDBNull(Row("isForModule")) AndAlso (Row("isForModule") = 1 OrElse Row("isForModule") = True) Then
                        .IsForModule = True
                    End If

                    .HeaderTableName = Row("HeaderTableName").ToString.Trim
                    .DetailTableName = Row("DetailTableName").ToString.Trim
                    .ModuleName = Row("ModuleName").ToString.Trim

                    If Not IsDBNull(Row("IdObjetoObligatorio")) Then
                        .IdObjetoObligatorio = Row("IdObjetoObligatorio")
                    End If

                End With
                Return BookInfo
            Else
                Throw New Exception("Parameter Row is nothing.")
            End If

        End Function

        ''' <summary>
        ''' Busca un bloq por la información pasada en el parametro BookInfo
        ''' </summary>
        ''' <param name="Book"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function FindBy(Book As EntityObjects.CLS_BookInfo) As List(Of EntityObjects.CLS_BookInfo)

            ' Stays Nothing when the query returns no rows. Callers get Nothing, not an empty
            ' list, when nothing matches.
            Dim result As List(Of EntityObjects.CLS_BookInfo) = Nothing
            Try
                If Book IsNot Nothing Then
                    ' Query by example. A property becomes an equality filter only when it differs
                    ' from the value on a freshly constructed CLS_BookInfo, so properties left at
                    ' their defaults mean "any value". As a result, a search can never ask for a
                    ' column equal to that default value.
                    Dim DefaultBook As New EntityObjects.CLS_BookInfo
                    Dim filters As String = String.Empty

                    ' Every block follows the same pattern: the first filter is written bare, and
                    ' each later one is prefixed with "and". Whether a filter is the first is
                    ' decided by checking whether filters is still empty after Trim.
                    If Book.Id <> DefaultBook.Id Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " Id = " & Book.Id
                        Else
                            filters = filters & " and Id = " & Book.Id
                        End If
                    End If

                    If Book.TemplateId <> DefaultBook.TemplateId Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " TemplateId = " & Book.TemplateId
                        Else
                            filters = filters & " and TemplateId = " & Book.TemplateId
                        End If
                    End If

                    ' The comparison with the default ignores case, so a Name that differs from
                    ' the default only in letter case is treated as unset and adds no filter. The
                    ' SQL equality itself follows the column's collation.
                    If String.Compare(Book.Name, DefaultBook.Name, True) <> 0 Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " Name = " & sqlEscape(Book.Name) & ""
                        Else
                            filters = filters & " and Name = " & sqlEscape(Book.Name) & ""
                        End If
                    End If

                    ' The status condition is appended unconditionally, so every search is limited
                    ' to one status, and filters is never empty from here on. Example: Name "A"
                    ' with everything else default and Status 0 produces " Name = " plus the
                    ' quoted A, then " and STATUS = 'ENABLED' ".
                    If filters.Trim() = String.Empty Then
                        filters = filters & " STATUS = " & IIf(Book.Status = 0, "'ENABLED'", "'DISABLED'") & " "

                    Else
                        filters = filters & " and STATUS = " & IIf(Book.Status = 0, "'ENABLED'", "'DISABLED'") & " "
                    End If

                    If Book.ActualFolio <> DefaultBook.ActualFolio Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " ActualFolio = " & Book.ActualFolio
                        Else
                            filters = filters & " and ActualFolio = " & Book.ActualFolio
                        End If
                    End If

                    If Book.InitialFolio <> DefaultBook.InitialFolio Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " InitialFolio = " & Book.InitialFolio
                        Else
                            filters = filters & " and InitialFolio = " & Book.InitialFolio
                        End If
                    End If

                    If Book.TaskList1 <> DefaultBook.TaskList1 Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " TaskList1 = " & Book.TaskList1
                        Else
                            filters = filters & " and TaskList1 = " & Book.TaskList1
                        End If
                    End If

                    If Book.TaskList2 <> DefaultBook.TaskList2 Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " TaskList2 = " & Book.TaskList2
                        Else
                            filters = filters & " and TaskList2 = " & Book.TaskList2
                        End If
                    End If

                    If String.Compare(Book.Description, DefaultBook.Description, True) <> 0 Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " Description = " & sqlEscape(Book.Description) & ""
                        Else
                            filters = filters & " and Description = " & sqlEscape(Book.Description) & ""
                        End If
                    End If

                    If String.Compare(Book.MandatoryParameters, DefaultBook.MandatoryParameters, True) <> 0 Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " MandatoryParameters = " & sqlEscape(Book.MandatoryParameters) & ""
                        Else
                            filters = filters & " and MandatoryParameters = " & sqlEscape(Book.MandatoryParameters) & ""
                        End If
                    End If

                    If String.Compare(Book.OptionalParameters, DefaultBook.OptionalParameters, True) <> 0 Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " OptionalParameters = " & sqlEscape(Book.OptionalParameters) & ""
                        Else
                            filters = filters & " and OptionalParameters = " & sqlEscape(Book.OptionalParameters) & ""
                        End If
                    End If

                    If String.Compare(Book.PartialName1, DefaultBook.PartialName1, True) <> 0 Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " PartialName1 = " & sqlEscape(Book.PartialName1) & ""
                        Else
                            filters = filters & " and PartialName1 = " & sqlEscape(Book.PartialName1) & ""
                        End If
                    End If

                    If String.Compare(Book.PartialName2, DefaultBook.PartialName2, True) <> 0 Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " PartialName2 = " & sqlEscape(Book.PartialName2) & ""
                        Else
                            filters = filters & " and PartialName2 = " & sqlEscape(Book.PartialName2) & ""
                        End If
                    End If

                    If String.Compare(Book.PartialName3, DefaultBook.PartialName3, True) <> 0 Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " PartialName3 = " & sqlEscape(Book.PartialName3) & ""
                        Else
                            filters = filters & " and PartialName3 = " & sqlEscape(Book.PartialName3) & ""
                        End If
                    End If

                    If String.Compare(Book.PartialName4, DefaultBook.PartialName4, True) <> 0 Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " PartialName4 = " & sqlEscape(Book.PartialName4) & ""
                        Else
                            filters = filters & " and PartialName4 = " & sqlEscape(Book.PartialName4) & ""
                        End If
                    End If

                    If String.Compare(Book.PartialName5, DefaultBook.PartialName5, True) <> 0 Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " PartialName5 = " & sqlEscape(Book.PartialName5) & ""
                        Else
                            filters = filters & " and PartialName5 = " & sqlEscape(Book.PartialName5) & ""
                        End If
                    End If

                    If String.Compare(Book.MandatoryProcess, DefaultBook.MandatoryProcess, True) <> 0 Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " MandatoryProcess = " & sqlEscape(Book.MandatoryProcess) & ""
                        Else
                            filters = filters & " and MandatoryProcess = " & sqlEscape(Book.MandatoryProcess) & ""
                        End If
                    End If

                    If String.Compare(Book.OptionalProcess, DefaultBook.OptionalProcess, True) <> 0 Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " OptionalProcess = " & sqlEscape(Book.OptionalProcess) & ""
                        Else
                            filters = filters & " and OptionalProcess = " & sqlEscape(Book.OptionalProcess) & ""
                        End If
                    End If

                    If Book.Position <> DefaultBook.Position Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " Position = " & Book.Position
                        Else
                            filters = filters & " and Position = " & Book.Position
                        End If
                    End If

                    If String.Compare(Book.Report2, DefaultBook.Report2, True) <> 0 Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " Report2 = " & sqlEscape(Book.Report2) & ""
                        Else
                            filters = filters & " and Report2 = " & sqlEscape(Book.Report2) & ""
                        End If
                    End If

                    If String.Compare(Book.Report1, DefaultBook.Report1, True) <> 0 Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " Report1 = " & sqlEscape(Book.Report1) & ""
                        Else
                            filters = filters & " and Report1 = " & sqlEscape(Book.Report1) & ""
                        End If
                    End If

                    If String.Compare(Book.LastUser, DefaultBook.LastUser, True) <> 0 Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " LastUser = " & sqlEscape(Book.LastUser) & ""
                        Else
                            filters = filters & " and LastUser = " & sqlEscape(Book.LastUser) & ""
                        End If
                    End If

                    If String.Compare(Book.Folder, DefaultBook.Folder, True) <> 0 Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " Folder = " & sqlEscape(Book.Folder) & ""
                        Else
                            filters = filters & " and Folder = " & sqlEscape(Book.Folder) & ""
                        End If
                    End If

                    ' Because the status condition is always present, this test is always true and
                    ' the query always gets a WHERE clause.
                    If filters.Trim() <> String.Empty Then
                        filters = " where " & filters
                    End If

                    ' Select * is what lets each row go through GetBook(Row), since that mapper
                    ' reads every CONF_BLOQ column by name.
                    Dim dt As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable("Select * From CONF_BLOQ" & filters, Me.ConnectionString)

                    If dt IsNot Nothing Then
                        If dt.Rows.Count > 0 Then
                            result = New List(Of EntityObjects.CLS_BookInfo)
                            For Each row As DataRow In dt.Rows
                                ' GetBook(Row) only returns Nothing for a Nothing row, and rows
                                ' from the table are never Nothing, so every row is added.
                                Dim bloq As EntityObjects.CLS_BookInfo = GetBook(row)
                                If bloq IsNot Nothing Then
                                    result.Add(bloq)
                                End If
                            Next
                        End If
                    End If

                Else
                    Throw New Exception("Parameter BookInfo is nothing.")
                End If

            Catch ex As Exception
                ' Errors from the query or from mapping any row abort the whole search. No partial
                ' list is returned.
                Dim errorMessage As String = String.Format("CLS_Conf_Bloq.FindBy Error: {0}", ex.Message)
                Console.WriteLine(errorMessage)
                Throw New Exception(errorMessage)
            End Try
            Return result

        End Function

        ''' <summary>
        ''' Busca un bloq por la información pasada en el parametro BookInfo
        ''' </summary>
        ''' <param name="Book"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function SimpleHelp_FindBy(Book As EntityObjects.CLS_BookInfo) As List(Of EntityObjects.CLS_BookInfo)

            ' Same query-by-example rules as FindBy, including the status condition that is always
            ' added and the Nothing result when nothing matches. ModuleName is added as an extra
            ' filter, and the query and result shape are different.
            Dim result As List(Of EntityObjects.CLS_BookInfo) = Nothing
            Try
                If Book IsNot Nothing Then
                    Dim DefaultBook As New EntityObjects.CLS_BookInfo
                    Dim filters As String = String.Empty

                    If Book.Id <> DefaultBook.Id Then
                        If filters.Trim() = String.Empty Then
                            ' Id and Name are qualified with B because CONF_MODULOS, joined below,
                            ' also has Id and NAME columns. An unqualified name would be ambiguous
                            ' in the joined query.
                            filters = filters & " B.Id = " & Book.Id
                        Else
                            filters = filters & " and B.Id = " & Book.Id
                        End If
                    End If

                    If Book.TemplateId <> DefaultBook.TemplateId Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " TemplateId = " & Book.TemplateId
                        Else
                            filters = filters & " and TemplateId = " & Book.TemplateId
                        End If
                    End If

                    If String.Compare(Book.Name, DefaultBook.Name, True) <> 0 Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " B.Name = " & sqlEscape(Book.Name) & ""
                        Else
                            filters = filters & " and B.Name = " & sqlEscape(Book.Name) & ""
                        End If
                    End If

                    If filters.Trim() = String.Empty Then
                        filters = filters & " STATUS = " & IIf(Book.Status = 0, "'ENABLED'", "'DISABLED'") & " "

                    Else
                        filters = filters & " and STATUS = " & IIf(Book.Status = 0, "'ENABLED'", "'DISABLED'") & " "
                    End If

                    If Book.ActualFolio <> DefaultBook.ActualFolio Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " ActualFolio = " & Book.ActualFolio
                        Else
                            filters = filters & " and ActualFolio = " & Book.ActualFolio
                        End If
                    End If

                    If Book.InitialFolio <> DefaultBook.InitialFolio Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " InitialFolio = " & Book.InitialFolio
                        Else
                            filters = filters & " and InitialFolio = " & Book.InitialFolio
                        End If
                    End If

                    If Book.TaskList1 <> DefaultBook.TaskList1 Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " TaskList1 = " & Book.TaskList1
                        Else
                            filters = filters & " and TaskList1 = " & Book.TaskList1
                        End If
                    End If

                    If Book.TaskList2 <> DefaultBook.TaskList2 Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " TaskList2 = " & Book.TaskList2
                        Else
                            filters = filters & " and TaskList2 = " & Book.TaskList2
                        End If
                    End If

                    If String.Compare(Book.Description, DefaultBook.Description, True) <> 0 Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " Description = " & sqlEscape(Book.Description) & ""
                        Else
                            filters = filters & " and Description = " & sqlEscape(Book.Description) & ""
                        End If
                    End If

                    If String.Compare(Book.MandatoryParameters, DefaultBook.MandatoryParameters, True) <> 0 Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " MandatoryParameters = " & sqlEscape(Book.MandatoryParameters) & ""
                        Else
                            filters = filters & " and MandatoryParameters = " & sqlEscape(Book.MandatoryParameters) & ""
                        End If
                    End If

                    If String.Compare(Book.OptionalParameters, DefaultBook.OptionalParameters, True) <> 0 Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " OptionalParameters = " & sqlEscape(Book.OptionalParameters) & ""
                        Else
                            filters = filters & " and OptionalParameters = " & sqlEscape(Book.OptionalParameters) & ""
                        End If
                    End If

                    If String.Compare(Book.PartialName1, DefaultBook.PartialName1, True) <> 0 Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " PartialName1 = " & sqlEscape(Book.PartialName1) & ""
                        Else
                            filters = filters & " and PartialName1 = " & sqlEscape(Book.PartialName1) & ""
                        End If
                    End If

                    If String.Compare(Book.PartialName2, DefaultBook.PartialName2, True) <> 0 Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " PartialName2 = " & sqlEscape(Book.PartialName2) & ""
                        Else
                            filters = filters & " and PartialName2 = " & sqlEscape(Book.PartialName2) & ""
                        End If
                    End If

                    If String.Compare(Book.PartialName3, DefaultBook.PartialName3, True) <> 0 Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " PartialName3 = " & sqlEscape(Book.PartialName3) & ""
                        Else
                            filters = filters & " and PartialName3 = " & sqlEscape(Book.PartialName3) & ""
                        End If
                    End If

                    If String.Compare(Book.PartialName4, DefaultBook.PartialName4, True) <> 0 Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " PartialName4 = " & sqlEscape(Book.PartialName4) & ""
                        Else
                            filters = filters & " and PartialName4 = " & sqlEscape(Book.PartialName4) & ""
                        End If
                    End If

                    If String.Compare(Book.PartialName5, DefaultBook.PartialName5, True) <> 0 Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " PartialName5 = " & sqlEscape(Book.PartialName5) & ""
                        Else
                            filters = filters & " and PartialName5 = " & sqlEscape(Book.PartialName5) & ""
                        End If
                    End If

                    If String.Compare(Book.MandatoryProcess, DefaultBook.MandatoryProcess, True) <> 0 Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " MandatoryProcess = " & sqlEscape(Book.MandatoryProcess) & ""
                        Else
                            filters = filters & " and MandatoryProcess = " & sqlEscape(Book.MandatoryProcess) & ""
                        End If
                    End If

                    If String.Compare(Book.OptionalProcess, DefaultBook.OptionalProcess, True) <> 0 Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " OptionalProcess = " & sqlEscape(Book.OptionalProcess) & ""
                        Else
                            filters = filters & " and OptionalProcess = " & sqlEscape(Book.OptionalProcess) & ""
                        End If
                    End If

                    If Book.Position <> DefaultBook.Position Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " Position = " & Book.Position
                        Else
                            filters = filters & " and Position = " & Book.Position
                        End If
                    End If

                    If String.Compare(Book.Report2, DefaultBook.Report2, True) <> 0 Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " Report2 = " & sqlEscape(Book.Report2) & ""
                        Else
                            filters = filters & " and Report2 = " & sqlEscape(Book.Report2) & ""
                        End If
                    End If

                    If String.Compare(Book.Report1, DefaultBook.Report1, True) <> 0 Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " Report1 = " & sqlEscape(Book.Report1) & ""
                        Else
                            filters = filters & " and Report1 = " & sqlEscape(Book.Report1) & ""
                        End If
                    End If

                    If String.Compare(Book.LastUser, DefaultBook.LastUser, True) <> 0 Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " LastUser = " & sqlEscape(Book.LastUser) & ""
                        Else
                            filters = filters & " and LastUser = " & sqlEscape(Book.LastUser) & ""
                        End If
                    End If

                    If String.Compare(Book.Folder, DefaultBook.Folder, True) <> 0 Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " Folder = " & sqlEscape(Book.Folder) & ""
                        Else
                            filters = filters & " and Folder = " & sqlEscape(Book.Folder) & ""
                        End If
                    End If

                    ' Compared with the module name in CONF_MODULOS. The module join is a LEFT
                    ' join, so when this filter is present, books without a module drop out,
                    ' because M.NAME is NULL for them.
                    If String.Compare(Book.ModuleName, DefaultBook.ModuleName, True) <> 0 Then
                        If filters.Trim() = String.Empty Then
                            filters = filters & " M.NAME = " & sqlEscape(Book.ModuleName) & ""
                        Else
                            filters = filters & " and M.NAME = " & sqlEscape(Book.ModuleName) & ""
                        End If
                    End If

                    If filters.Trim() <> String.Empty Then
                        filters = " where " & filters
                    End If

                    ' The inner join with CONF_CUENTAS returns only books that have at least one
                    ' linked account. It also returns one row per linked account, so the same book
                    ' can appear more than once in the result.
                    Dim dt As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable("select B.NAME, B.Id ID_BLOQ, B.TEMPLATEID, undidad_industrial UI, M.NAME MODULENAME from conf_bloq B join CONF_CUENTAS CTA on CTA.ID_BLOQ = B.ID_BLOQ Left JOIN CONF_MODULOS M ON B.ModuleId = M.Id" & filters, Me.ConnectionString)

                    If dt IsNot Nothing Then
                        If dt.Rows.Count > 0 Then
                            result = New List(Of EntityObjects.CLS_BookInfo)
                            For Each row As DataRow In dt.Rows

                                Dim bloq As New EntityObjects.CLS_BookInfo

                                ' The entity is built by hand because this row has only the few
                                ' selected columns. GetBook(Row) would throw on the first column
                                ' it cannot find. Only Id, Name and TemplateId are filled; every
                                ' other property keeps its default.
                                bloq.Id = row("ID_BLOQ")
                                bloq.Name = row("NAME").ToString.Trim
                                bloq.TemplateId = row("TemplateId")

                                result.Add(bloq)
                            Next
                        End If
                    End If
                Else
                    Throw New Exception("Parameter BookInfo is nothing.")
                End If

            Catch ex As Exception
                Dim errorMessage As String = String.Format("CLS_Conf_Bloq.SimpleHelp_FindBy Error: {0}", ex.Message)
                Console.WriteLine(errorMessage)
                Throw New Exception(errorMessage)
            End Try
            Return result

        End Function

        ''' <summary>
        ''' Retorna un Datatable con la información para la ayuda simple de bloques
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetBookSimpleReport() As DataTable

            Dim result As DataTable = Nothing

            Try

                ' Both joins are LEFT joins and there is no WHERE, so every CONF_BLOQ row appears.
                ' A book with no matching account appears once; otherwise it appears once per
                ' matching account and CONF_CUENTAS-BLM row. An account matches when any of its
                ' three code columns contains a hyphen and today falls inside that code's start
                ' and end dates, with a NULL end date meaning open-ended. Only id_bloq and name
                ' are output, ordered by id_bloq.
                Dim sql As String = "select b.id_bloq, b.name from CONF_BLOQ b left join CONF_CUENTAS c on c.id_bloq = b.id_bloq " & _
                     "and ((c.humano like '%-%' and c.inicio <= cast(getdate() as date) and (c.final >= cast(getdate() as date) or c.final is null)) " & _
                     "or (c.mecanico like '%-%' and c.minicio <= cast(getdate() as date) and (c.mfinal >= cast(getdate() as date) or c.mfinal is null)) " & _
                     "or (c.socc like '%-%' and c.sinicio <= cast(getdate() as date) and (c.sfinal >= cast(getdate() as date) or c.sfinal is null))) " & _
                     "left join BLM_BAJA_INACTIVO_CUENTA bc on bc.humano = c.humano and bc.mecanico = c.mecanico and bc.socc = c.socc " & _
                     "order by 1"

                result = Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(sql, Me.ConnectionString)

            Catch ex As Exception
                Console.WriteLine(String.Format("CLS_Conf_Bloq.GetBookSimpleReport Error: {0}", ex.Message))
                ' Rethrows the same exception object instead of wrapping it in a prefixed one as
                ' the other methods do. Callers therefore see the original exception type here.
                Throw ex
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Devuelve el datatable para una ayuda simple de bloques.
        ''' </summary>
        ''' <returns>Datatable</returns>
        ''' <remarks></remarks>
        Public Function GetSimpleHelpTable() As DataTable
            ' There is no Try, so exceptions from the helper reach the caller unchanged. Assigning
            ' to the function name sets the return value. Every CONF_BLOQ row is returned,
            ' whatever its status.
            GetSimpleHelpTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable("Select ID_BLOQ, NAME, TEMPLATEID, CLOSEDATE, STATUS, LASTUSER, LASTMODIFICATION, REPORT1, REPORT2 From CONF_BLOQ", Me.ConnectionString)
        End Function

        ''' <summary>
        ''' Devuelve el datatable para una ayuda simple de bloques filtrando por TemplateId
        ''' </summary>
        ''' <returns>Datatable</returns>
        ''' <remarks></remarks>
        Public Function GetSimpleHelpTable(TemplateId As Integer) As DataTable
            ' The integer TemplateId is formatted into the text; this overload otherwise behaves
            ' like the one above, with no status filter either.
            GetSimpleHelpTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("Select ID_BLOQ, NAME, TEMPLATEID, CLOSEDATE, STATUS, LASTUSER, LASTMODIFICATION, REPORT1, REPORT2 From CONF_BLOQ where TEMPLATEID = {0}", TemplateId), Me.ConnectionString)
        End Function

        ''' <summary>
        ''' Devuelve el Id de un bloque.
        ''' </summary>
        ''' <param name="BookName">Nombre del Bloque.</param>
        ''' <returns>BookId</returns>
        ''' <remarks></remarks>
        Public Function GetBookId(BookName As String) As Integer
            Dim bookId As Integer
            ' Nothing or "" throws. A name made only of spaces passes this check and is trimmed to
            ' an empty string before the lookup.
            If String.IsNullOrEmpty(BookName) = False Then
                ' The name is resolved by the database scalar function dbo.GetBookId. What comes
                ' back for an unknown name depends on that function and on the Integer conversion
                ' of its result.
                Dim sql As String = String.Format("select dbo.GetBookId({0})", sqlEscape(BookName.Trim))

                If Transaction Is Nothing Then
                    ' IIf evaluates both branches before choosing one. PROCNASA.GLOBAL.CONFIG must
                    ' therefore be non-Nothing here even when ConnectionString is already set.
                    ' When ConnectionString is Nothing or empty, the system connection string is
                    ' used instead.
                    bookId = PROCNASA.DataAccess.SqlHelper.ExecuteScalar(sql, IIf(String.IsNullOrEmpty(ConnectionString), PROCNASA.GLOBAL.CONFIG.SystemConnectionString, ConnectionString))
                Else
                    ' Runs on the caller's transaction, so the lookup shares that transaction's
                    ' context, including rows it has written but not yet committed.
                    bookId = Transaction.ExecuteScalar(sql)
                End If

            Else
                Throw New Exception("Parameter BookName is Nothing or Empty")
            End If
            Return bookId
        End Function

        ''' <summary>
        ''' Devuelve el Id de un bloque.
        ''' </summary>
        ''' <param name="BookName">Nombre del Bloque.</param>
        ''' <returns>BookId</returns>
        ''' <remarks></remarks>
        Public Function GetBookId(BookName As String, pConnectionString As String) As Integer
            Dim bookId As Integer
            If String.IsNullOrEmpty(BookName) = False Then
                Dim sql As String = String.Format("select dbo.GetBookId({0})", sqlEscape(BookName.Trim))
                ' This overload ignores both Transaction and the instance ConnectionString.
                ' pConnectionString is used exactly as passed, with no fallback when it is empty.
                bookId = PROCNASA.DataAccess.SqlHelper.ExecuteScalar(sql, pConnectionString)
            Else
                Throw New Exception("Parameter BookName is Nothing or Empty")
            End If
            Return bookId
        End Function

        ''' <summary>
        ''' Devuelve el Id para el siguiente bloque a crear.
        ''' </summary>
        ''' <returns>BookId</returns>
        ''' <remarks></remarks>
        Public Function GetNextAvailableBookId() As Integer
            ' Reads the current highest ID_BLOQ and adds one; for example, a maximum of 57 gives
            ' 58. Nothing is reserved, so the value only reflects the table at the moment of the
            ' query.
            Return CInt(PROCNASA.DataAccess.SqlHelper.ExecuteScalar("select MAX(ID_BLOQ) from CONF_BLOQ", ConnectionString)) + 1
        End Function

        ''' <summary>
        ''' Devuelve una expresión por la cual se cuenta la cantidad de documentos en la tabla TC_PA_BLOQ_? para un filtro determinado.
        ''' </summary>
        ''' <param name="BookId">Id del Libro</param>
        ''' <param name="FilterString">Expresión por la cual se obtienen los documentos en la tabla TC_PA_BLOQ_?</param>
        ''' <returns>Expresión para obtener la cantidad de documentos filtrados por un filtro para una tabla TC_PA_BLOQ_?</returns>
        ''' <remarks></remarks>
        Public Function GetNumDocFromFilter(BookId As Integer, FilterString As String) As Integer
            ' The book's header table name comes from Functions.GetHeaderTableName and is inserted
            ' into the SQL as plain text.
            Dim tabTcPa As String = Functions.GetHeaderTableName(BookId)

            If String.IsNullOrEmpty(tabTcPa) Then
                ' A book without a header table is rejected before any query runs. The Spanish
                ' message includes the book id.
                Throw New Exception(String.Format("El libro con Id = {0} no cuenta con tabla de encabezados (TC_PA_BLOQ_?).", BookId))
            End If

            ' FilterString follows the table name after a single space, exactly as given, so it
            ' must include its own WHERE keyword. For example, "where X = 1" yields "Select
            ' Count(ID_DOC) from <table> where X = 1", and an empty filter counts every row.
            ' COUNT(ID_DOC) skips rows whose ID_DOC is NULL.
            Return PROCNASA.DataAccess.SqlHelper.ExecuteScalar(String.Format("Select Count(ID_DOC) from {0} {1}", tabTcPa, FilterString), ConnectionString)
        End Function

#End Region

    End Class

End Namespace
