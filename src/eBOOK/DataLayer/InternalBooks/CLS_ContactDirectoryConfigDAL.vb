' Reads and writes contact directory configuration records held in a book table whose physical
' name is resolved at call time through CLS_MAESTRA.GetHeaderTableName, then queried with SQL text
' built here and run by PROCNASA.DataAccess.SqlHelper. Every lookup (by Id, by Code, FindBy)
' funnels its rows through GetDirectoryConfig(DataRow), so the column-to-property mapping lives in
' one place. Insert calls GetId first to reject duplicate codes before calling
' Functions.InsertinBook. All queries use the instance ConnectionString, so it must be set, either
' by the constructor or by the caller, before any method runs.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks

Namespace eBook.DataLayer.InternalBooks
Public Class CLS_ContactDirectoryConfigDAL
    ''Implementación de las operaciones con la data

#Region "Propiedades"
    Public Const BookName As String = "iDirectoryConfig"
    Public Property ConnectionString As String
#End Region
#Region "Metodos"
    ''' <summary>
    ''' Copies the system connection string only when the global config exists and its string is
    ''' non-empty; otherwise ConnectionString stays Nothing until the caller assigns it.
    ''' </summary>
    Public Sub New()
        If PROCNASA.GLOBAL.CONFIG IsNot Nothing Then
            If Not String.IsNullOrEmpty(PROCNASA.GLOBAL.CONFIG.SystemConnectionString) Then
                ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString
            End If
        End If
    End Sub
    ''' <summary>
    ''' Extrae un objeto de configuración que pertenece a la DataTable suminstrada
    ''' </summary>
    ''' <param name="Row">DataRow</param>    
    Public Function GetDirectoryConfig(ByVal Row As DataRow) As CLS_ContactDirectoryConfigInfo
        ' A null row throws instead of returning Nothing, unlike the Id and Code overloads, which
        ' return Nothing when no row matches.
        If Row IsNot Nothing Then
            Dim aux As New CLS_ContactDirectoryConfigInfo()
            With aux
                If Not IsDBNull(Row(CONTACT_DIRECTORY_CONFIG_BOOK_ID)) Then .BookId = Row(CONTACT_DIRECTORY_CONFIG_BOOK_ID)
                ' Code and Name are read without the DBNull guard used for the other columns, so
                ' the row must hold values there.
                .Code = Row(CONTACT_DIRECTORY_CONFIG_CODE)
                If Not IsDBNull(Row(CONTACT_DIRECTORY_CONFIG_DESCRIPTION)) Then .Description = Row(CONTACT_DIRECTORY_CONFIG_DESCRIPTION)
                If Not IsDBNull(Row(CONTACT_DIRECTORY_CONFIG_ID)) Then .Id = Row(CONTACT_DIRECTORY_CONFIG_ID)
                If Not IsDBNull(Row(CONTACT_DIRECTORY_CONFIG_IS_PUBLIC)) Then .IsPublic = Row(CONTACT_DIRECTORY_CONFIG_IS_PUBLIC)
                .Name = Row(CONTACT_DIRECTORY_CONFIG_NAME)
            End With
            Return aux
        Else
            Throw New Exception($"Row debe estar instanciado")
        End If
    End Function
    ''' <summary>
    ''' Obtiene la configuración cargando el objeto a partir de su correspondiente ID
    ''' </summary>
    ''' <param name="Id">Int32</param>    
    Public Function GetDirectoryConfig(Id As Integer) As CLS_ContactDirectoryConfigInfo
        Dim aux As CLS_ContactDirectoryConfigInfo = Nothing
        Dim tableName = New CLS_MAESTRA() With {.ConnectionString = ConnectionString}.GetHeaderTableName(CLS_ContactDirectoryConfigConstants.BookName)
        ' Id is an Integer, so it is written into the SQL without quotes; when several rows match,
        ' only the first one returned is mapped.
        Dim sqlCommand As String = $"Select * from {tableName} where {CONTACT_DIRECTORY_CONFIG_ID} = {Id}"
        Dim table = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sqlCommand, Me.ConnectionString)
        If table IsNot Nothing Then
            If table.Rows.Count > 0 Then
                aux = GetDirectoryConfig(table.Rows(0))
            End If
        End If
        Return aux
    End Function
    Public Function GetDirectoryConfig(Code As String) As CLS_ContactDirectoryConfigInfo
        Dim aux As CLS_ContactDirectoryConfigInfo = Nothing
        Dim tableName = New CLS_MAESTRA() With {.ConnectionString = ConnectionString}.GetHeaderTableName(CLS_ContactDirectoryConfigConstants.BookName)
        ' Code is passed through PROCNASA.Funciones.sqlEscape and then wrapped in single quotes;
        ' when no row matches, the method returns Nothing.
        Dim sqlCommand As String = $"Select * from {tableName} where {CONTACT_DIRECTORY_CONFIG_CODE} = '{PROCNASA.Funciones.sqlEscape(Code)}'"
        Dim table = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sqlCommand, Me.ConnectionString)
        If table IsNot Nothing Then
            If table.Rows.Count > 0 Then
                aux = GetDirectoryConfig(table.Rows(0))
            End If
        End If
        Return aux
    End Function
    ''' <summary>
    ''' Never returns False: it either returns True or throws. Checks run in order and stop at the
    ''' first failure, so with BookId = 0 and an empty Code the message names only Book Id.
    ''' Description and IsPublic are not checked.
    ''' </summary>
    Public Function ConfigurationIsValid(ConfigurationInfo As CLS_ContactDirectoryConfigInfo) As Boolean
        Try
            If ConfigurationInfo Is Nothing Then Throw New Exception("Debe instanciar el objeto de configuración")

            If ConfigurationInfo.BookId = 0 Then Throw New Exception("Debe instanciar Book Id")
            If String.IsNullOrEmpty(ConfigurationInfo.Code) Then Throw New Exception("Debe instanciar Code ")
            If ConfigurationInfo.Id = 0 Then Throw New Exception("Debe instanciar Id ")
            If String.IsNullOrEmpty(ConfigurationInfo.Name) Then Throw New Exception("Debe instanciar Name ")
            Return True
        Catch ex As Exception
            Dim strEx1 = $"Se ha producido una Exception en: CLS_ContactDirectoryConfigDAL.ConfigurationIsValid. Not verification passed: {ex.Message}"
            Console.WriteLine(strEx1)
            ' Rethrows with the method name as a prefix, so the caller sees both the location and
            ' the specific rule that failed.
            Throw New Exception(strEx1)
        End Try
    End Function
    Public Function Delete(ConfigurationID As Int32) As Integer
        Dim tabla As String = New CLS_MAESTRA() With {.ConnectionString = ConnectionString}.GetHeaderTableName(CLS_ContactDirectoryConfigConstants.BookName)
        If Not String.IsNullOrEmpty(tabla) Then
            Dim rows As Integer = 0
            ' This runs on the instance ConnectionString, the same one used for the table lookup.
            rows = PROCNASA.DataAccess.SqlHelper.ExecuteScalar($"DELETE {tabla} WHERE {CONTACT_DIRECTORY_CONFIG_ID} = {ConfigurationID}; SELECT @@ROWCOUNT", ConnectionString)
            Return rows
        End If
    End Function
    ''' <summary>
    ''' Id is left out of the field list and passed to UpdateinBook as the record key, so the key
    ''' itself is never rewritten.
    ''' </summary>
    Public Function Update(DirectoryConfigInfo As CLS_ContactDirectoryConfigInfo) As Integer
        Try
            Dim _campos As New List(Of CLS_FieldValues)
            With DirectoryConfigInfo
                _campos.Add(New CLS_FieldValues(CONTACT_DIRECTORY_CONFIG_BOOK_ID, .BookId, ModEnums.FieldType.Numero))
                _campos.Add(New CLS_FieldValues(CONTACT_DIRECTORY_CONFIG_CODE, .Code, ModEnums.FieldType.Texto))
                _campos.Add(New CLS_FieldValues(CONTACT_DIRECTORY_CONFIG_DESCRIPTION, .Description, ModEnums.FieldType.Texto))
                ' IsPublic is stored as a number, True as 1 and False as 0, matching the Numero
                ' field type.
                _campos.Add(New CLS_FieldValues(CONTACT_DIRECTORY_CONFIG_IS_PUBLIC, IIf(.IsPublic, 1, 0), ModEnums.FieldType.Numero))
                _campos.Add(New CLS_FieldValues(CONTACT_DIRECTORY_CONFIG_NAME, .Name, ModEnums.FieldType.Texto))
            End With
            Dim res = Functions.UpdateinBook(CLS_ContactDirectoryConfigConstants.BookName, _campos, Nothing, DirectoryConfigInfo.Id, ConnectionString)
            Return res
        Catch ex As Exception
            Dim strEx1 = $"Se ha producido una Exception en: CLS_ContactDirectoryConfigDAL.Update. proceso: {ex.Message}"
            Console.WriteLine(strEx1)
            Throw New Exception(strEx1)
        End Try
    End Function
    Public Function Insert(DirectoryConfigInfo As CLS_ContactDirectoryConfigInfo) As Integer
        Try
            ' GetId returns 0 when no row has this code, so any positive id means a duplicate and
            ' the insert is refused. An empty table name makes GetId throw, and that exception is
            ' logged here and rethrown.
            If GetId(DirectoryConfigInfo.Code) > 0 Then Throw New Exception($"Existe una configuración con el mismo Código (Code) = {DirectoryConfigInfo.Code} ")
            Dim _campos As New List(Of CLS_FieldValues)
            With DirectoryConfigInfo
                _campos.Add(New CLS_FieldValues(CONTACT_DIRECTORY_CONFIG_BOOK_ID, .BookId, ModEnums.FieldType.Numero))
                _campos.Add(New CLS_FieldValues(CONTACT_DIRECTORY_CONFIG_CODE, .Code, ModEnums.FieldType.Texto))
                _campos.Add(New CLS_FieldValues(CONTACT_DIRECTORY_CONFIG_DESCRIPTION, .Description, ModEnums.FieldType.Texto))
                _campos.Add(New CLS_FieldValues(CONTACT_DIRECTORY_CONFIG_IS_PUBLIC, IIf(.IsPublic, 1, 0), ModEnums.FieldType.Numero))
                _campos.Add(New CLS_FieldValues(CONTACT_DIRECTORY_CONFIG_NAME, .Name, ModEnums.FieldType.Texto))
            End With

            ' Returns whatever InsertinBook returns; Id is not sent as a field.
            Dim id = Functions.InsertinBook(CLS_ContactDirectoryConfigConstants.BookName, _campos, Nothing, ConnectionString)
            Return id
        Catch ex As Exception
            Dim strEx1 = $"Se ha producido una Exception en: CLS_ContactDirectoryConfigDAL.Insert. proceso: {ex.Message}"
            Console.WriteLine(strEx1)
            ' Unlike Update, this rethrows the caught exception itself, so the prefixed message
            ' goes only to the console.
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Returns the Id of the row with this code. If ExecuteScalar returns Nothing, the function
    ''' reaches its end and returns 0, which Insert relies on.
    ''' </summary>
    Public Function GetId(DirectoryCode As String) As Integer
        Dim tabla As String = New CLS_MAESTRA() With {.ConnectionString = ConnectionString}.GetHeaderTableName(CLS_ContactDirectoryConfigConstants.BookName)
        If Not String.IsNullOrEmpty(tabla) Then
            Dim id As Object = PROCNASA.DataAccess.SqlHelper.ExecuteScalar($"Select {CONTACT_DIRECTORY_CONFIG_ID} from {tabla} where {CONTACT_DIRECTORY_CONFIG_CODE} = '{PROCNASA.Funciones.sqlEscape(DirectoryCode)}'", ConnectionString)
            If id IsNot Nothing Then
                Return id
            End If
        Else
            Throw New Exception($"No existe la tabla {CLS_ContactDirectoryConfigConstants.BookName}")
        End If
    End Function
    Public Function GetSimpleHelpTable() As DataTable
        Dim TableHeaderName = New CLS_MAESTRA() With {.ConnectionString = ConnectionString}.GetHeaderTableName(CLS_ContactDirectoryConfigConstants.BookName)
        ' Returns every row with no filter and no ordering. Description is qualified with the
        ' table name, while the other columns are not.
        Dim strSQL As String = $"Select {CONTACT_DIRECTORY_CONFIG_ID}, 
        {CONTACT_DIRECTORY_CONFIG_CODE}, 
        {CONTACT_DIRECTORY_CONFIG_NAME}, 
        {TableHeaderName}.{CONTACT_DIRECTORY_CONFIG_DESCRIPTION}, 
        {CONTACT_DIRECTORY_CONFIG_BOOK_ID},
        {CONTACT_DIRECTORY_CONFIG_IS_PUBLIC} 
        from {TableHeaderName}"
        Dim tablaConfiguration = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(strSQL, ConnectionString)
        Return tablaConfiguration
    End Function

    ''' <summary>
    ''' Builds a WHERE clause from every property that differs from a freshly constructed instance.
    ''' For example, BookId = 5 and Code = "A1" with the rest left at defaults gives " 1=1  and
    ''' BOOK_ID = 5 and CODE = 'A1'". With nothing set, every row is returned, ordered by code.
    ''' </summary>
    Public Function FindBy(DirectoryConfigInfo As CLS_ContactDirectoryConfigInfo) As List(Of CLS_ContactDirectoryConfigInfo)
        ' Sentencia componer 1=1 and campo1 =X and campo2=Y
        If DirectoryConfigInfo Is Nothing Then Throw New Exception("Debe instanciarse el objeto para buscar")
        Dim sqlCommand As String = " 1=1 "
        With DirectoryConfigInfo
            Dim auxObj As New CLS_ContactDirectoryConfigInfo
            ' Each property's default serves as the "not set" marker, so a search for the default
            ' value itself adds no condition.
            If .BookId <> auxObj.BookId Then sqlCommand += $" and {CONTACT_DIRECTORY_CONFIG_BOOK_ID} = {.BookId}"
            ' String.Compare with ignoreCase True means a value differing from the default only in
            ' letter case adds no filter.
            If String.Compare(.Code, auxObj.Code, True) <> 0 Then sqlCommand += $" and {CONTACT_DIRECTORY_CONFIG_CODE} = '{PROCNASA.Funciones.sqlEscape(.Code)}'"
            If String.Compare(.Description, auxObj.Description, True) <> 0 Then sqlCommand += $" and {CONTACT_DIRECTORY_CONFIG_DESCRIPTION} = '{PROCNASA.Funciones.sqlEscape(.Description)}'"
            If .Id <> auxObj.Id Then sqlCommand += $" and {CONTACT_DIRECTORY_CONFIG_ID} = {.Id}"
            ' IsPublic has no condition here, so it cannot be used as a search criterion.
            If String.Compare(.Name, auxObj.Name, True) <> 0 Then sqlCommand += $" and {CONTACT_DIRECTORY_CONFIG_NAME} = '{PROCNASA.Funciones.sqlEscape(.Name)}'"
        End With

        Dim tableName = New CLS_MAESTRA() With {.ConnectionString = ConnectionString}.GetHeaderTableName(CLS_ContactDirectoryConfigConstants.BookName)
        If String.IsNullOrEmpty(tableName) Then Throw New Exception($"No está definida la tabla de {CLS_ContactDirectoryConfigConstants.BookName} en el Catálogo de Libros")
        Dim strSQL As String = $"Select * from {tableName} where {sqlCommand} order by {CONTACT_DIRECTORY_CONFIG_CODE}"
        Dim table = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(strSQL, ConnectionString)
        ' Returns an empty list, never Nothing, when no rows match.
        Dim DirectoryConfigInfoList As New List(Of CLS_ContactDirectoryConfigInfo)
        If table IsNot Nothing Then
            If table.Rows.Count > 0 Then
                For Each row As DataRow In table.Rows
                    DirectoryConfigInfoList.Add(GetDirectoryConfig(row))
                Next
            End If
        End If
        Return DirectoryConfigInfoList
    End Function
    Public Function GetSimpleHelpTable(Bookid As Integer) As DataTable
        ' Resolves the table by numeric book id instead of this class's book name, so it returns
        ' all columns of whichever book's header table that id maps to.
        Dim TableHeaderName = New CLS_MAESTRA() With {.ConnectionString = ConnectionString}.GetHeaderTableName(Bookid)
        Dim strSQL As String = $"SELECT * FROM {TableHeaderName}"
        Dim tablaConfiguration = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(strSQL, ConnectionString)
        Return tablaConfiguration
    End Function


#End Region

End Class
End Namespace
