Imports System.Text
Imports System.Data.SqlClient

Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.ModFunciones
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports ModEntidades = LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports ModEnums = LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.PROCNASA

Namespace eBOOK.DataLayer.DefaultBooks
''' <summary>
''' Data access for the employee-user book: each method resolves the physical table name through
''' CLS_MAESTRA, runs a SQL string built here through SqlHelper, and turns the rows into
''' CLS_EmployeeUserInfo objects via GetContactInfo(DataRow). Inserts and updates instead hand lists
''' of CLS_FieldValues to Functions. No state is kept between calls except ConnectionString, which
''' every method reads.
''' </summary>
Public Class CLS_EndUserEmployeeDAL

    ''' <summary>
    ''' Key used to look up this book's table with GetHeaderTableName and to target the book in
    ''' InsertinBook and UpdateinBook, so changing it points every method at a different table.
    ''' </summary>
    Public Const BookName As String = "eEmployeeUser"

    Sub New()

        ' The system connection string is copied only when the global config exists and holds a
        ' non-empty value. Otherwise ConnectionString stays Nothing and the caller must set it
        ' before calling any query method.
        If (LORVAVEX.PROCNASA.GLOBAL.CONFIG IsNot Nothing) AndAlso Not String.IsNullOrEmpty(LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString) Then
            ConnectionString = LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString
        End If

    End Sub

    ''' <summary>
    ''' Read by every method, both for the CLS_MAESTRA table-name lookup and for the SqlHelper or
    ''' Functions call that follows, so both use the same database.
    ''' </summary>
    Public Property ConnectionString As String


#Region " --[ Public Methods ]-- "

#Region " -- [ Get ] -------------------------------------------"

    ''' <summary>
    ''' Maps one row to a new entity. Text columns go through ToString.Trim, so a DBNull text value
    ''' becomes an empty string. Numeric columns are guarded by IsDBNull and left at the entity's
    ''' default when null. The row must contain every column named below, otherwise the indexer
    ''' throws and the error is rewrapped by the catch.
    ''' </summary>
    Public Function GetContactInfo(ByVal Row As DataRow) As ModEntidades.DefaultBooks.CLS_EmployeeUserInfo

        Try
            If (Row IsNot Nothing) Then
                Dim Contact As New ModEntidades.DefaultBooks.CLS_EmployeeUserInfo

                With Contact
                    ' FieldNames is used unqualified here; the Directorio and EndUser columns
                    ' further down come from those classes' own FieldNames, so the table is
                    ' expected to carry all of them.
                    .City = Row(FieldNames.City).ToString.Trim

                    .RFC = Row("RFC").ToString.Trim
                    .NumEmpleado = Row("NumEmpleado").ToString.Trim

                    If Not IsDBNull(Row(FieldNames.ClientId)) Then
                        .ClientId = CInt(Row(FieldNames.ClientId))
                    End If

                    .District = Row(FieldNames.District).ToString.Trim
                    .Email = Row(FieldNames.Email).ToString.Trim

                    If Not IsDBNull(Row(FieldNames.Extension)) Then
                        ' An empty Extension is stored as 0 and any other non-null value is
                        ' assigned as read. IIf evaluates both branches before choosing, so both
                        ' sides must be evaluable for every row.
                        .Extension = IIf(Row(FieldNames.Extension) = String.Empty, 0, Row(FieldNames.Extension))
                    End If

                    .Fax = Row(FieldNames.Fax).ToString.Trim
                    .FaxExtension = Row(FieldNames.FaxExtension).ToString.Trim

                    If Not IsDBNull(Row(FieldNames.Id)) Then
                        .Id = CInt(Row(FieldNames.Id))
                    End If

                    ' Only a value equal to 1 sets the flag. A null, 0 or any other number leaves
                    ' IsActive as the entity constructed it.
                    If Not IsDBNull(Row(FieldNames.IsActive)) AndAlso Row(FieldNames.IsActive) = 1 Then
                        .IsActive = True
                    End If

                    ' Same rule as IsActive: only a stored 1 turns IsWhoDecides on.
                    If Not IsDBNull(Row("IsWhoDecides")) AndAlso Row("IsWhoDecides") = 1 Then
                        .IsWhoDecides = True
                    End If

                    .Name = Row(FieldNames.Name).ToString.Trim

                    .Password = Row(FieldNames.Password).ToString.Trim
                    .Position = Row("Position").ToString.Trim
                    .PostCode = Row(FieldNames.PostCode).ToString.Trim

                    If Not IsDBNull(Row(FieldNames.StateId)) Then
                        .StateId = CInt(Row(FieldNames.StateId))
                    End If

                    .Street = Row(FieldNames.Street).ToString.Trim
                    .Telephone = Row(FieldNames.Telephone).ToString.Trim
                    .Telephone2 = Row(FieldNames.Telephone2).ToString.Trim
                    .UserName = Row(FieldNames.UserName).ToString.Trim
                    .DirectoryCode = Row(CLS_Directorio.FieldNames.DirectoryCode).ToString.Trim
                    .Empresa = Row(CLS_EndUserDAL.FieldNames.Empresa).ToString.Trim
                    .Notas = Row(CLS_EndUserDAL.FieldNames.Notas).ToString.Trim

                    If Not IsDBNull(Row(CLS_EndUserDAL.FieldNames.AdminUser)) Then
                        .AdminUser = CInt(Row(CLS_EndUserDAL.FieldNames.AdminUser))
                    End If

                End With

                Return Contact
            Else
                ' A Nothing row is rejected here. The catch below catches this exception too, so
                ' the caller sees the generic prefix followed by this message.
                Throw New Exception("Fila vacía, el IFLAG:002 no permitió continuar con la transacción.")
            End If
        Catch ex As Exception
            ' Every exception is replaced by a plain Exception whose message embeds the original
            ' message. Callers therefore cannot catch by the original exception type, and the
            ' console line is the only trace written here.
            Dim errormessage As String = String.Format("No fue posible acceder la información, el error de datos regresó la siguiente excepción: {0}", ex.Message)
            Console.WriteLine(errormessage)
            Throw New Exception(errormessage)
        End Try

    End Function


    ''' <summary>
    ''' Looks up a row by Id in the table of this book. Id is an Integer, so it is formatted
    ''' straight into the SQL; for example, Id 42 gives WHERE Id=42, with the column name taken from
    ''' FieldNames. It returns the first row mapped, or Nothing when the table is Nothing or empty.
    ''' </summary>
    Public Function GetContactInfo(ByVal Id As Integer) As ModEntidades.DefaultBooks.CLS_EmployeeUserInfo
        Try
            Dim mstr As New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim tbl As String = mstr.GetHeaderTableName(CLS_EndUserEmployeeDAL.BookName)
            Dim dtbl As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {1}={2}", tbl, FieldNames.Id, Id), ConnectionString)
            If (dtbl IsNot Nothing) Then
                If dtbl.Rows.Count > 0 Then Return GetContactInfo(dtbl.Rows(0))
            End If
            Return Nothing
        Catch ex As Exception
            Dim errormessage As String = String.Format("No fue posible acceder la información, el error de datos regresó la siguiente excepción: {0}", ex.Message)
            Console.WriteLine(errormessage)
            Throw New Exception(errormessage)
        End Try
    End Function


    ''' <summary>
    ''' Same lookup as the Id overload, but the table comes from BookId. Any book whose table
    ''' carries the columns GetContactInfo(DataRow) reads can be loaded this way.
    ''' </summary>
    Public Function GetContactInfo(ByVal ContactId As Integer, ByVal BookId As Integer) As ModEntidades.DefaultBooks.CLS_EmployeeUserInfo
        Try
            Dim mstr As New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim tbl As String = mstr.GetHeaderTableName(BookId)
            Dim dtbl As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {1}={2}", tbl, FieldNames.Id, ContactId), ConnectionString)
            If (dtbl IsNot Nothing) Then
                If dtbl.Rows.Count > 0 Then Return GetContactInfo(dtbl.Rows(0))
            End If
            Return Nothing
        Catch ex As Exception
            Dim errormessage As String = String.Format("No fue posible acceder la información, el error de datos regresó la siguiente excepción: {0}", ex.Message)
            Console.WriteLine(errormessage)
            Throw New Exception(errormessage)
        End Try
    End Function


    ''' <summary>
    ''' Finds a user by matching both UserName and Password. Both values have their quotes doubled
    ''' by SqlLiteral and go inside quoted literals. Case sensitivity follows the columns' collation
    ''' in the database, and if several rows match only the first is returned.
    ''' </summary>
    Public Function GetContactInfo(ByVal UserName As String, ByVal Password As String) As ModEntidades.DefaultBooks.CLS_EmployeeUserInfo
        Try
            Dim mstr As New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim tbl As String = mstr.GetHeaderTableName(CLS_EndUserEmployeeDAL.BookName)
            Dim dtbl As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {1}='{2}' AND {3}='{4}'", tbl, FieldNames.UserName, SqlLiteral(UserName), FieldNames.Password, SqlLiteral(Password)), ConnectionString)
            If (dtbl IsNot Nothing) Then
                If dtbl.Rows.Count > 0 Then Return GetContactInfo(dtbl.Rows(0))
            End If
            Return Nothing
        Catch ex As Exception
            Dim errormessage As String = String.Format("No fue posible acceder la información, el error de datos regresó la siguiente excepción: {0}", ex.Message)
            Console.WriteLine(errormessage)
            Throw New Exception(errormessage)
        End Try
    End Function


    ''' <summary>
    ''' Localiza un usuario único de la tabla Maestra en base su "Num. de Empleado"
    ''' </summary>
    ''' <param name="NumEmpleado">Num. de Empleado del Usuario a localizar.</param>
    ''' <returns>Un objeto tipo "CLS_EmployeeUserInfo"</returns>
    Public Function GetContactInfoByNumEmpleado(ByVal NumEmpleado As String) As ModEntidades.DefaultBooks.CLS_EmployeeUserInfo
        Try
            Dim mstr As New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim tbl As String = mstr.GetHeaderTableName(CLS_EndUserEmployeeDAL.BookName)
            ' The WHERE uses FieldNames.NumEmpleado, while the row mapping reads the literal
            ' column "NumEmpleado", so both names must resolve to the same column.
            Dim dtbl As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {1}='{2}'", tbl, FieldNames.NumEmpleado, SqlLiteral(NumEmpleado)), ConnectionString)
            If (dtbl IsNot Nothing) Then
                If dtbl.Rows.Count > 0 Then Return GetContactInfo(dtbl.Rows(0))
            End If
            Return Nothing
        Catch ex As Exception
            Dim errormessage As String = String.Format("No fue posible acceder la información, el error de datos regresó la siguiente excepción: {0}", ex.Message)
            Console.WriteLine(errormessage)
            Throw New Exception(errormessage)
        End Try
    End Function

    ''' <summary>
    ''' Lookup by UserName alone: the first matching row, or Nothing if none.
    ''' </summary>
    Public Function GetContactInfo(ByVal UserName As String) As ModEntidades.DefaultBooks.CLS_EmployeeUserInfo
        Try
            Dim mstr As New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim tbl As String = mstr.GetHeaderTableName(CLS_EndUserEmployeeDAL.BookName)
            Dim dtbl As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {1}='{2}'", tbl, FieldNames.UserName, SqlLiteral(UserName)), ConnectionString)
            If (dtbl IsNot Nothing) Then
                If dtbl.Rows.Count > 0 Then Return GetContactInfo(dtbl.Rows(0))
            End If
            Return Nothing
        Catch ex As Exception
            Dim errormessage As String = String.Format("No fue posible acceder la información, el error de datos regresó la siguiente excepción: {0}", ex.Message)
            Console.WriteLine(errormessage)
            Throw New Exception(errormessage)
        End Try
    End Function

    ''' <summary>
    ''' OBTIENE LA INFORMACIÓN DE UN PROVEEDOR EN BASE A LA CLAVE DE SUPPLIER ESTABLECIDA
    ''' </summary>
    ''' <param name="ClaveSupplier">Clave de supplier del cual se desea obtener la información</param>
    ''' <returns>Información general del usuario</returns>
    Public Function GetContactInfoByClaveSupplier(ByVal ClaveSupplier As Integer) As ModEntidades.DefaultBooks.CLS_EmployeeUserInfo
        ' Matches ClaveSupplier against the ClientId column named in CLS_EndUserDAL.FieldNames.
        ' Several users can share a ClientId, and only the first row returned is mapped.
        Try
            Dim mstr As New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim tbl As String = mstr.GetHeaderTableName(CLS_EndUserEmployeeDAL.BookName)
            Dim dtbl As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {1}={2}", tbl, CLS_EndUserDAL.FieldNames.ClientId, ClaveSupplier), ConnectionString)
            If (dtbl IsNot Nothing) Then
                If dtbl.Rows.Count > 0 Then Return GetContactInfo(dtbl.Rows(0))
            End If
            Return Nothing
        Catch ex As Exception
            Dim errormessage As String = String.Format("No fue posible acceder la información, el error de datos regresó la siguiente excepción: {0}", ex.Message)
            Console.WriteLine(errormessage)
            Throw New Exception(errormessage)
        End Try
    End Function


    ''' <summary>
    ''' An entity built with all defaults adds no filter in FindBy, so the query reduces to WHERE
    ''' 1=1 and returns every row. An empty table yields Nothing, not an empty list.
    ''' </summary>
    Public Function GetContactsList() As List(Of ModEntidades.DefaultBooks.CLS_EmployeeUserInfo)
        Return Me.FindBy(New ModEntidades.DefaultBooks.CLS_EmployeeUserInfo)
    End Function

