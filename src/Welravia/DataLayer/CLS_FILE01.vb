Imports System.Text
Imports LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects
Imports DaData = LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess

Namespace Welravia.DataLayer
''' <summary>
''' Reads and writes menu option rows of ENF_MENUS_OPCIONES for CLS_MenuOptionInfo objects. The SQL
''' text is built by concatenation, with sqlEscape on text fields and dates in yyyyMMdd HH:mm:ss
''' form. Every method runs against the connection string held by the instance, so it must be set
''' before any call, either by the default constructor from global config or explicitly. Writes take
''' two steps: an insert or update batch for the scalar columns returns the row ID, and only then
''' are Icon and Record_File loaded into a DataTable through a data adapter, changed and saved back.
''' Reads map rows to objects through GetEntityObject(DataRow), which both the single-ID lookup and
''' FindBy use.
''' </summary>
Public Class CLS_FILE01

    ''' <summary>
    ''' Its backing field _ConnectionString is what every query uses, so setting this property after
    ''' construction redirects all later calls.
    ''' </summary>
    Public Property ConnectionString As String

    Public Sub New()
        ' When the global configuration object is absent, the connection string stays Nothing
        ' until the property is set.
        If Not LORVAVEX.PROCNASA.[GLOBAL].CONFIG Is Nothing Then
            _ConnectionString = LORVAVEX.PROCNASA.[GLOBAL].CONFIG.WelraviaConnectionString
        End If
    End Sub

    Public Sub New(ConnectionString As String)
        _ConnectionString = ConnectionString
    End Sub

    Public Function GetInsertString(MenuOption As CLS_MenuOptionInfo) As String
        If MenuOption Is Nothing Then Throw New Exception("No se puede acceder a un objeto nulo.")

        With MenuOption
            Return CStr("BEGIN" & ControlChars.Lf & "DECLARE @Inserted TABLE (Id INT)" & ControlChars.Lf & "INSERT INTO ENF_MENUS_OPCIONES (Menu_ID, Item_Type, File_Full_Path, Short_Descrip, Long_Descrip, Parameters, Creation_Date, Modification_Date, Creation_User, Modification_User, File_Date, File_Size, Url_Documentation, Program_Code, Icon, Record_File" & ControlChars.Lf & ") OUTPUT INSERTED.ID_Option INTO @Inserted" & ControlChars.Lf & "VALUES (" & .MenuId & ", " & .ItemType & ", '" & PROCNASA.Funciones.sqlEscape(.FileFullPath) & "', '" & PROCNASA.Funciones.sqlEscape(.ShortDescription) & "', '" & PROCNASA.Funciones.sqlEscape(.LongDescription) & "', '" & PROCNASA.Funciones.sqlEscape(.Parameters) & "', '" & Format(.CreationDate, "yyyyMMdd HH:mm:ss") & "', '" & Format(.ModificationDate, "yyyyMMdd HH:mm:ss") & "', '" & PROCNASA.Funciones.sqlEscape(.CreationUser) & "', '" & PROCNASA.Funciones.sqlEscape(.ModificationUser) & "', '" & Format(.FileDate, "yyyyMMdd HH:mm:ss") & "', " & .FileSize & ", '" & PROCNASA.Funciones.sqlEscape(.UrlDocumentation) & "', '" & PROCNASA.Funciones.sqlEscape(.ProgramCode) & "', " & IIf(.Icon IsNot Nothing, "@Icon", "NULL") & ", " & IIf(.FileData IsNot Nothing, "@FileData", "NULL") & ") " & ControlChars.Lf & "SELECT Id FROM @Inserted" & ControlChars.Lf & "END")
        End With
    End Function

    Public Function Insert(MenuOption As CLS_MenuOptionInfo) As Integer
        If MenuOption Is Nothing Then
            Throw New Exception("No se puede acceder a un objeto nulo.")
        Else
            With MenuOption
                ' The row goes in without its files (this insert passes no parameters); SaveFileAndIconData writes them.
                Dim icon As Byte() = .Icon, fileData As Byte() = .FileData
                .Icon = Nothing : .FileData = Nothing
                ' The batch's final SELECT yields the new ID, which CInt turns into the return
                ' value and the key for the file save.
                Dim num As Integer = CInt(DaData.SQL.SQLDisconectedSchema.ExecuteScalar(GetInsertString(MenuOption), _ConnectionString))
                ' Restoring the arrays leaves the caller's object as it was passed in, so the
                ' bytes are still on it after the insert.
                .Icon = icon : .FileData = fileData
                ' SaveFileAndIconData returns at once when both arrays are missing or empty, so a
                ' row without files costs no second round trip.
                SaveFileAndIconData(num, .Icon, .FileData)
                Return num
            End With
        End If
    End Function

    ''' <summary>
    ''' Writes icon and file bytes onto an existing row and returns True only when the row was found
    ''' and saved. A non-positive ID, no usable bytes, or no matching row returns False without
    ''' writing.
    ''' </summary>
    Public Function SaveFileAndIconData(OptionId As Integer, Icon As Byte(), FileData As Byte()) As Boolean
        Dim result = False
        If OptionId <= 0 Then Return result
        ' Proceeds when at least one array has bytes; an empty array counts as absent.
        If Not ((Icon IsNot Nothing AndAlso Icon.Length > 0) OrElse (FileData IsNot Nothing AndAlso FileData.Length > 0)) Then Return result
        Dim dataClass As New PROCNASA.DataAccess.CLS_DATA(_ConnectionString)
        ' The loaded row carries only the key and the two binary columns.
        dataClass.SetDataAdapter_("SELECT ID_Option, Icon, Record_File FROM ENF_MENUS_OPCIONES WHERE ID_Option = " & OptionId)
        Dim table As New DataTable
        dataClass.DataAdapter.Fill(table)

        If table.Rows.Count > 0 Then
            For Each row As DataRow In table.Rows
                ' Each column is set only when its array has bytes, so passing only an icon leaves
                ' the stored file unchanged, and the reverse.
                If Icon IsNot Nothing AndAlso Icon.Length > 0 Then row("Icon") = Icon
                If FileData IsNot Nothing AndAlso FileData.Length > 0 Then row("Record_File") = FileData
            Next

            ' Update sends the rows modified in the loop back through the same adapter that filled
            ' them.
            dataClass.DataAdapter.Update(table)
            result = True
        End If
        Return result
    End Function


    ''' <summary>
    ''' Updates the scalar columns of the row whose ID_Option equals MenuOption.Id, then writes any
    ''' non-empty Icon or FileData onto it. Returns the ID from the OUTPUT clause, or -1 on any
    ''' exception, which is caught here and not rethrown.
    ''' </summary>
    Public Function Update(MenuOption As CLS_MenuOptionInfo) As Integer
        Try
            If MenuOption Is Nothing Then Throw New Exception("No es posible acceder a un objeto nulo.")

            Dim num2 As Integer
            With MenuOption
                ' String.Format fills {0} to {13} with the entity fields in column order and {14}
                ' with .Id for the WHERE clause, so the 15-element array must keep that order. The
                ' OUTPUT clause puts the ID of each updated row in @Updated and the final SELECT
                ' returns it. Icon and Record_File are not in the SET list.
                num2 = CInt(PROCNASA.DataAccess.SqlHelper.ExecuteScalar(String.Format("DECLARE @Updated TABLE (ID INT)" & vbLf & "DECLARE @Icon VARBINARY(MAX)" & vbLf & "DECLARE @RecordFile VARBINARY(MAX)" & vbLf & "UPDATE ENF_MENUS_OPCIONES SET Menu_ID = {0} " & vbLf & ", Item_Type = {1}" & vbLf & ", File_Full_Path = '{2}'" & vbLf & ", Short_Descrip = '{3}'" & vbLf & ", Long_Descrip = '{4}'" & vbLf & ", Parameters = '{5}'" & vbLf & ", Creation_Date = '{6}'" & vbLf & ", Modification_Date = '{7}'" & vbLf & ", Creation_User = '{8}'" & vbLf & ", Modification_User = '{9}'" & vbLf & ", File_Date = '{10}'" & vbLf & ", File_Size = {11}" & vbLf & ", Url_Documentation = '{12}'" & vbLf & ", Program_Code = '{13}'" & vbLf & "OUTPUT INSERTED.ID_Option INTO @Updated" & vbLf & "WHERE ID_Option = {14}" & vbLf & "SELECT ID FROM @Updated" & vbLf, New Object(14) {.MenuId, .ItemType, PROCNASA.Funciones.sqlEscape(.FileFullPath), PROCNASA.Funciones.sqlEscape(.ShortDescription), PROCNASA.Funciones.sqlEscape(.LongDescription), PROCNASA.Funciones.sqlEscape(.Parameters), Format(.CreationDate, "yyyyMMdd HH:mm:ss"), Format(.ModificationDate, "yyyyMMdd HH:mm:ss"), PROCNASA.Funciones.sqlEscape(.CreationUser), PROCNASA.Funciones.sqlEscape(.ModificationUser), Format(.FileDate, "yyyyMMdd HH:mm:ss"), .FileSize, PROCNASA.Funciones.sqlEscape(.UrlDocumentation), PROCNASA.Funciones.sqlEscape(.ProgramCode), .Id}), _ConnectionString))
                ' A positive result means the UPDATE matched the row, which is the condition for
                ' touching the binary columns.
                Dim flag = num2 > 0
                If flag AndAlso ((.Icon IsNot Nothing AndAlso .Icon.Length > 0) OrElse (.FileData IsNot Nothing AndAlso .FileData.Length > 0)) Then
                    Dim dataClass As New PROCNASA.DataAccess.CLS_DATA(_ConnectionString)
                    ' Runs the same load, modify and save sequence as SaveFileAndIconData, keyed
                    ' on .Id instead of a parameter.
                    dataClass.SetDataAdapter_("SELECT ID_Option, Icon, Record_File FROM ENF_MENUS_OPCIONES WHERE ID_Option = " & CStr(.Id))
                    Dim table As New DataTable
                    dataClass.DataAdapter.Fill(table)

                    If table.Rows.Count > 0 Then
                        For Each row As DataRow In table.Rows
                            If .Icon IsNot Nothing AndAlso .Icon.Length > 0 Then row("Icon") = .Icon
                            If .FileData IsNot Nothing AndAlso .FileData.Length > 0 Then row("Record_File") = .FileData
                        Next

                        dataClass.DataAdapter.Update(table)
                    End If
                End If

                Return num2
            End With
        Catch ex As Exception
            ' Callers see failure only as -1; the message goes to the console with the name of the
            ' failing method.
            Console.WriteLine($"{ex.TargetSite.Name}:{ex.Message}")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Inserts like Insert but performs the file save inline. Icon and FileData are moved into
    ''' locals and stay Nothing on the caller's object after the call, whereas Insert restores them.
    ''' </summary>
    Public Function CreateMenuOption(MenuOption As CLS_MenuOptionInfo) As Integer
        If MenuOption Is Nothing Then Throw New Exception("No se puede acceder a un objeto nulo.")

        Dim savedIcon As Byte() = Nothing
        Dim savedFileData As Byte() = Nothing
        With MenuOption
            If .Icon IsNot Nothing Then
                savedIcon = .Icon
                .Icon = Nothing
            End If

            If .FileData IsNot Nothing Then
                savedFileData = .FileData
                .FileData = Nothing
            End If
        End With

        ' With both arrays cleared, GetInsertString writes NULL into Icon and Record_File.
        Dim num = CInt(DaData.SQL.SQLDisconectedSchema.ExecuteScalar(GetInsertString(MenuOption), _ConnectionString))
        ' The bytes are written only when the insert returned a positive ID and at least one saved
        ' array has bytes.
        If num > 0 AndAlso ((savedIcon IsNot Nothing AndAlso savedIcon.Length > 0) OrElse (savedFileData IsNot Nothing AndAlso savedFileData.Length > 0)) Then
            Dim dataClass As New PROCNASA.DataAccess.CLS_DATA(_ConnectionString)
            dataClass.SetDataAdapter_("SELECT ID_Option, Icon, Record_File FROM ENF_MENUS_OPCIONES WHERE ID_Option = " & CStr(num))
            Dim table As New DataTable
            dataClass.DataAdapter.Fill(table)

            If table.Rows.Count > 0 Then
                For Each row As DataRow In table.Rows
                    If savedIcon IsNot Nothing AndAlso savedIcon.Length > 0 Then row("Icon") = savedIcon
                    If savedFileData IsNot Nothing AndAlso savedFileData.Length > 0 Then row("Record_File") = savedFileData
                Next

                dataClass.DataAdapter.Update(table)
            End If
        End If

        ' Returns the new ID even when no bytes were written or the reloaded row was not found.
        Return num
    End Function

    Public Function Delete(MenuOption As CLS_MenuOptionInfo) As Integer
        Try
            If MenuOption Is Nothing Then Throw New Exception("No se puede acceder a un objeto nulo.")

            ' SELECT @@Rowcount returns the number of rows the DELETE removed, so 0 means no row
            ' had that ID.
            Return CInt(DaData.SQL.SQLDisconectedSchema.ExecuteScalar(String.Format("DELETE FROM ENF_MENUS_OPCIONES WHERE ID_Option = {0}" & vbLf & "SELECT @@Rowcount", MenuOption.Id), _ConnectionString))
        Catch ex As Exception
            Dim message = $"No fue posible borrar el elemento de menú, error: {ex.Message}"
            Console.WriteLine(message)
            ' Any failure is rethrown as a plain Exception carrying only the original message.
            Throw New Exception(message)
        End Try
    End Function

    ''' <summary>
    ''' Loads one option by ID, and IncludeFile appends Icon and Record_File to the column list
    ''' through the {0} slot. When no row matches, the result is a new CLS_MenuOptionInfo instead of
    ''' Nothing, so callers must inspect it rather than test for Nothing.
    ''' </summary>
    Public Function GetEntityObject(Id As Integer, IncludeFile As Boolean) As CLS_MenuOptionInfo
        Dim result As CLS_MenuOptionInfo = Nothing
        Try
            Dim table As DataTable = DaData.SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format("SELECT O.ID_Option, O.Menu_ID, O.Item_Type, O.File_Full_Path " & ControlChars.Lf & "       , O.Short_Descrip, O.Long_Descrip, O.Parameters" & ControlChars.Lf & "       , O.Creation_Date, O.Modification_Date, O.Creation_User, O.Modification_User" & ControlChars.Lf & "       , O.File_Date, O.File_Size, O.Url_Documentation, O.Program_Code {0}" & ControlChars.Lf & "  FROM ENF_MENUS_OPCIONES AS O" & ControlChars.Lf & " WHERE ID_Option = {1}", IIf(IncludeFile, ", O.Icon, O.Record_File", String.Empty), Id), _ConnectionString)
            If table IsNot Nothing AndAlso table.Rows.Count > 0 Then
                result = GetEntityObject(table.Rows(0), IncludeFile)
            Else
                result = New CLS_MenuOptionInfo
            End If
        Catch ex As Exception
            Dim message As String = String.Format("No fue posible obtener el objeto de entidad para la tabla ""ENT_MENUS_OPCIONES"" , error: {0}", ex.Message)
            Console.WriteLine(message)
            ' Errors, including those wrapped by the row overload, are rethrown with this message,
            ' so the row overload's message ends up nested inside this one.
            Throw New Exception(message)
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Maps one row to a new entity. Numeric and date columns are assigned only when not DBNull, so
    ''' NULLs leave the entity's own defaults. Text columns go through ToString().Trim(), which
    ''' turns DBNull into an empty string. Every non-binary column read here must exist in the row's
    ''' table, or the lookup throws.
    ''' </summary>
    Public Function GetEntityObject(Row As DataRow, IncludeFile As Boolean) As CLS_MenuOptionInfo
        Try
            If Row Is Nothing Then Throw New Exception("No se puede acceder a un objeto nulo.")

            Dim menuOptionInfo As New CLS_MenuOptionInfo
            With menuOptionInfo
                If Not IsDBNull(Row("ID_Option")) Then .Id = CInt(Row("ID_Option"))
                If Not IsDBNull(Row("Menu_ID")) Then .MenuId = CInt(Row("Menu_ID"))
                If Not IsDBNull(Row("Item_Type")) Then .ItemType = CInt(Row("Item_Type"))
                .FileFullPath = Row("File_Full_Path").ToString().Trim()
                .ShortDescription = Row("Short_Descrip").ToString().Trim()
                .LongDescription = Row("Long_Descrip").ToString().Trim()
                .Parameters = Row("Parameters").ToString().Trim()
                ' With IncludeFile the Icon column must be in the table, while Record_File below
                ' is checked with Columns.Contains. Rows from GetOptionTable(False) have ICON but
                ' no Record_File and still map, because DataTable column lookup falls back to a
                ' case-insensitive match.
                If IncludeFile AndAlso Not IsDBNull(Row("Icon")) Then .Icon = CType(Row("Icon"), Byte())
                If Not IsDBNull(Row("Creation_Date")) Then .CreationDate = CDate(Row("Creation_Date"))
                If Not IsDBNull(Row("Modification_Date")) Then .ModificationDate = CDate(Row("Modification_Date"))
                .CreationUser = Row("Creation_User").ToString().Trim()
                .ModificationUser = Row("Modification_User").ToString().Trim()
                If Not IsDBNull(Row("File_Date")) Then .FileDate = CDate(Row("File_Date"))
                If Not IsDBNull(Row("File_Size")) Then .FileSize = CInt(Row("File_Size"))
                If IncludeFile AndAlso Row.Table.Columns.Contains("Record_File") AndAlso Not IsDBNull(Row("Record_File")) Then .FileData = CType(Row("Record_File"), Byte())
                .UrlDocumentation = Row("Url_Documentation").ToString().Trim()
                .ProgramCode = Row("Program_Code").ToString().Trim()
            End With

            Return menuOptionInfo
        Catch ex As Exception
            Dim message As String = String.Format("No fue posible obtener el objeto de entidad para la tabla ""ENT_MENUS_OPCIONES"" , error: {0}", ex.Message)
            Console.WriteLine(message)
            Throw New Exception(message)
        End Try
    End Function

    ''' <summary>
    ''' Works as a query by example: each field that differs from its value on a freshly constructed
    ''' CLS_MenuOptionInfo becomes an equality filter, and the filters are joined with AND. Dates
    ''' and FileSize never filter. Returns Nothing, not an empty list, when no row matches.
    ''' </summary>
    Public Function FindBy(OptionMenu As CLS_MenuOptionInfo, IncludeFile As Boolean) As List(Of CLS_MenuOptionInfo)
        Dim optionList As List(Of CLS_MenuOptionInfo) = Nothing
        Try
            If OptionMenu Is Nothing Then Throw New Exception("Atención: No es posible buscar con un objeto nulo.")

            Dim emptyOption As New CLS_MenuOptionInfo
            Dim filterBuilder As New StringBuilder
            With OptionMenu
                ' Text fields are compared trimmed and case-insensitively against the default, but
                ' the filter uses the untrimmed escaped value. A Nothing text property makes Trim
                ' throw, which ends up in the catch below.
                If .FileFullPath.Trim().ToUpper() <> emptyOption.FileFullPath.Trim().ToUpper() Then filterBuilder.Append(Me.ConcatFilter(filterBuilder.ToString(), "File_Full_Path", PROCNASA.Funciones.sqlEscape(.FileFullPath)))
                ' For example, Id = 5 and MenuId = 2 with everything else default gives ID_Option
                ' = '5' followed by AND Menu_ID = '2', each on its own line. Numeric values are
                ' quoted like text.
                If .Id <> emptyOption.Id Then filterBuilder.Append(Me.ConcatFilter(filterBuilder.ToString(), "ID_Option", .Id.ToString()))
                If .ItemType <> emptyOption.ItemType Then filterBuilder.Append(Me.ConcatFilter(filterBuilder.ToString(), "Item_Type", .ItemType.ToString()))
                If .LongDescription.Trim().ToUpper() <> emptyOption.LongDescription.Trim().ToUpper() Then filterBuilder.Append(Me.ConcatFilter(filterBuilder.ToString(), "Long_Descrip", PROCNASA.Funciones.sqlEscape(.LongDescription)))
                If .MenuId <> emptyOption.MenuId Then filterBuilder.Append(Me.ConcatFilter(filterBuilder.ToString(), "Menu_ID", .MenuId.ToString()))
                If .ModificationUser.Trim().ToUpper() <> emptyOption.ModificationUser.Trim().ToUpper() Then filterBuilder.Append(Me.ConcatFilter(filterBuilder.ToString(), "Modification_User", PROCNASA.Funciones.sqlEscape(.ModificationUser)))
                If .CreationUser.Trim().ToUpper() <> emptyOption.CreationUser.Trim().ToUpper() Then filterBuilder.Append(Me.ConcatFilter(filterBuilder.ToString(), "Creation_User", PROCNASA.Funciones.sqlEscape(.CreationUser)))
                If .Parameters.Trim().ToUpper() <> emptyOption.Parameters.Trim().ToUpper() Then filterBuilder.Append(Me.ConcatFilter(filterBuilder.ToString(), "Parameters", PROCNASA.Funciones.sqlEscape(.Parameters)))
                If .ShortDescription.Trim().ToUpper() <> emptyOption.ShortDescription.Trim().ToUpper() Then filterBuilder.Append(Me.ConcatFilter(filterBuilder.ToString(), "Short_Descrip", PROCNASA.Funciones.sqlEscape(.ShortDescription)))
                If String.Compare(.UrlDocumentation.Trim(), emptyOption.UrlDocumentation.Trim(), True) <> 0 Then filterBuilder.Append(Me.ConcatFilter(filterBuilder.ToString(), "Url_Documentation", PROCNASA.Funciones.sqlEscape(.UrlDocumentation)))
                ' ProgramCode alone is compared without Trim, so surrounding spaces make it differ
                ' from the default.
                If String.Compare(.ProgramCode, emptyOption.ProgramCode, True) <> 0 Then filterBuilder.Append(Me.ConcatFilter(filterBuilder.ToString(), "Program_Code", PROCNASA.Funciones.sqlEscape(.ProgramCode)))
            End With

            ' Without any filter the WHERE is omitted and every row is returned.
            If filterBuilder.ToString().Trim() <> String.Empty Then filterBuilder = New StringBuilder($"WHERE {filterBuilder.ToString().Trim()}" & vbLf)
            ' SELECT * includes the binary columns, so IncludeFile only decides whether
            ' GetEntityObject copies them.
            Dim table As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM ENF_MENUS_OPCIONES" & vbLf & "{0}" & vbLf, filterBuilder.ToString().Trim()), _ConnectionString)
            If table IsNot Nothing AndAlso table.Rows.Count <> 0 Then
                optionList = New List(Of CLS_MenuOptionInfo)

                For Each row As DataRow In table.Rows
                    optionList.Add(GetEntityObject(row, IncludeFile))
                Next
            End If
        Catch ex As Exception
            Dim message As String = $"No fue posible realizar la búsqueda de elementos de menú, error: {ex.Message}"
            Console.WriteLine(message)
            Throw New Exception(message)
        End Try

        Return optionList
    End Function

    ''' <summary>
    ''' Prefixes AND whenever the filter built so far is non-empty, so only the first condition
    ''' lacks it; each condition ends with a line feed.
    ''' </summary>
    Private Function ConcatFilter(ByVal currentFilter As String, ByVal fieldName As String, ByVal value As String) As String
        Dim builder As New StringBuilder
        If Not String.IsNullOrEmpty(currentFilter) Then builder.Append($"AND ")
        builder.Append($"{fieldName} = '{value}'" & vbLf)
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Returns all options with ICON but never Record_File, sorted by Item_Type and then
    ''' File_Full_Path.
    ''' </summary>
    Public Function GetOptionTable() As DataTable
        Try
            Return DaData.SQL.SQLDisconectedSchema.ExecuteDatatable("SELECT ID_Option, Menu_ID, Item_Type, File_Full_Path " & vbLf & "       , Short_Descrip, Long_Descrip, Parameters" & vbLf & "       , Creation_Date, Modification_Date, Creation_User, Modification_User" & vbLf & "       , File_Date, File_Size, Url_Documentation, Program_Code, ICON" & vbLf & "  FROM ENF_MENUS_OPCIONES" & vbLf & "ORDER BY Item_Type,File_Full_Path" & vbLf, _ConnectionString)
        Catch ex As Exception
            Dim message = $"No fue posible optener el elemento de meú, error: {ex.Message}"
            Console.WriteLine(message)
            Throw New Exception(message)
        End Try
    End Function

    ''' <summary>
    ''' Same as the parameterless overload, except that IncludeFileData adds Record_File to the
    ''' column list.
    ''' </summary>
    Public Function GetOptionTable(IncludeFileData As Boolean) As DataTable
        Try
            ' The optional column text lands after the line feed and before FROM, so the statement
            ' stays valid either way.
            Return DaData.SQL.SQLDisconectedSchema.ExecuteDatatable(CStr("SELECT O.ID_Option, O.Menu_ID, O.Item_Type, O.File_Full_Path " & vbLf & "       , O.Short_Descrip, O.Long_Descrip, O.Parameters" & vbLf & "       , O.Creation_Date, O.Modification_Date, O.Creation_User, O.Modification_User" & vbLf & "       , O.File_Date, O.File_Size, O.Url_Documentation, O.Program_Code, O.ICON" & vbLf & IIf(IncludeFileData, ", O.Record_File", String.Empty) & "  FROM ENF_MENUS_OPCIONES O" & vbLf & "ORDER BY Item_Type, File_Full_Path" & vbLf), _ConnectionString)
        Catch ex As Exception
            Dim message = $"No fue posible optener el elemento de meú, error: {ex.Message}"
            Console.WriteLine(message)
            Throw New Exception(message)
        End Try
    End Function

End Class
End Namespace