#End Region

#Region " -- [ Insert ] --------------------------------------------"
    ''' <summary>
    ''' Builds column, value and type triples for every persisted property except Id. The Id is not
    ''' sent, and the method returns whatever Functions.InsertinBook returns.
    ''' </summary>
    Public Function Insert(Contact As ModEntidades.DefaultBooks.CLS_EmployeeUserInfo) As Integer

        Try

            If (Contact IsNot Nothing) Then

                Dim Fields As New List(Of CLS_FieldValues)

                With Contact

                    Fields.Add(New CLS_FieldValues("RFC", .RFC, ModEnums.FieldType.Texto))
                    Fields.Add(New CLS_FieldValues("NumEmpleado", .NumEmpleado, ModEnums.FieldType.Texto))
                    Fields.Add(New CLS_FieldValues(FieldNames.City, .City, ModEnums.FieldType.Texto))
                    Fields.Add(New CLS_FieldValues(FieldNames.ClientId, .ClientId, ModEnums.FieldType.Numero))
                    Fields.Add(New CLS_FieldValues(FieldNames.District, .District, ModEnums.FieldType.Texto))
                    Fields.Add(New CLS_FieldValues(FieldNames.Email, .Email, ModEnums.FieldType.Texto))
                    Fields.Add(New CLS_FieldValues(FieldNames.Extension, .Extension, ModEnums.FieldType.Texto))
                    Fields.Add(New CLS_FieldValues(FieldNames.Fax, .Fax, ModEnums.FieldType.Texto))
                    Fields.Add(New CLS_FieldValues(FieldNames.FaxExtension, .FaxExtension, ModEnums.FieldType.Texto))
                    ' Booleans are stored as 1 or 0, which matches the "= 1" test GetContactInfo
                    ' applies when reading them back.
                    Fields.Add(New CLS_FieldValues(FieldNames.IsActive, IIf(.IsActive = True, 1, 0), ModEnums.FieldType.Numero))
                    Fields.Add(New CLS_FieldValues(FieldNames.IsWhoDecides, IIf(.IsWhoDecides = True, 1, 0), ModEnums.FieldType.Numero))
                    Fields.Add(New CLS_FieldValues(FieldNames.Name, .Name, ModEnums.FieldType.Texto))
                    Fields.Add(New CLS_FieldValues(FieldNames.Password, .Password, ModEnums.FieldType.Texto))
                    Fields.Add(New CLS_FieldValues(FieldNames.Position, .Position, ModEnums.FieldType.Texto))
                    Fields.Add(New CLS_FieldValues(FieldNames.PostCode, .PostCode, ModEnums.FieldType.Texto))
                    Fields.Add(New CLS_FieldValues(FieldNames.StateId, .StateId, ModEnums.FieldType.Numero))
                    Fields.Add(New CLS_FieldValues(FieldNames.Street, .Street, ModEnums.FieldType.Texto))
                    Fields.Add(New CLS_FieldValues(FieldNames.Telephone, .Telephone, ModEnums.FieldType.Texto))
                    Fields.Add(New CLS_FieldValues(FieldNames.Telephone2, .Telephone2, ModEnums.FieldType.Texto))
                    Fields.Add(New CLS_FieldValues(FieldNames.UserName, .UserName, ModEnums.FieldType.Texto))
                    Fields.Add(New CLS_FieldValues(CLS_Directorio.FieldNames.DirectoryCode, .DirectoryCode, ModEnums.FieldType.Texto))
                    Fields.Add(New CLS_FieldValues(CLS_EndUserDAL.FieldNames.Empresa, .Empresa, ModEnums.FieldType.Texto))
                    Fields.Add(New CLS_FieldValues(CLS_EndUserDAL.FieldNames.Notas, .Notas, ModEnums.FieldType.Texto))

                End With

                ' Nothing is passed as the third argument, and the connection comes from this
                ' instance rather than from global config.
                Return Functions.InsertinBook(CLS_EndUserEmployeeDAL.BookName, Fields, Nothing, Me.ConnectionString)

            Else
                Throw New Exception("Fila vacía, el IFLAG:002 no permitió continuar con la transacción.")
            End If

        Catch ex As Exception
            ' Insert errors are rewrapped like those of the Get methods, with an insert-specific
            ' prefix.
            Dim errormessage = String.Format("No fue posible Registar la información solicitada, el error de datos regresó la siguiente excepción: {0}", ex.Message)
            Console.WriteLine(errormessage)
            Throw New Exception(errormessage)
        End Try

    End Function
#End Region

#Region " -- [ Update ] --------------------------------------------"
    ''' <summary>
    ''' Unlike Insert, Contact is not checked for Nothing. A Nothing argument fails inside the With
    ''' block and surfaces as the rewrapped exception.
    ''' </summary>
    Public Function Update(Contact As ModEntidades.DefaultBooks.CLS_EmployeeUserInfo) As Integer
        Try
            Dim Fields As New List(Of CLS_FieldValues)

            With Contact

                ' Id is sent as a field and is also passed separately to UpdateinBook as the key
                ' of the row to change.
                Fields.Add(New CLS_FieldValues(FieldNames.Id, .Id, ModEnums.FieldType.Numero))

                Fields.Add(New CLS_FieldValues("RFC", .RFC, ModEnums.FieldType.Texto))
                Fields.Add(New CLS_FieldValues("NumEmpleado", .NumEmpleado, ModEnums.FieldType.Texto))
                Fields.Add(New CLS_FieldValues(FieldNames.City, .City, ModEnums.FieldType.Texto))
                Fields.Add(New CLS_FieldValues(FieldNames.ClientId, .ClientId, ModEnums.FieldType.Numero))
                Fields.Add(New CLS_FieldValues(FieldNames.District, .District, ModEnums.FieldType.Texto))
                Fields.Add(New CLS_FieldValues(FieldNames.Email, .Email, ModEnums.FieldType.Texto))
                Fields.Add(New CLS_FieldValues(FieldNames.Extension, .Extension, ModEnums.FieldType.Texto))
                Fields.Add(New CLS_FieldValues(FieldNames.Fax, .Fax, ModEnums.FieldType.Texto))
                Fields.Add(New CLS_FieldValues(FieldNames.FaxExtension, .FaxExtension, ModEnums.FieldType.Texto))
                Fields.Add(New CLS_FieldValues(FieldNames.IsActive, IIf(.IsActive = True, 1, 0), ModEnums.FieldType.Numero))
                Fields.Add(New CLS_FieldValues(FieldNames.IsWhoDecides, IIf(.IsWhoDecides = True, 1, 0), ModEnums.FieldType.Numero))
                Fields.Add(New CLS_FieldValues(FieldNames.Name, .Name, ModEnums.FieldType.Texto))
                Fields.Add(New CLS_FieldValues(FieldNames.Password, .Password, ModEnums.FieldType.Texto))
                Fields.Add(New CLS_FieldValues(FieldNames.Position, .Position, ModEnums.FieldType.Texto))
                Fields.Add(New CLS_FieldValues(FieldNames.PostCode, .PostCode, ModEnums.FieldType.Texto))
                Fields.Add(New CLS_FieldValues(FieldNames.StateId, .StateId, ModEnums.FieldType.Numero))
                Fields.Add(New CLS_FieldValues(FieldNames.Street, .Street, ModEnums.FieldType.Texto))
                Fields.Add(New CLS_FieldValues(FieldNames.Telephone, .Telephone, ModEnums.FieldType.Texto))
                Fields.Add(New CLS_FieldValues(FieldNames.Telephone2, .Telephone2, ModEnums.FieldType.Texto))
                Fields.Add(New CLS_FieldValues(FieldNames.UserName, .UserName, ModEnums.FieldType.Texto))
                Fields.Add(New CLS_FieldValues(CLS_Directorio.FieldNames.DirectoryCode, .DirectoryCode, ModEnums.FieldType.Texto))
                Fields.Add(New CLS_FieldValues(CLS_EndUserDAL.FieldNames.Empresa, .Empresa, ModEnums.FieldType.Texto))
                Fields.Add(New CLS_FieldValues(CLS_EndUserDAL.FieldNames.Notas, .Notas, ModEnums.FieldType.Texto))

            End With

            ' Returns UpdateinBook's result. All columns listed above are written, so properties
            ' left at their defaults overwrite stored values.
            Return Functions.UpdateinBook(CLS_EndUserEmployeeDAL.BookName, Fields, Nothing, Contact.Id, Me.ConnectionString)

        Catch ex As Exception

            Dim errormessage As String = "No fue posible actualizar la información solicitada, el error de datos regresó la siguiente excepción: " & ex.Message
            Console.WriteLine(errormessage)
            Throw New Exception(errormessage)

        End Try

    End Function
#End Region

#Region " -- [ FindBy ] --------------------------------------------"
    ''' <summary>
    ''' Query-by-example. Each property of User is compared with a freshly constructed default
    ''' entity, and only the properties that differ become "column = value" conditions joined by
    ''' AND. For example, City "Lima" with ClientId 5 and all else default gives City='Lima' AND
    ''' ClientId=5 AND 1=1, using the FieldNames column names. FaxExtension, IsActive, IsWhoDecides
    ''' and AdminUser are never filtered on.
    ''' </summary>
    Public Function FindBy(User As ModEntidades.DefaultBooks.CLS_EmployeeUserInfo) As List(Of ModEntidades.DefaultBooks.CLS_EmployeeUserInfo)

        Try
            If (User IsNot Nothing) Then

                Dim query As New StringBuilder
                Dim tempUser1 As ModEntidades.DefaultBooks.CLS_EmployeeUserInfo
                Dim tempUser2 As ModEntidades.DefaultBooks.CLS_EmployeeUserInfo

                Dim mstr As New CLS_MAESTRA With {.ConnectionString = ConnectionString}
                Dim tbl As String = mstr.GetHeaderTableName(CLS_EndUserEmployeeDAL.BookName)

                ' The table name is checked before any SQL is built; an unresolved book raises
                ' here, and the catch at the end rewraps it.
                If String.IsNullOrEmpty(tbl) Then Throw New Exception(String.Format("No se encontró el identificador de la hoja {0} no puede continuar.", CLS_EndUserEmployeeDAL.BookName))

                Dim dtbl As DataTable

                With query

                    ' tempUser2 is the baseline of defaults. The .ToString.Trim calls below
                    ' require the string properties of both entities to be non-Nothing.
                    tempUser2 = New ModEntidades.DefaultBooks.CLS_EmployeeUserInfo
                    tempUser1 = User

                    ' Comparison uses trimmed values, so a whitespace-only value counts as
                    ' unchanged. When a condition is added, the untrimmed value is escaped and
                    ' written into the SQL.
                    If tempUser1.RFC.ToString.Trim <> tempUser2.RFC.ToString.Trim Then

                        ' Re-renders the builder to find out whether a condition already exists,
                        ' so " AND " is only placed between conditions, never first.
                        If .ToString.Trim <> String.Empty Then
                            .Append(" AND ")
                        End If

                        .AppendFormat("{0}='{1}'", "RFC", sqlEscape(tempUser1.RFC))
                    End If

                    If tempUser1.NumEmpleado.ToString.Trim <> tempUser2.NumEmpleado.ToString.Trim Then

                        If .ToString.Trim <> String.Empty Then
                            .Append(" AND ")
                        End If

                        .AppendFormat("{0}='{1}'", "NumEmpleado", sqlEscape(tempUser1.NumEmpleado))
                    End If

                    If tempUser1.City.ToString.Trim <> tempUser2.City.ToString.Trim Then

                        If .ToString.Trim <> String.Empty Then
                            .Append(" AND ")
                        End If

                        .AppendFormat("{0}='{1}'", FieldNames.City, ModFunciones.sqlEscape(tempUser1.City))

                    End If

                    If tempUser1.ClientId <> tempUser2.ClientId Then

                        If .ToString.Trim <> String.Empty Then
                            .Append(" AND ")
                        End If

                        ' Numeric properties are written unquoted; the leading space is harmless
                        ' in the SQL.
                        .AppendFormat(" {0}={1}", FieldNames.ClientId, tempUser1.ClientId)

                    End If

                    If tempUser1.District.ToString.Trim <> tempUser2.District.ToString.Trim Then

                        If .ToString.Trim <> String.Empty Then
                            .Append(" AND ")
                        End If

                        .AppendFormat("{0}='{1}'", FieldNames.District, ModFunciones.sqlEscape(tempUser1.District))

                    End If

                    If tempUser1.Email.ToString.Trim <> tempUser2.Email.ToString.Trim Then

                        If .ToString.Trim <> String.Empty Then
                            .Append(" AND ")
                        End If

                        .AppendFormat("{0}='{1}'", FieldNames.Email, ModFunciones.sqlEscape(tempUser1.Email))

                    End If

                    If tempUser1.Extension.ToString.Trim <> tempUser2.Extension.ToString.Trim Then

                        If .ToString.Trim <> String.Empty Then
                            .Append(" AND ")
                        End If

                        .AppendFormat("{0}='{1}'", FieldNames.Extension, ModFunciones.sqlEscape(tempUser1.Extension))

                    End If

                    If tempUser1.Fax.ToString.Trim <> tempUser2.Fax.ToString.Trim Then

                        If .ToString.Trim <> String.Empty Then
                            .Append(" AND ")
                        End If

                        .AppendFormat("{0}='{1}'", FieldNames.Fax, ModFunciones.sqlEscape(tempUser1.Fax))

                    End If

                    ' An Id that differs from the default adds an exact-match condition, which
                    ' narrows the result to at most the rows with that Id.
                    If tempUser1.Id <> tempUser2.Id Then

                        If .ToString.Trim <> String.Empty Then
                            .Append(" AND ")
                        End If

                        .AppendFormat(" {0}={1}", FieldNames.Id, tempUser1.Id)

                    End If

                    If tempUser1.Name.ToString.Trim <> tempUser2.Name.ToString.Trim Then

                        If .ToString.Trim <> String.Empty Then
                            .Append(" AND ")
                        End If

                        .AppendFormat("{0}='{1}'", FieldNames.Name, ModFunciones.sqlEscape(tempUser1.Name))

                    End If

                    If tempUser1.Password.ToString.Trim <> tempUser2.Password.ToString.Trim Then

                        If .ToString.Trim <> String.Empty Then
                            .Append(" AND ")
                        End If

                        .AppendFormat("{0}='{1}'", FieldNames.Password, ModFunciones.sqlEscape(tempUser1.Password))

                    End If

                    If tempUser1.Position.ToString.Trim <> tempUser2.Position.ToString.Trim Then

                        If .ToString.Trim <> String.Empty Then
                            .Append(" AND ")
                        End If

                        .AppendFormat("{0}='{1}'", "Position", ModFunciones.sqlEscape(tempUser1.Position))

                    End If

                    If tempUser1.PostCode.ToString.Trim <> tempUser2.PostCode.ToString.Trim Then

                        If .ToString.Trim <> String.Empty Then
                            .Append(" AND ")
                        End If

                        .AppendFormat("{0}='{1}'", FieldNames.PostCode, ModFunciones.sqlEscape(tempUser1.PostCode))

                    End If

                    If tempUser1.StateId <> tempUser2.StateId Then

                        If .ToString.Trim <> String.Empty Then
                            .Append(" AND ")
                        End If

                        ' StateId is written inside quotes, unlike ClientId and Id.
                        .AppendFormat("{0}='{1}'", FieldNames.StateId, tempUser1.StateId)

                    End If

                    If tempUser1.Street.ToString.Trim <> tempUser2.Street.ToString.Trim.Trim Then

                        If .ToString.Trim <> String.Empty Then
                            .Append(" AND ")
                        End If

                        .AppendFormat("{0}='{1}'", FieldNames.Street, ModFunciones.sqlEscape(tempUser1.Street))

                    End If

                    If tempUser1.Telephone.ToString.Trim <> tempUser2.Telephone.ToString.Trim.Trim Then

                        If .ToString.Trim <> String.Empty Then
                            .Append(" AND ")
                        End If

                        .AppendFormat("{0}='{1}'", FieldNames.Telephone, ModFunciones.sqlEscape(tempUser1.Telephone))

                    End If

                    If tempUser1.Telephone2.ToString.Trim <> tempUser2.Telephone2.ToString.Trim.Trim Then

                        If .ToString.Trim <> String.Empty Then
                            .Append(" AND ")
                        End If

                        .AppendFormat("{0}='{1}'", FieldNames.Telephone2, ModFunciones.sqlEscape(tempUser1.Telephone2))

                    End If

                    ' UserName is compared case-insensitively after trimming, so changing only the
                    ' case of the default does not add a condition.
                    If tempUser1.UserName.Trim.ToLower <> tempUser2.UserName.Trim.ToLower Then

                        If .ToString.Trim <> String.Empty Then
                            .Append(" AND ")
                        End If

                        .AppendFormat("{0}='{1}'", FieldNames.UserName, ModFunciones.sqlEscape(tempUser1.UserName))

                    End If

                    ' DirectoryCode, Empresa and Notas use a case-insensitive String.Compare
                    ' without trimming, so leading or trailing spaces alone do add a condition.
                    If String.Compare(tempUser1.DirectoryCode, tempUser2.DirectoryCode, True) <> 0 Then

                        If .ToString.Trim <> String.Empty Then
                            .Append(" AND ")
                        End If

                        .AppendFormat("{0}='{1}'", CLS_Directorio.FieldNames.DirectoryCode, ModFunciones.sqlEscape(tempUser1.DirectoryCode))

                    End If

                    If String.Compare(tempUser1.Empresa, tempUser2.Empresa, True) <> 0 Then

                        If .ToString.Trim <> String.Empty Then
                            .Append(" AND ")
                        End If

                        .AppendFormat("{0}='{1}'", CLS_EndUserDAL.FieldNames.Empresa, ModFunciones.sqlEscape(tempUser1.Empresa))

                    End If

                    If String.Compare(tempUser1.Notas, tempUser2.Notas, True) <> 0 Then

                        If .ToString.Trim <> String.Empty Then
                            .Append(" AND ")
                        End If

                        .AppendFormat("{0}='{1}'", CLS_EndUserDAL.FieldNames.Notas, ModFunciones.sqlEscape(tempUser1.Notas))

                    End If

                    ' Closing with 1=1 keeps the WHERE clause valid whether or not any condition
                    ' was added; with no filters the query is just WHERE 1=1.
                    If .ToString.Trim <> String.Empty Then .Append(" AND ")
                    .Append("1=1")

                    dtbl = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {1}", tbl, .ToString), ConnectionString)

                    If (dtbl IsNot Nothing) AndAlso (dtbl.Rows.Count > 0) Then

                        Dim list As New List(Of ModEntidades.DefaultBooks.CLS_EmployeeUserInfo)
                        For Each dr As DataRow In dtbl.Rows
                            ' Rows whose Id is null are skipped, so the list can hold fewer items
                            ' than the table returned.
                            If Not IsDBNull(dr(FieldNames.Id)) Then list.Add(GetContactInfo(dr))
                        Next

                        Return list

                    End If

                    ' No rows gives Nothing rather than an empty list, so callers must test for
                    ' Nothing before iterating.
                    Return Nothing

                End With

            Else
                ' A Nothing example entity is rejected, and the message is rewrapped by the catch
                ' below.
                Throw New Exception("No es posible buscar información con elementos vacíos.")
            End If
        Catch ex As Exception
            Dim errormessage As String = String.Format("No fue posible acceder la información, el error de datos regresó la siguiente excepción: {0}", ex.Message)
            Console.WriteLine(errormessage)
            Throw New Exception(errormessage)
        End Try

    End Function
#End Region

#Region " -- [ GetHelpTable ] --------------------------------------------"
    ''' <summary>
    ''' Returns only the UserName and Name columns of every row in the book, in whatever order the
    ''' database yields. An unresolved table name raises instead of returning Nothing.
    ''' </summary>
    Public Function GetSimpleHelpTable() As DataTable
        Try
            Dim mstr As New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim tbl As String = mstr.GetHeaderTableName(CLS_EndUserEmployeeDAL.BookName)
            Dim dtbl As DataTable

            If Not String.IsNullOrEmpty(tbl) Then
                dtbl = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT {0},{1} FROM {2}", FieldNames.UserName, FieldNames.Name, tbl), ConnectionString)
            Else
                Throw New Exception(String.Format("No se encontró el identificador de la hoja {0} no puede continuar.", CLS_EndUserEmployeeDAL.BookName))
            End If

            Return dtbl
        Catch ex As Exception
            Dim errormessage As String = String.Format("No fue posible acceder la información, el error de datos regresó la siguiente excepción: {0}", ex.Message)
            Console.WriteLine(errormessage)
            Throw New Exception(errormessage)
        End Try

    End Function

    ''' <summary>
    ''' Returns NumEmpleado and Name for the rows whose DirectoryCode equals the given value,
    ''' reading the table resolved from BookId. The error message still names BookName even though
    ''' the table came from BookId.
    ''' </summary>
    Public Function GetSimpleHelpTable(ByVal DirectoryCode As String, ByVal BookId As Integer) As DataTable
        Try
            Dim mstr As New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim tbl As String = mstr.GetHeaderTableName(BookId)
            Dim dtbl As DataTable

            If Not String.IsNullOrEmpty(tbl) Then
                ' The column names are concatenated into the format string, while only the table
                ' and the quote-doubled DirectoryCode go through the placeholders.
                dtbl = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT " & FieldNames.NumEmpleado & "," & FieldNames.Name & " FROM {0} WHERE " & CLS_Directorio.FieldNames.DirectoryCode & "='{1}'", tbl, SqlLiteral(DirectoryCode)), ConnectionString)
            Else
                Throw New Exception(String.Format("No se encontró el identificador de la hoja {0} no puede continuar.", CLS_EndUserEmployeeDAL.BookName))
            End If

            Return dtbl
        Catch ex As Exception
            Dim errormessage As String = String.Format("No fue posible acceder la información, el error de datos regresó la siguiente excepción: {0}", ex.Message)
            Console.WriteLine(errormessage)
            Throw New Exception(errormessage)
        End Try

    End Function
#End Region

#Region " -- [ GetReport ] --------------------------------------------"
    ''' <summary>
    ''' Obtiene el reporte de los usuarios de un Setup de Proveedores
    ''' </summary>
    ''' <param name="User">Nombre del usuario</param>
    ''' <returns>Información de los Usuarios</returns>
    Public Function GetReport(ByVal User As String, ByVal Name As String, ByVal Company As String) As DataTable
        Try
            Dim mstr As New CLS_MAESTRA With {.ConnectionString = ConnectionString}

            Dim tblUsers As String = mstr.GetHeaderTableName(CLS_EndUserEmployeeDAL.BookName)
            ' Table names for the other books come from their own BookName constants; only
            ' tblUsers is checked before use.
            Dim tblCompanies As String = mstr.GetHeaderTableName(CLS_EndUserCompanyDAL.BookName)
            Dim tblStates As String = mstr.GetHeaderTableName(CLS_EstadosDAL.BookName)
            Dim tblCountries As String = mstr.GetHeaderTableName(CLS_PaisesDAL.BookName)

            Dim query As New StringBuilder

            'Si el usuario es diferente de vacío agrega la condición de búsqueda
            If User <> String.Empty Then
                query.AppendFormat(" AND U.{0}='{1}'", FieldNames.UserName, SqlLiteral(User))
            End If

            ' Name must match exactly, while Company below matches as a substring.
            If Name <> String.Empty Then
                query.AppendFormat(" AND U.{0}='{1}'", FieldNames.Name, SqlLiteral(Name))
            End If

            If Company <> String.Empty Then
                ' SqlLiteral doubles only quotes, so % or _ typed into Company still act as LIKE
                ' wildcards. For example, "Acme" gives C.CompanyName LIKE '%Acme%'.
                query.AppendFormat(" AND C.{0} LIKE '%{1}%'", "CompanyName", SqlLiteral(Company))
            End If

            If (tblUsers IsNot Nothing) AndAlso (tblUsers.Trim <> String.Empty) Then

                ' Each fragment of the query string begins with " AND ", so appending it after
                ' WHERE 1=1 works for any combination of filters, including none.
                Return LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT U.{0}, U.{1}, C.{2}, S." & State.NameField & " AS StateName, P." & Country.NameField & " AS CountryName", FieldNames.UserName, FieldNames.Name, "CompanyName") &
                                                                           String.Format(" FROM {0} U INNER JOIN {1} C ON C.{2}=U.{2} INNER JOIN " & tblStates & " S ON S.Id=U.StateId INNER JOIN " & tblCountries & " P ON P.Id=S." & State.CountryIdField & " WHERE 1=1", tblUsers, tblCompanies, FieldNames.ClientId) &
                                                                           String.Format("{0} ORDER BY U.{1}", query, FieldNames.Name), ConnectionString)

            Else
                ' Reached when the users table name is Nothing or blank; the message is written to
                ' the console and then thrown.
                Console.WriteLine("No es posible recuperar el identificador del libro.")
                Throw New Exception("No es posible recuperar el identificador del libro.")
            End If

        Catch ex As Exception
            Console.WriteLine(String.Format("No fue posible acceder la información, el error de datos regresó la siguiente excepción: {0}", ex.Message))
            ' Unlike the other methods, the same exception object is rethrown rather than wrapped,
            ' so callers keep its original type. Throw ex does restart the stack trace at this
            ' line.
            Throw ex
        End Try
    End Function
#End Region

#End Region

#Region " --[ Private Methods ]-- "

    ''' <summary>
    ''' Prepares text for a single-quoted SQL literal. Nothing becomes an empty string and every
    ''' single quote is doubled, so D'Arcy becomes D''Arcy and the quote stays inside the literal.
    ''' No other characters are changed.
    ''' </summary>
    Private Shared Function SqlLiteral(ByVal Value As String) As String
        If Value Is Nothing Then Return String.Empty
        Return Value.Replace("'", "''")
    End Function

#End Region

End Class
End Namespace
