' Reads, writes and searches client records kept in a "book" whose physical table name is looked
' up at runtime from the BookName constant, mostly through CLS_MAESTRA.GetHeaderTableName. Every
' lookup that returns CLS_ClientInfo objects (by id, by RFC, by RFC and id, GetClients and both
' FindBy overloads) passes its DataRows through GetClient(DataRow), and Insert and Update do the
' reverse by turning an object into a CLS_FieldValues list for Functions.InsertinBook or
' UpdateinBook. The remaining methods build SQL text for pickers, searches and reports that join
' the client table with tables of other books. Instance methods depend on the ConnectionString
' property, which the constructor seeds from the global configuration when one is present. Most
' methods catch any exception, write it to the console and throw a new Exception whose message
' prefixes the original one.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.ModEnums
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.ModFunciones
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL
Imports LORVAVEX.MINETRA.CoreFoundation.Front.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.Front.DataLayer
Imports System.Text
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer.Replicate
Imports System.Windows.Forms
Imports LORVAVEX.PROCNASA.DataAccess

Namespace eBOOK.DataLayer.DefaultBooks
    ''' <summary>
    ''' Holds no state besides ConnectionString, so one instance can serve many calls as long as
    ''' that property stays valid.
    ''' </summary>
    Public Class CLS_ClientDAL
        ''' <summary>
        ''' Key passed to CLS_MAESTRA and Functions to resolve the client table and to address the
        ''' book on insert and update; it is a Const, so the Shared method at the end of the class
        ''' can use it without an instance.
        ''' </summary>
        Public Const BookName As String = "eClient"
        ''' <summary>
        ''' Copies the system connection string only when the global CONFIG exists and its string is
        ''' non-empty; otherwise ConnectionString stays Nothing and the caller must assign it before
        ''' calling any method that queries through it.
        ''' </summary>
        Sub New()
            If PROCNASA.[GLOBAL].CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty(PROCNASA.[GLOBAL].CONFIG.SystemConnectionString) Then
                ConnectionString = PROCNASA.[GLOBAL].CONFIG.SystemConnectionString
            End If

        End Sub
        ''' <summary>
        ''' Used by every instance query except the transactional FindBy overload, which reads
        ''' through the supplied transaction, and cxc_ObtenClientesSinCuenta, which reads the global
        ''' configuration directly.
        ''' </summary>
        Public Property ConnectionString As String
        ''' <summary>
        ''' Looks up one client by its cli_id. A resolved table with no matching row throws "not
        ''' found", which the Catch below wraps, so the caller gets "Error al obtener el cliente. No
        ''' se encontró...". An unresolved table name instead shows a message box and returns
        ''' Nothing without throwing.
        ''' </summary>
        Public Function GetClient(ByVal Id As Long) As CLS_ClientInfo
            Dim ActualTableName As String
            Dim Client_DT As DataTable
            Dim Client_Obj As CLS_ClientInfo = Nothing
            Try
                ' A new CLS_MAESTRA is built on every call and given this instance's connection
                ' string, so the table name is resolved against the same database that is queried
                ' next.
                ActualTableName = New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName(BookName)
                If Not String.IsNullOrEmpty(ActualTableName) Then
                    ' Id is a Long and is formatted straight into the text without quotes; for Id
                    ' = 42 the WHERE clause reads "cli_id = 42".
                    Client_DT = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE cli_id = {1}", ActualTableName, Id), ConnectionString)
                    If Client_DT IsNot Nothing AndAlso Client_DT.Rows.Count > 0 Then
                        ' Only the first row is mapped; any further rows with the same cli_id are
                        ' ignored.
                        Client_Obj = GetClient(Client_DT.Rows(0))
                    Else
                        ' This Throw happens inside the Try, so the Catch below catches it and
                        ' rethrows it with the common prefix.
                        Throw New Exception(String.Format("No se encontró el cliente en sistema."))
                    End If
                Else
                    ' Blocks on a dialog until dismissed, then falls through to return Nothing;
                    ' callers must therefore handle both a Nothing result and an exception.
                    MessageBox.Show(String.Format("{0} no esta definido en el reloj", BookName))
                End If
            Catch ex As Exception
                ' Only the original Message survives the rewrap; the original exception type,
                ' inner exception and stack trace are not carried into the new Exception.
                Dim Msg As String = String.Format("Error al obtener el cliente. {0}", ex.Message)
                Console.WriteLine(Msg)
                Throw New Exception(Msg)
            End Try
            Return Client_Obj
        End Function
        ''' <summary>
        ''' Returns every row of the client table mapped to objects, with no filter or ordering.
        ''' Unlike the single-client overloads, errors are only written to the console, so the
        ''' caller receives whatever had been collected up to the failure: an empty list on a query
        ''' error, a partial list on a mapping error, never Nothing.
        ''' </summary>
        Public Function GetClients() As List(Of CLS_ClientInfo)
            Dim ActualTableName As String
            Dim Clients_DT As DataTable
            Dim ListClients As New List(Of CLS_ClientInfo)
            Try
                ActualTableName = New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName(BookName)
                If Not String.IsNullOrEmpty(ActualTableName) Then
                    Clients_DT = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} ", ActualTableName), ConnectionString)
                    If Clients_DT IsNot Nothing AndAlso Clients_DT.Rows.Count > 0 Then
                        For Each Client_Row As DataRow In Clients_DT.Rows
                            ' GetClient(DataRow) throws if any expected column is missing or a
                            ' value fails to convert; that exception ends the loop, and the rows
                            ' already added stay in the returned list.
                            ListClients.Add(GetClient(Client_Row))
                        Next
                    End If
                Else
                    MessageBox.Show(String.Format("{0} no esta definido en el reloj", BookName))
                End If
            Catch ex As Exception
                ' No rethrow here, so a failed read is indistinguishable for the caller from an
                ' empty table.
                Console.WriteLine(String.Format("Error {0}", ex.Message))
            End Try
            Return ListClients
        End Function
        ''' <summary>
        ''' Looks up one client by RFC, matching the column named by ClientFieldName.RFC exactly
        ''' after sqlEscape. For RFC = "ABC1" the WHERE clause becomes that column = 'ABC1'.
        ''' Not-found and missing-table cases behave as in the id overload: the first throws a
        ''' wrapped exception, the second shows a message box and returns Nothing.
        ''' </summary>
        Public Function GetClient(ByVal RFC As String) As CLS_ClientInfo
            Dim Client_DT As DataTable
            Dim Client_Obj As CLS_ClientInfo = Nothing
            Try
                Dim ActualTableName As String = New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName(BookName)
                If Not String.IsNullOrEmpty(ActualTableName) Then
                    Client_DT = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {1} = '{2}'", ActualTableName, ClientFieldName.RFC, sqlEscape(RFC)), ConnectionString)
                    If Client_DT IsNot Nothing AndAlso Client_DT.Rows.Count > 0 Then
                        ' If several clients share the same RFC, only the first row the database
                        ' returns is mapped, and that order is not fixed by the query.
                        Client_Obj = GetClient(Client_DT.Rows(0))
                    Else
                        Throw New Exception(String.Format("No se encontró el cliente en sistema."))
                    End If
                Else
                    MessageBox.Show(String.Format("{0} no esta definido en el reloj", BookName))
                End If
            Catch ex As Exception
                Dim Msg As String = String.Format("Error al obtener el cliente. {0}", ex.Message)
                Console.WriteLine(Msg)
                Throw New Exception(Msg)
            End Try
            Return Client_Obj
        End Function
        ''' <summary>
        ''' Maps one client-table row to a new CLS_ClientInfo and is the single place that decides
        ''' how each column is read. Text columns go through ToString.Trim, which turns DBNull into
        ''' an empty string; numeric and most optional columns are guarded by IsDBNull and, when
        ''' null, keep whatever the new object already holds. Every column named here must exist in
        ''' the row's table, otherwise Row.Item throws and the whole mapping fails, so rows from
        ''' narrower queries such as GetClientsByClave cannot be passed here.
        ''' </summary>
        Public Function GetClient(ByVal Row As DataRow) As CLS_ClientInfo
            Dim Client_Obj As CLS_ClientInfo = Nothing
            Try
                If Row IsNot Nothing Then
                    Client_Obj = New CLS_ClientInfo
                    With Client_Obj
                        ' Trim removes surrounding blanks from stored values, so a round-trip
                        ' through Update writes the trimmed text back.
                        .Calle = Row.Item(ClientFieldName.Street).ToString.Trim
                        .Clave = Row.Item(ClientFieldName.Code).ToString.Trim
                        If Not IsDBNull(Row.Item(ClientFieldName.ZipCode)) Then
                            ' Read with CStr and no Trim, unlike the text columns above, so stored
                            ' padding is kept.
                            .CodigoPostal = CStr(Row.Item(ClientFieldName.ZipCode))
                        End If
                        .Colonia = Row.Item(ClientFieldName.Neighborhood).ToString.Trim
                        If Not IsDBNull(Row.Item(ClientFieldName.CoreBusinessId)) Then
                            ' CInt throws when the stored value is not numeric or falls outside
                            ' the Integer range, and that aborts the mapping of the whole row.
                            .CoreBusinessId = CInt(Row.Item(ClientFieldName.CoreBusinessId))
                        End If
                        .Email = Row.Item(ClientFieldName.Email).ToString.Trim
                        .Estado = Row.Item(ClientFieldName.StateName).ToString.Trim
                        If Not IsDBNull(Row.Item(ClientFieldName.ExecutiveId)) Then
                            .ExecutiveId = CInt(Row.Item(ClientFieldName.ExecutiveId))
                        End If
                        If Not IsDBNull(Row.Item(ClientFieldName.EmpresaPadre)) Then
                            .EmpresaPadre = CInt(Row.Item(ClientFieldName.EmpresaPadre))
                        End If
                        If Not IsDBNull(Row.Item(ClientFieldName.Id)) Then
                            ' The id is converted to Integer even though GetClient accepts a Long
                            ' id, so ids above the Integer range cannot be mapped.
                            .Id = CInt(Row.Item(ClientFieldName.Id))
                        End If
                        If Not IsDBNull(Row.Item(ClientFieldName.StateId)) Then
                            .IdEstado = CInt(Row.Item(ClientFieldName.StateId))
                        End If
                        If Not IsDBNull(Row.Item(ClientFieldName.IsActive)) Then
                            ' Only a stored value equal to 1 sets IsActive to True; 0, any other
                            ' number or a null leaves the property at the new object's default.
                            ' Insert and Update write 1 or 0, which keeps this check in step.
                            If Row.Item(ClientFieldName.IsActive) = 1 Then
                                .IsActive = True
                            End If
                        End If
                        .Localidad = Row.Item(ClientFieldName.City).ToString.Trim
                        If Not IsDBNull(Row.Item(ClientFieldName.MarketSegmentId)) Then
                            .MarketSegmentId = CInt(Row.Item(ClientFieldName.MarketSegmentId))
                        End If
                        .Municipio = Row.Item(ClientFieldName.State).ToString.Trim
                        .NoExterior = Row.Item(ClientFieldName.NoExt).ToString.Trim
                        .NoInterior = Row.Item(ClientFieldName.NoInt).ToString.Trim

                        .NombreComercial = Row.Item(ClientFieldName.CommercialName).ToString.Trim
                        .Pais = Row.Item(ClientFieldName.Country).ToString.Trim
                        .RazonSocial = Row.Item(ClientFieldName.Name).ToString.Trim
                        .Referencia = Row.Item(ClientFieldName.Reference).ToString.Trim
                        .RFC = Row.Item(ClientFieldName.RFC).ToString.Trim
                        If Not IsDBNull(Row.Item(ClientFieldName.RFCType)) Then
                            ' The stored integer is cast to the enum with no range check, so a
                            ' number without a named member still produces an enum value.
                            .RFCType = CType(CInt(Row.Item(ClientFieldName.RFCType)), CLS_ClientInfo.eRFCType)
                        End If
                        ' This column name is taken from GeneralConfigFieldName rather than
                        ' ClientFieldName, and FindBy filters on the same GeneralConfigFieldName
                        ' name; Insert and Update write ClientFieldName.StatusId, so both
                        ' constants must name the same column for a value to survive a round-trip.
                        If Not IsDBNull(Row.Item(GeneralConfigFieldName.StatusId)) Then
                            .StatusId = CInt(Row.Item(GeneralConfigFieldName.StatusId))
                        End If
                        .Web = Row.Item(ClientFieldName.Web).ToString.Trim
                        ' From here on, columns are addressed by literal names, which have to
                        ' match the table and the names used in Insert and Update.
                        If Not IsDBNull(Row.Item("Observaciones")) Then
                            .Observaciones = Row.Item("Observaciones").ToString.Trim
                        End If
                        ' DiasCredito must be non-null and not blank before conversion, so a
                        ' column holding spaces is skipped; non-numeric text still reaches CInt
                        ' and throws.
                        If Not IsDBNull(Row.Item("DiasCredito")) AndAlso Not String.IsNullOrEmpty(Row.Item("DiasCredito").ToString.Trim) Then
                            .DiasCredito = CInt(Row.Item("DiasCredito"))
                        End If
                        If Not IsDBNull(Row.Item("Telefono")) Then
                            ' Telefono and the following CStr reads keep the stored text
                            ' untrimmed.
                            .Telefono = CStr(Row.Item("Telefono"))
                        End If
                        'Fax
                        If Not IsDBNull(Row.Item("Fax")) Then
                            .Fax = CStr(Row.Item("Fax"))
                        End If
                        If Not IsDBNull(Row.Item("Pais2")) Then
                            ' The country id lives in the column "Pais2"; Insert and Update write
                            ' IdPais back to it, and GetSimpleSearchTable filters and joins on it.
                            .IdPais = CInt(Row.Item("Pais2"))
                        End If

                        'Telefono2
                        If Not IsDBNull(Row.Item("Telefono2")) Then
                            .Telefono2 = CStr(Row.Item("Telefono2"))
                        End If
                        'ControlInterno
                        If Not IsDBNull(Row.Item("ControlInterno")) Then
                            .ControlInterno = CStr(Row.Item("ControlInterno"))
                        End If
                        'DescDepartamento
                        If Not IsDBNull(Row.Item("DescDepartamento")) Then
                            .DescDepartamento = CStr(Row.Item("DescDepartamento"))
                        End If
                        'Departamento
                        If Not IsDBNull(Row.Item("Departamento")) Then
                            .Departamento = CStr(Row.Item("Departamento"))
                        End If
                        'DescCtaContable
                        If Not IsDBNull(Row.Item("DescCtaContable")) Then
                            .DescCtaContable = CStr(Row.Item("DescCtaContable"))
                        End If
                        'ClaveCliente
                        If Not IsDBNull(Row.Item("ClaveCliente")) Then
                            .ClaveCliente = CStr(Row.Item("ClaveCliente"))
                        End If
                        'ClaveProveedor
                        If Not IsDBNull(Row.Item("ClaveProveedor")) Then
                            .ClaveProveedor = CStr(Row.Item("ClaveProveedor"))
                        End If
                        'CveCtaContable
                        If Not IsDBNull(Row.Item("CveCtaContable")) Then
                            .CveCtaContable = CStr(Row.Item("CveCtaContable"))
                        End If
                        'cxpFormaPago
                        If Not IsDBNull(Row.Item("cxpFormaPago")) Then
                            .cxpFormaPago = CStr(Row.Item("cxpFormaPago"))
                        End If
                        'CtaDestSAT
                        If Not IsDBNull(Row.Item("CtaDestSAT")) Then
                            .CtaDestSAT = CStr(Row.Item("CtaDestSAT"))
                        End If
                        'BancoDestNalSAT
                        If Not IsDBNull(Row.Item("BancoDestNalSAT")) Then
                            .BancoDestNalSAT = CStr(Row.Item("BancoDestNalSAT"))
                        End If
                        'BancoDestExtranjeroSAT
                        If Not IsDBNull(Row.Item("BancoDestExtranjeroSAT")) Then
                            .BancoDestExtranjeroSAT = CStr(Row.Item("BancoDestExtranjeroSAT"))
                        End If
                        'NumCtaPago
                        .NumCtaPago = Row.Item("NumCtaPago").ToString.Trim
                        'ValidaCtaContable
                        If Not IsDBNull(Row.Item("ValidaCtaContable")) Then
                            ' ValidaCtaContable is kept as an Integer; Insert and Update send it
                            ' back as text tagged FieldType.SiNo.
                            .ValidaCtaContable = CInt(Row.Item("ValidaCtaContable"))
                        End If
                        'Grupo
                        If Not IsDBNull(Row.Item("Grupo")) Then
                            .Grupo = CStr(Row.Item("Grupo"))
                        End If
                        'CveFlujoPagosClientes
                        If Not IsDBNull(Row.Item("CveFlujoPagosClientes")) Then
                            .CveFlujoPagosClientes = CStr(Row.Item("CveFlujoPagosClientes"))
                        End If
                        'CveFlujoPagosProv
                        If Not IsDBNull(Row.Item("CveFlujoPagosProv")) Then
                            .CveFlujoPagosProv = CStr(Row.Item("CveFlujoPagosProv"))
                        End If
                        'ValInterna
                        If Not IsDBNull(Row.Item("ValInterna")) Then
                            .ValInterna = CStr(Row.Item("ValInterna"))
                        End If

                    End With
                Else
                    ' A null row is rejected by throwing inside the Try, so callers see it as the
                    ' same wrapped "Error al obtener el cliente" message.
                    Throw New Exception("No se puede generar un objeto nulo a partir de una fila.")
                End If
            Catch ex As Exception
                Dim ex_Msg As String = String.Format("Error al obtener el cliente. {0}", ex.Message)
                Console.WriteLine(ex_Msg)
                Throw New Exception(ex_Msg)
            End Try
            Return Client_Obj
        End Function
        ''' <summary>
        ''' Turns the client into one CLS_FieldValues entry per column (name, value as text,
        ''' FieldType tag) and hands the list to Functions.InsertinBook under BookName, returning
        ''' that call's Integer result. The id is not part of the list, unlike in Update. A Nothing
        ''' client throws inside the Try and comes back wrapped with the insert prefix.
        ''' </summary>
        Public Function Insert(ByVal Client As CLS_ClientInfo) As Integer
            Dim Campos As List(Of CLS_FieldValues)
            Dim Result As Integer
            Try
                If Client IsNot Nothing Then
                    Campos = New List(Of CLS_FieldValues)
                    With Client
                        Campos.Add(New CLS_FieldValues(ClientFieldName.Street, .Calle, FieldType.Texto))
                        Campos.Add(New CLS_FieldValues(ClientFieldName.Code, .Clave, FieldType.Texto))
                        ' CodigoPostal is already a string but is tagged Numero, the same tag
                        ' Update uses for it.
                        Campos.Add(New CLS_FieldValues(ClientFieldName.ZipCode, .CodigoPostal, FieldType.Numero))
                        Campos.Add(New CLS_FieldValues(ClientFieldName.Neighborhood, .Colonia, FieldType.Texto))
                        ' Integer properties are converted with CStr, so a property left at 0 is
                        ' sent as "0" and not as an empty value.
                        Campos.Add(New CLS_FieldValues(ClientFieldName.CoreBusinessId, CStr(.CoreBusinessId), FieldType.Numero))
                        Campos.Add(New CLS_FieldValues(ClientFieldName.Email, .Email, FieldType.Texto))
                        Campos.Add(New CLS_FieldValues(ClientFieldName.StateName, .Estado, FieldType.Texto))
                        Campos.Add(New CLS_FieldValues(ClientFieldName.ExecutiveId, CStr(.ExecutiveId), FieldType.Numero))
                        Campos.Add(New CLS_FieldValues(ClientFieldName.EmpresaPadre, CStr(.EmpresaPadre), FieldType.Numero))
                        ' IIf turns the Boolean into 1 or 0, the only form GetClient(DataRow)
                        ' reads back as active when it equals 1.
                        Campos.Add(New CLS_FieldValues(ClientFieldName.IsActive, IIf(.IsActive, 1, 0), FieldType.Numero))
                        Campos.Add(New CLS_FieldValues(ClientFieldName.City, .Localidad, FieldType.Texto))
                        Campos.Add(New CLS_FieldValues(ClientFieldName.MarketSegmentId, CStr(.MarketSegmentId), FieldType.Numero))
                        Campos.Add(New CLS_FieldValues(ClientFieldName.State, .Municipio, FieldType.Texto))
                        Campos.Add(New CLS_FieldValues(ClientFieldName.NoExt, .NoExterior, FieldType.Texto))
                        Campos.Add(New CLS_FieldValues(ClientFieldName.NoInt, .NoInterior, FieldType.Texto))
                        Campos.Add(New CLS_FieldValues(ClientFieldName.CommercialName, .NombreComercial, FieldType.Texto))
                        Campos.Add(New CLS_FieldValues(ClientFieldName.Country, .Pais, FieldType.Texto))
                        Campos.Add(New CLS_FieldValues(ClientFieldName.Name, .RazonSocial, FieldType.Texto))
                        Campos.Add(New CLS_FieldValues(ClientFieldName.Reference, .Referencia, FieldType.Texto))
                        Campos.Add(New CLS_FieldValues(ClientFieldName.RFC, .RFC, FieldType.Texto))
                        Campos.Add(New CLS_FieldValues(ClientFieldName.RFCType, CStr(.RFCType), FieldType.Numero))
                        ' Written under ClientFieldName.StatusId while GetClient(DataRow) reads
                        ' GeneralConfigFieldName.StatusId; both constants have to name the same
                        ' column.
                        Campos.Add(New CLS_FieldValues(ClientFieldName.StatusId, CStr(.StatusId), FieldType.Numero))
                        Campos.Add(New CLS_FieldValues(ClientFieldName.Web, .Web, FieldType.Texto))
                        ' The literal column names from here on must match those read in
                        ' GetClient(DataRow) and written in Update; adding a column means editing
                        ' all three places.
                        Campos.Add(New CLS_FieldValues("Observaciones", .Observaciones, FieldType.Texto))
                        Campos.Add(New CLS_FieldValues(ClientFieldName.StateId, CStr(.IdEstado), FieldType.Numero))
                        Campos.Add(New CLS_FieldValues("DiasCredito", CStr(.DiasCredito), FieldType.Numero))
                        Campos.Add(New CLS_FieldValues("Telefono", .Telefono, FieldType.Texto))
                        Campos.Add(New CLS_FieldValues("Fax", .Fax, FieldType.Texto))
                        Campos.Add(New CLS_FieldValues("Pais2", CStr(.IdPais), FieldType.Numero))
                        Campos.Add(New CLS_FieldValues("Telefono2", .Telefono2, FieldType.Texto))
                        ' Several fields carry the Clave or SiNo tag instead of Texto; Update uses
                        ' the same tag for each field, so both write paths format the values
                        ' alike.
                        Campos.Add(New CLS_FieldValues("ControlInterno", .ControlInterno, FieldType.Clave))
                        Campos.Add(New CLS_FieldValues("DescDepartamento", .DescDepartamento, FieldType.Texto))
                        Campos.Add(New CLS_FieldValues("Departamento", .Departamento, FieldType.Texto))
                        Campos.Add(New CLS_FieldValues("DescCtaContable", .DescCtaContable, FieldType.Texto))
                        Campos.Add(New CLS_FieldValues("ClaveCliente", .ClaveCliente, FieldType.Texto))
                        Campos.Add(New CLS_FieldValues("ClaveProveedor", .ClaveProveedor, FieldType.Texto))
                        Campos.Add(New CLS_FieldValues("CveCtaContable", .CveCtaContable, FieldType.Clave))
                        Campos.Add(New CLS_FieldValues("cxpFormaPago", .cxpFormaPago, FieldType.Clave))
                        Campos.Add(New CLS_FieldValues("CtaDestSAT", .CtaDestSAT, FieldType.Texto))
                        Campos.Add(New CLS_FieldValues("BancoDestNalSAT", .BancoDestNalSAT, FieldType.Texto))
                        Campos.Add(New CLS_FieldValues("BancoDestExtranjeroSAT", .BancoDestExtranjeroSAT, FieldType.Texto))
                        Campos.Add(New CLS_FieldValues("NumCtaPago", .NumCtaPago, FieldType.Clave))
                        Campos.Add(New CLS_FieldValues("ValidaCtaContable", CStr(.ValidaCtaContable), FieldType.SiNo))
                        Campos.Add(New CLS_FieldValues("Grupo", .Grupo, FieldType.Texto))
                        Campos.Add(New CLS_FieldValues("CveFlujoPagosClientes", .CveFlujoPagosClientes, FieldType.SiNo))
                        Campos.Add(New CLS_FieldValues("CveFlujoPagosProv", .CveFlujoPagosProv, FieldType.SiNo))
                        Campos.Add(New CLS_FieldValues("ValInterna", .ValInterna, FieldType.Texto))
                    End With
                    ' The third argument is Nothing in both Insert and Update; the table is
                    ' addressed by BookName, not by a resolved table name.
                    Result = Functions.InsertinBook(BookName, Campos, Nothing, ConnectionString)
                Else
                    ' The same null-object message text is also used by Update.
                    Throw New Exception("No existe un objeto cliente que agregar.")
                End If
            Catch ex As Exception
                Dim Ex_Msg As String = String.Format("Error al insertar un cliente. {0}", ex.Message)
                Console.WriteLine(Ex_Msg)
                Throw New Exception(Ex_Msg)
            End Try
            Return Result
        End Function
        ''' <summary>
        ''' Builds the same field list as Insert, with the id added first, and calls
        ''' Functions.UpdateinBook with the client's Id as the row key, returning its Integer
        ''' result. Every column in the list is written, so properties the caller did not fill are
        ''' written with the object's defaults. The two nested With blocks both refer to Client, so
        ''' .Id in the UpdateinBook call is the same value as the first list entry.
        ''' </summary>
        Public Function Update(ByVal Client As CLS_ClientInfo) As Integer
            Dim Campos As List(Of CLS_FieldValues)
            Dim Result As Integer
            Try
                If Client IsNot Nothing Then
                    With Client
                        Campos = New List(Of CLS_FieldValues)
                        With Client
                            ' The id is sent both as a field and, further down, as the key
                            ' argument of UpdateinBook.
                            Campos.Add(New CLS_FieldValues(ClientFieldName.Id, CStr(.Id), FieldType.Numero))
                            Campos.Add(New CLS_FieldValues(ClientFieldName.Street, .Calle, FieldType.Texto))
                            Campos.Add(New CLS_FieldValues(ClientFieldName.Code, .Clave, FieldType.Texto))
                            Campos.Add(New CLS_FieldValues(ClientFieldName.ZipCode, .CodigoPostal, FieldType.Numero))
                            Campos.Add(New CLS_FieldValues(ClientFieldName.Neighborhood, .Colonia, FieldType.Texto))
                            Campos.Add(New CLS_FieldValues(ClientFieldName.CoreBusinessId, CStr(.CoreBusinessId), FieldType.Numero))
                            Campos.Add(New CLS_FieldValues(ClientFieldName.Email, .Email, FieldType.Texto))
                            Campos.Add(New CLS_FieldValues(ClientFieldName.StateName, .Estado, FieldType.Texto))
                            Campos.Add(New CLS_FieldValues(ClientFieldName.ExecutiveId, CStr(.ExecutiveId), FieldType.Numero))
                            Campos.Add(New CLS_FieldValues(ClientFieldName.EmpresaPadre, CStr(.EmpresaPadre), FieldType.Numero))
                            Campos.Add(New CLS_FieldValues(ClientFieldName.IsActive, IIf(.IsActive, 1, 0), FieldType.Numero))
                            Campos.Add(New CLS_FieldValues(ClientFieldName.City, .Localidad, FieldType.Texto))
                            Campos.Add(New CLS_FieldValues(ClientFieldName.MarketSegmentId, CStr(.MarketSegmentId), FieldType.Numero))
                            Campos.Add(New CLS_FieldValues(ClientFieldName.State, .Municipio, FieldType.Texto))
                            Campos.Add(New CLS_FieldValues(ClientFieldName.NoExt, .NoExterior, FieldType.Texto))
                            Campos.Add(New CLS_FieldValues(ClientFieldName.NoInt, .NoInterior, FieldType.Texto))
                            Campos.Add(New CLS_FieldValues(ClientFieldName.CommercialName, .NombreComercial, FieldType.Texto))
                            Campos.Add(New CLS_FieldValues(ClientFieldName.Country, .Pais, FieldType.Texto))
                            Campos.Add(New CLS_FieldValues(ClientFieldName.Name, .RazonSocial, FieldType.Texto))
                            Campos.Add(New CLS_FieldValues(ClientFieldName.Reference, .Referencia, FieldType.Texto))
                            Campos.Add(New CLS_FieldValues(ClientFieldName.RFC, .RFC, FieldType.Texto))
                            Campos.Add(New CLS_FieldValues(ClientFieldName.RFCType, CStr(.RFCType), FieldType.Numero))
                            Campos.Add(New CLS_FieldValues(ClientFieldName.StatusId, CStr(.StatusId), FieldType.Numero))
                            Campos.Add(New CLS_FieldValues(ClientFieldName.Web, .Web, FieldType.Texto))
                            Campos.Add(New CLS_FieldValues("Observaciones", .Observaciones, FieldType.Texto))
                            Campos.Add(New CLS_FieldValues(ClientFieldName.StateId, CStr(.IdEstado), FieldType.Numero))
                            Campos.Add(New CLS_FieldValues("DiasCredito", CStr(.DiasCredito), FieldType.Numero))
                            Campos.Add(New CLS_FieldValues("Telefono", .Telefono, FieldType.Texto))
                            Campos.Add(New CLS_FieldValues("Fax", .Fax, FieldType.Texto))
                            Campos.Add(New CLS_FieldValues("Pais2", CStr(.IdPais), FieldType.Numero))
                            Campos.Add(New CLS_FieldValues("Telefono2", .Telefono2, FieldType.Texto))
                            Campos.Add(New CLS_FieldValues("ControlInterno", .ControlInterno, FieldType.Clave))
                            Campos.Add(New CLS_FieldValues("DescDepartamento", .DescDepartamento, FieldType.Texto))
                            Campos.Add(New CLS_FieldValues("Departamento", .Departamento, FieldType.Texto))
                            Campos.Add(New CLS_FieldValues("DescCtaContable", .DescCtaContable, FieldType.Texto))
                            Campos.Add(New CLS_FieldValues("ClaveCliente", .ClaveCliente, FieldType.Texto))
                            Campos.Add(New CLS_FieldValues("ClaveProveedor", .ClaveProveedor, FieldType.Texto))
                            Campos.Add(New CLS_FieldValues("CveCtaContable", .CveCtaContable, FieldType.Clave))
                            Campos.Add(New CLS_FieldValues("cxpFormaPago", .cxpFormaPago, FieldType.Clave))
                            Campos.Add(New CLS_FieldValues("CtaDestSAT", .CtaDestSAT, FieldType.Texto))
                            Campos.Add(New CLS_FieldValues("BancoDestNalSAT", .BancoDestNalSAT, FieldType.Texto))
                            Campos.Add(New CLS_FieldValues("BancoDestExtranjeroSAT", .BancoDestExtranjeroSAT, FieldType.Texto))
                            Campos.Add(New CLS_FieldValues("NumCtaPago", .NumCtaPago, FieldType.Clave))
                            Campos.Add(New CLS_FieldValues("ValidaCtaContable", CStr(.ValidaCtaContable), FieldType.SiNo))
                            Campos.Add(New CLS_FieldValues("Grupo", .Grupo, FieldType.Texto))
                            Campos.Add(New CLS_FieldValues("CveFlujoPagosClientes", .CveFlujoPagosClientes, FieldType.SiNo))
                            Campos.Add(New CLS_FieldValues("CveFlujoPagosProv", .CveFlujoPagosProv, FieldType.SiNo))
                            Campos.Add(New CLS_FieldValues("ValInterna", .ValInterna, FieldType.Texto))

                        End With
                        ' Runs after the inner With block ends but still inside the outer one,
                        ' which is why .Id still resolves to Client.Id.
                        Result = Functions.UpdateinBook(BookName, Campos, Nothing, .Id, ConnectionString)
                    End With
                Else
                    Throw New Exception("No existe un objeto cliente que agregar.")
                End If
            Catch ex As Exception
                Dim Ex_Msg As String = String.Format("Error al Actualizar un cliente. {0}", ex.Message)
                Console.WriteLine(Ex_Msg)
                Throw New Exception(Ex_Msg)
            End Try
            Return Result
        End Function
        ''' <summary>
        ''' Writes only the Observaciones column of the client with the given id, leaving every
        ''' other column untouched. Errors are written to the console and not rethrown, so on
        ''' failure the method returns 0, the Integer default, and the caller gets no exception.
        ''' </summary>
        Public Function UpdateObservacion(ByVal id As Integer, ByVal observ As String) As Integer
            Dim Campos As List(Of CLS_FieldValues)
            Dim Result As Integer
            Try
                Campos = New List(Of CLS_FieldValues)
                Campos.Add(New CLS_FieldValues("Observaciones", observ, FieldType.Texto))
                Result = Functions.UpdateinBook(BookName, Campos, Nothing, id, ConnectionString)
            Catch ex As Exception
                Console.WriteLine(String.Format("Error al Actualizar un cliente. {0}", ex.Message))
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Query-by-example search: each property of Client is compared with the same property of a
        ''' freshly built CLS_ClientInfo, and only properties that differ from those defaults become
        ''' equality conditions joined with AND. Returns the matching rows mapped through
        ''' GetClient(DataRow), skipping rows whose id is null, and returns Nothing rather than an
        ''' empty list when nothing matches. A Nothing client or an unresolved table name throws and
        ''' is wrapped with the search prefix.
        ''' </summary>
        Public Function FindBy(ByVal Client As CLS_ClientInfo) As List(Of CLS_ClientInfo)
            Dim Clients As List(Of CLS_ClientInfo) = Nothing
            Dim Sb_Comando As StringBuilder
            Dim Client_Found As CLS_ClientInfo
            Dim Client_DT As DataTable
            Dim Table_Header As String
            Dim ClientList As List(Of CLS_ClientInfo)
            Dim Last_Row As DataRow
            Try
                If Client IsNot Nothing Then
                    Table_Header = New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName(BookName)
                    If Not String.IsNullOrEmpty(Table_Header) Then
                        Sb_Comando = New StringBuilder
                        ' Serves only as the template of default values; a property is treated as
                        ' "not given" when it equals this object's value.
                        Client_Found = New CLS_ClientInfo
                        With Client
                            ' String properties are compared trimmed and upper-cased, so a value
                            ' differing from the default only by case or surrounding spaces counts
                            ' as unset; the condition itself uses the original, untrimmed value.
                            ' Both objects must hold non-null strings here, or Trim throws and the
                            ' search fails.
                            If .Calle.Trim.ToUpper <> Client_Found.Calle.Trim.ToUpper Then
                                ' The AND separator is added only once a previous condition
                                ' exists, so the first condition is never preceded by AND.
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.Street, sqlEscape(.Calle))
                            End If
                            If .Clave.Trim.ToUpper <> Client_Found.Clave.Trim.ToUpper Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.Code, sqlEscape(.Clave))
                            End If
                            ' CodigoPostal is compared exactly, without Trim or ToUpper, unlike
                            ' the other text properties.
                            If .CodigoPostal <> Client_Found.CodigoPostal Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.ZipCode, sqlEscape(.CodigoPostal))
                            End If
                            If .Colonia.Trim.ToUpper <> Client_Found.Colonia.Trim.ToUpper Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.Neighborhood, sqlEscape(.Colonia))
                            End If

                            If .EmpresaPadre <> Client_Found.EmpresaPadre Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                ' Numeric conditions such as this one are written without quotes;
                                ' for EmpresaPadre = 7 the text is "<column> = 7".
                                Sb_Comando.AppendFormat("{0} = {1}", ClientFieldName.EmpresaPadre, .EmpresaPadre)
                            End If

                            If .Estado.Trim.ToUpper <> Client_Found.Estado.Trim.ToUpper Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.StateName, sqlEscape(.Estado))
                            End If

                            If .Id <> Client_Found.Id Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                ' The id column is written as the literal cli_id rather than
                                ' through ClientFieldName.Id.
                                Sb_Comando.AppendFormat("cli_id = {0}", .Id)
                            End If
                            If .IdEstado <> Client_Found.IdEstado Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                ' IdEstado, CoreBusinessId, ExecutiveId and MarketSegmentId are
                                ' written inside quotes even though they are numbers, while
                                ' EmpresaPadre, Id, RFCType and StatusId are not.
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.StateId, .IdEstado)
                            End If
                            If .Localidad.Trim.ToUpper <> Client_Found.Localidad.Trim.ToUpper Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.City, sqlEscape(.Localidad))
                            End If

                            If .Municipio.Trim.ToUpper <> Client_Found.Municipio.Trim.ToUpper Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.State, sqlEscape(.Municipio))
                            End If

                            If .NoExterior.Trim.ToUpper <> Client_Found.NoExterior.Trim.ToUpper Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.NoExt, sqlEscape(.NoExterior))
                            End If
                            If .NoInterior.Trim.ToUpper <> Client_Found.NoInterior.Trim.ToUpper Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.NoInt, sqlEscape(.NoInterior))
                            End If
                            If .NombreComercial.Trim.ToUpper <> Client_Found.NombreComercial.Trim.ToUpper Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.CommercialName, sqlEscape(.NombreComercial))
                            End If
                            If .Pais.Trim.ToUpper <> Client_Found.Pais.Trim.ToUpper Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.Country, sqlEscape(.Pais))
                            End If
                            If .RazonSocial.Trim.ToUpper <> Client_Found.RazonSocial.Trim.ToUpper Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.Name, sqlEscape(.RazonSocial))
                            End If
                            If .Referencia.Trim.ToUpper <> Client_Found.Referencia.Trim.ToUpper Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.Reference, sqlEscape(.Referencia))
                            End If
                            If .RFC.Trim.ToUpper <> Client_Found.RFC.Trim.ToUpper Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.RFC, sqlEscape(.RFC))
                            End If

                            If .RFCType <> Client_Found.RFCType Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                ' RFCType is written as its integer value, the same number
                                ' GetClient(DataRow) casts back to the enum.
                                Sb_Comando.AppendFormat("{0} = {1}", ClientFieldName.RFCType, CInt(.RFCType))
                            End If
                            If .StatusId <> Client_Found.StatusId Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                ' StatusId is filtered under the GeneralConfigFieldName column
                                ' name, the same one GetClient(DataRow) reads.
                                Sb_Comando.AppendFormat("{0} = {1}", GeneralConfigFieldName.StatusId, CInt(.StatusId))
                            End If

                            If .Web.Trim.ToUpper <> Client_Found.Web.Trim.ToUpper Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.Web, sqlEscape(.Web))
                            End If
                            If .CoreBusinessId <> Client_Found.CoreBusinessId Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.CoreBusinessId, .CoreBusinessId)

                            End If
                            If .ExecutiveId <> Client_Found.ExecutiveId Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.ExecutiveId, .ExecutiveId)

                            End If

                            If .MarketSegmentId <> Client_Found.MarketSegmentId Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.MarketSegmentId, .MarketSegmentId)

                            End If

                            If .Email.Trim.ToUpper <> Client_Found.Email.Trim.ToUpper Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.Email, sqlEscape(.Email))
                            End If

                            If .CveCtaContable.Trim.ToUpper <> Client_Found.CveCtaContable.Trim.ToUpper Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                ' CveCtaContable is the last searchable property; properties not
                                ' checked in this block, such as Telefono or Grupo, have no effect
                                ' on the search even when set.
                                Sb_Comando.AppendFormat("{0} = '{1}'", "CveCtaContable", sqlEscape(.CveCtaContable))

                            End If

                        End With
                        ' The closing "1 = 1" keeps the WHERE clause valid when no property was
                        ' set. With only RFC set to "X1" the clause reads "<rfc column> = 'X1' AND
                        ' 1 = 1 "; with nothing set it is " 1 = 1 ", which returns every client.
                        If Sb_Comando.ToString.Trim <> String.Empty Then
                            Sb_Comando.Append(" AND ")
                        End If
                        Sb_Comando.Append(" 1 = 1 ")
                        ' This overload applies no ORDER BY, so the order of results is whatever
                        ' the database returns; the transactional overload sorts by commercial
                        ' name.
                        Client_DT = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {1}", Table_Header, Sb_Comando.ToString), ConnectionString)
                        If Client_DT IsNot Nothing AndAlso Client_DT.Rows.Count > 0 Then
                            ClientList = New List(Of CLS_ClientInfo)
                            For Each Last_Row In Client_DT.Rows
                                ' Rows whose id column is null are skipped rather than mapped.
                                If Not IsDBNull(Last_Row(ClientFieldName.Id)) Then
                                    ClientList.Add(GetClient(Last_Row))
                                End If
                            Next
                            Clients = ClientList
                        End If
                    Else
                        ' Unlike GetClient and GetClients, a missing table name here throws
                        ' instead of showing a message box.
                        Throw New Exception(String.Format("{0} no esta definido en el reloj", BookName))
                    End If
                Else
                    Throw New Exception("El cliente esta nulo")
                End If
            Catch ex As Exception
                Dim ex_Msg As String = String.Format("Error al obtener la busqueda de cliente. {0}", ex.Message)
                Console.WriteLine(ex_Msg)
                Throw New Exception(ex_Msg)
            End Try
            Return Clients
        End Function

        ''' <summary>
        ''' Same query-by-example search as the overload above, but the table name is resolved
        ''' through the given transaction and the query runs through Transaction.ExecuteDatable, so
        ''' it reads inside the caller's transaction and does not use ConnectionString. Results are
        ''' ordered by commercial name. The condition-building block is a copy of the one above, so
        ''' a new searchable property must be added to both.
        ''' </summary>
        Public Function FindBy(ByVal Client As CLS_ClientInfo, ByVal Transaction As PROCNASA.DataAccess.CLS_SqlCommandWithTransaction) As List(Of CLS_ClientInfo)
            Dim Clients As List(Of CLS_ClientInfo) = Nothing
            Dim Sb_Comando As StringBuilder
            Dim Client_Found As CLS_ClientInfo
            Dim Client_DT As DataTable
            Dim Table_Header As String
            Dim Comando As String
            Dim ClientList As List(Of CLS_ClientInfo)
            Try
                If Client IsNot Nothing Then
                    ' CLS_MAESTRA is created without a connection string here; the table name is
                    ' read through the transaction argument instead.
                    Table_Header = New CLS_MAESTRA().GetHeaderTableName(BookName, Transaction)
                    If Not String.IsNullOrEmpty(Table_Header) Then
                        Sb_Comando = New StringBuilder
                        Client_Found = New CLS_ClientInfo
                        With Client
                            If .Calle.Trim.ToUpper <> Client_Found.Calle.Trim.ToUpper Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.Street, sqlEscape(.Calle))
                            End If
                            If .Clave.Trim.ToUpper <> Client_Found.Clave.Trim.ToUpper Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.Code, sqlEscape(.Clave))
                            End If
                            If .CodigoPostal <> Client_Found.CodigoPostal Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.ZipCode, sqlEscape(.CodigoPostal))
                            End If
                            If .Colonia.Trim.ToUpper <> Client_Found.Colonia.Trim.ToUpper Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.Neighborhood, sqlEscape(.Colonia))
                            End If

                            If .EmpresaPadre <> Client_Found.EmpresaPadre Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = {1}", ClientFieldName.EmpresaPadre, .EmpresaPadre)
                            End If

                            If .Estado.Trim.ToUpper <> Client_Found.Estado.Trim.ToUpper Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.StateName, sqlEscape(.Estado))
                            End If

                            If .Id <> Client_Found.Id Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("cli_id = {0}", .Id)
                            End If
                            If .IdEstado <> Client_Found.IdEstado Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.StateId, .IdEstado)
                            End If
                            If .Localidad.Trim.ToUpper <> Client_Found.Localidad.Trim.ToUpper Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.City, sqlEscape(.Localidad))
                            End If

                            If .Municipio.Trim.ToUpper <> Client_Found.Municipio.Trim.ToUpper Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.State, sqlEscape(.Municipio))
                            End If

                            If .NoExterior.Trim.ToUpper <> Client_Found.NoExterior.Trim.ToUpper Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.NoExt, sqlEscape(.NoExterior))
                            End If
                            If .NoInterior.Trim.ToUpper <> Client_Found.NoInterior.Trim.ToUpper Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.NoInt, sqlEscape(.NoInterior))
                            End If
                            If .NombreComercial.Trim.ToUpper <> Client_Found.NombreComercial.Trim.ToUpper Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.CommercialName, sqlEscape(.NombreComercial))
                            End If
                            If .Pais.Trim.ToUpper <> Client_Found.Pais.Trim.ToUpper Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.Country, sqlEscape(.Pais))
                            End If
                            If .RazonSocial.Trim.ToUpper <> Client_Found.RazonSocial.Trim.ToUpper Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.Name, sqlEscape(.RazonSocial))
                            End If
                            If .Referencia.Trim.ToUpper <> Client_Found.Referencia.Trim.ToUpper Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.Reference, sqlEscape(.Referencia))
                            End If
                            If .RFC.Trim.ToUpper <> Client_Found.RFC.Trim.ToUpper Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.RFC, sqlEscape(.RFC))
                            End If

                            If .RFCType <> Client_Found.RFCType Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = {1}", ClientFieldName.RFCType, CInt(.RFCType))
                            End If
                            If .StatusId <> Client_Found.StatusId Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = {1}", GeneralConfigFieldName.StatusId, CInt(.StatusId))
                            End If

                            If .Web.Trim.ToUpper <> Client_Found.Web.Trim.ToUpper Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.Web, sqlEscape(.Web))
                            End If
                            If .CoreBusinessId <> Client_Found.CoreBusinessId Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.CoreBusinessId, .CoreBusinessId)

                            End If
                            If .ExecutiveId <> Client_Found.ExecutiveId Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.ExecutiveId, .ExecutiveId)

                            End If

                            If .MarketSegmentId <> Client_Found.MarketSegmentId Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.MarketSegmentId, .MarketSegmentId)

                            End If

                            If .Email.Trim.ToUpper <> Client_Found.Email.Trim.ToUpper Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", ClientFieldName.Email, sqlEscape(.Email))
                            End If

                            If .CveCtaContable.Trim.ToUpper <> Client_Found.CveCtaContable.Trim.ToUpper Then
                                If Sb_Comando.ToString.Trim <> String.Empty Then
                                    Sb_Comando.Append(" AND ")
                                End If
                                Sb_Comando.AppendFormat("{0} = '{1}'", "CveCtaContable", sqlEscape(.CveCtaContable))

                            End If

                        End With
                        If Sb_Comando.ToString.Trim <> String.Empty Then
                            Sb_Comando.Append(" AND ")
                        End If
                        Sb_Comando.Append(" 1 = 1 ")
                        ' Adds an ORDER BY on the commercial-name column after the WHERE text,
                        ' which the non-transactional overload does not do.
                        Comando = String.Format("SELECT * FROM {0} WHERE {1} ORDER BY {2} ", Table_Header, Sb_Comando.ToString, ClientFieldName.CommercialName)
                        ' Runs on the transaction's command, so it sees rows written earlier in
                        ' the same transaction that are not yet committed.
                        Client_DT = Transaction.ExecuteDatable(Comando)
                        If Client_DT IsNot Nothing AndAlso Client_DT.Rows.Count > 0 Then
                            ClientList = New List(Of CLS_ClientInfo)
                            For Each Client_Row As DataRow In Client_DT.Rows
                                If Not IsDBNull(Client_Row(ClientFieldName.Id)) Then
                                    ClientList.Add(GetClient(Client_Row))
                                End If
                            Next
                            Clients = ClientList
                        End If
                    Else
                        Throw New Exception(String.Format("{0} no esta definido en el reloj", BookName))
                    End If
                Else
                    Throw New Exception("El cliente esta nulo")
                End If
            Catch ex As Exception
                Dim ex_Msg As String = String.Format("Error al obtener la busqueda de cliente. {0}", ex.Message)
                Console.WriteLine(ex_Msg)
                Throw New Exception(ex_Msg)
            End Try
            Return Clients
        End Function

        Public Function GetSimpleHelpTable() As DataTable
            Dim ActualTableName As String
            Dim ResultDataTable As DataTable = Nothing
            Dim Campos As StringBuilder
            Try
                ActualTableName = New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName(BookName)
                If Not String.IsNullOrEmpty(ActualTableName) Then
                    Campos = New StringBuilder
                    ' The synthetic row and the client rows are combined with UNION, which also
                    ' removes duplicate (CliId, Descripcion) pairs; a client with RFC "R1" and
                    ' name "Shop" yields the description "R1 - Shop".
                    Campos.Append(String.Format("SELECT 0 As CliId, '() Todos' AS Descripcion UNION SELECT {0} As CliId, '' + {1} + ' - ' + ", ClientFieldName.Id, ClientFieldName.RFC))
                    Campos.Append(String.Format("{0} AS Descripcion FROM {1} ", ClientFieldName.CommercialName, ActualTableName))
                    Campos.Append(String.Format(" WHERE {0} > 0 AND {1} = 1 ORDER BY Descripcion ", ClientFieldName.Id, ClientFieldName.IsActive))
                    ' Runs through SQLDisconectedSchema rather than SqlHelper, unlike most queries
                    ' in this class.
                    ResultDataTable = SQLDisconectedSchema.ExecuteDatatable(Campos.ToString, ConnectionString)
                Else
                    Throw New Exception(String.Format("{0} no esta definido en el reloj", BookName))
                End If
            Catch ex As Exception
                Dim Msg As String = String.Format("Error al obtener la búsqueda. {0}", ex.Message)
                Console.WriteLine(Msg)
                Throw New Exception(Msg)
            End Try
            Return ResultDataTable
        End Function
        ''' <summary>
        ''' Returns id, clave, RFC, legal and commercial names of clients whose cli_clave contains
        ''' the given text anywhere. The table name BOOK$eClient and the column names are literals
        ''' here rather than resolved through CLS_MAESTRA. A Nothing argument becomes an empty
        ''' string, giving LIKE '%%', which matches every client with a non-null clave. The result
        ''' has only five columns, so its rows cannot be passed to GetClient(DataRow).
        ''' </summary>
        Public Function GetClientsByClave(ByVal clave As String) As DataTable
            Dim resp As DataTable = Nothing
            Try
                resp = SQLDisconectedSchema.ExecuteDatatable("SELECT cli.cli_id, cli.cli_clave, cli.rfc, cli.razon_social, cli.nombre_comercial FROM BOOK$eClient cli " &
                                                             "WHERE cli.cli_clave LIKE '%" & sqlEscape(If(clave, String.Empty)) & "%' ", ConnectionString)
            Catch ex As Exception
                Dim Ex_Msg As String = String.Format("Error al procesar la solicitud. {0}", ex.Message)
                Console.WriteLine(Ex_Msg)
                Throw New Exception(Ex_Msg)
            End Try
            Return resp
        End Function

        ''' <summary>
        ''' Returns True only when ExecuteScalar yields a non-null, non-DBNull numeric cli_id above
        ''' 0 for an exact RFC match against the literal table BOOK$eClient. No row gives Nothing
        ''' and so False; a cli_id of 0 also gives False. There is no Try block, so connection or
        ''' SQL errors reach the caller unwrapped.
        ''' </summary>
        Public Function ClientExists(RFC As String) As Boolean
            Dim result As Boolean
            Dim response As Object = SqlHelper.ExecuteScalar("SELECT cli_id FROM BOOK$eClient WHERE rfc= '" & sqlEscape(If(RFC, String.Empty)) & "'", ConnectionString)
            ' IsNumeric is checked before CInt, so non-numeric results give False; a numeric value
            ' beyond the Integer range still passes IsNumeric and makes CInt throw
            ' OverflowException.
            If response IsNot Nothing AndAlso Not IsDBNull(response) AndAlso IsNumeric(response) AndAlso CInt(response) > 0 Then
                result = True
            Else
                result = False
            End If
            Return result
        End Function
        ''' <summary>
        ''' Sets the parent-company column of several clients in one batch. Each row must carry
        ''' "EmpresaPadre" and "Id" columns; one UPDATE statement per row is appended to a single
        ''' command text that is executed once after the loop. Nothing throws and is wrapped; an
        ''' empty array returns True without touching the database.
        ''' </summary>
        Public Function UpdateClientTree(ByVal Rows As DataRow()) As Boolean
            Dim Comando As StringBuilder
            Dim Campo As String
            Dim response As Boolean
            Try
                If Rows IsNot Nothing Then
                    If Rows.Length > 0 Then
                        Comando = New StringBuilder

                        ' The column name comes from EntityName.EmpresaPadre, while the new value
                        ' is read from the row's literal "EmpresaPadre" column.
                        Campo = EntityName.EmpresaPadre

                        For Each MyRow As DataRow In Rows
                            ' The table name is resolved through Functions.GetHeaderTableName on
                            ' every row. For a row with EmpresaPadre 7 and Id 42 the appended text
                            ' is "UPDATE <table> SET <column> = 7 WHERE cli_id = 42 ". CLng throws
                            ' on DBNull or non-numeric values, and because this happens before
                            ' execution, one such row stops the batch before any statement is
                            ' sent.
                            Comando.Append(String.Format("UPDATE {0} SET {1} = {2} ", Functions.GetHeaderTableName(BookName), Campo, CLng(MyRow.Item("EmpresaPadre"))))
                            Comando.Append(String.Format("WHERE cli_id = {0} ", CLng(MyRow.Item("Id"))))
                        Next
                        ' All statements travel in one ExecuteNonQuery call; they are separated
                        ' only by spaces, which SQL Server accepts between statements.
                        SqlHelper.ExecuteNonQuery(Comando.ToString, ConnectionString)
                    End If
                    ' Reached for both an empty and a non-empty array once the batch has run
                    ' without throwing.
                    response = True
                Else
                    Throw New Exception("No hay filas a actualizar")
                End If
            Catch ex As Exception
                Dim ex_Msg As String = String.Format("Error al actualizar la información. {0}", ex.Message)
                Console.WriteLine(ex_Msg)
                Throw New Exception(ex_Msg)
            End Try
            Return response
        End Function
        ''' <summary>
        ''' Trae un resumen de los clientes
        ''' </summary>
        ''' <param name="ComercialName"></param>
        ''' <param name="RFC"></param>
        ''' <param name="Code"></param>
        ''' <param name="CoreBusinessId"></param>
        ''' <param name="ExecutiveId"></param>
        ''' <param name="MarketSegmentId"></param>
        ''' <param name="StatusId"></param>
        ''' <param name="ContactName"></param>
        ''' <param name="CountryId"></param>
        ''' <param name="StateId"></param>
        ''' <param name="Phone"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetSimpleSearchTable(ByVal ComercialName As String, ByVal RFC As String, ByVal Code As String, ByVal CoreBusinessId As Integer, ByVal ExecutiveId As Integer, ByVal MarketSegmentId As Integer, ByVal StatusId As Integer, ByVal ContactName As String, ByVal CountryId As Integer, ByVal StateId As Integer, ByVal Phone As String, ByVal CampainId As Integer) As DataTable
            ' Builds a client search with optional filters: string arguments add a condition only
            ' when non-empty and integer arguments only when above 0, so "" and 0 mean "no
            ' filter". ComercialName, RFC, ContactName and Phone match anywhere in the text with
            ' LIKE '%...%', Code must match exactly, ContactName is matched through the contact
            ' table and CampainId through the event table. The result is one row per distinct
            ' selected combination, ordered by commercial name. Missing client, contact,
            ' core-business, team or state table names throw; the other resolved names are not
            ' checked.
            Dim Campos As StringBuilder
            Dim TableName As String
            Dim ContactTableName As String
            Dim hed_bus_co As String
            Dim hed_agt_co As String
            Dim hed_stt_co As String
            Dim hed_ms_co As String
            Dim hed_sts_co As String
            Dim hed_cnt_co As String
            Dim EventTableName As String

            Dim ResultDataTable As DataTable
            Try
                ' A single CLS_MAESTRA resolves all nine table names with this instance's
                ' connection string.
                Dim Table_Header As New CLS_MAESTRA With {.ConnectionString = ConnectionString}
                TableName = Table_Header.GetHeaderTableName(BookName)
                ContactTableName = Table_Header.GetHeaderTableName(ContactDAL.BookName)
                hed_bus_co = Table_Header.GetHeaderTableName(CoreBusinessDAL.BookName)
                hed_agt_co = Table_Header.GetHeaderTableName(TeamDAL.BookName)
                hed_ms_co = Table_Header.GetHeaderTableName(MarketSegmentDAL.BookName)
                hed_sts_co = Table_Header.GetHeaderTableName(StatusDAL.BookName)
                hed_cnt_co = Table_Header.GetHeaderTableName(CountryDAL.BookName)
                hed_stt_co = Table_Header.GetHeaderTableName(State.BookName)
                ' EventTableName is used only when CampainId is above 0, and ContactTableName only
                ' when ContactName is given, but both are resolved on every call.
                EventTableName = Table_Header.GetHeaderTableName(EventDAL.BookName)

                If Not String.IsNullOrEmpty(TableName) Then
                    ' Market-segment, status, country and event table names are not part of this
                    ' check; an empty one still ends up in the query text.
                    If Not String.IsNullOrEmpty(ContactTableName) AndAlso Not String.IsNullOrEmpty(hed_bus_co) AndAlso Not String.IsNullOrEmpty(hed_agt_co) AndAlso Not String.IsNullOrEmpty(hed_stt_co) Then
                        Campos = New StringBuilder
                        If Not String.IsNullOrEmpty(ComercialName) Then
                            If Not String.IsNullOrEmpty(Campos.ToString.Trim) Then
                                Campos.Append(" AND ")
                            End If
                            ' The search text is escaped but LIKE wildcards inside it, such as %
                            ' or _, are not, so they keep their pattern meaning.
                            Campos.AppendFormat(" cli.{0} LIKE '%{1}%' ", EntityName.CommercialName, sqlEscape(ComercialName))
                        End If
                        If Not String.IsNullOrEmpty(RFC) Then
                            If Not String.IsNullOrEmpty(Campos.ToString.Trim) Then
                                Campos.Append(" AND ")
                            End If
                            Campos.AppendFormat(" cli.{0} LIKE '%{1}%' ", EntityName.RFC, sqlEscape(RFC))
                        End If
                        If Not String.IsNullOrEmpty(Code) Then
                            If Not String.IsNullOrEmpty(Campos.ToString.Trim) Then
                                Campos.Append(" AND ")
                            End If
                            ' Code is the only text filter that requires an exact match.
                            Campos.AppendFormat(" cli.{0} = '{1}' ", EntityName.Code, sqlEscape(Code))
                        End If
                        If CoreBusinessId > 0 Then
                            If Not String.IsNullOrEmpty(Campos.ToString.Trim) Then
                                Campos.Append(" AND ")
                            End If
                            ' Integer filters are written inside quotes; for CoreBusinessId 5 the
                            ' text is " cli.<column> = '5' ".
                            Campos.AppendFormat(" cli.{0} = '{1}' ", EntityName.CoreBusinessId, CoreBusinessId)
                        End If
                        If ExecutiveId > 0 Then
                            If Not String.IsNullOrEmpty(Campos.ToString.Trim) Then
                                Campos.Append(" AND ")
                            End If
                            Campos.AppendFormat(" cli.{0} = '{1}' ", EntityName.ExecutiveId, ExecutiveId)
                        End If
                        If MarketSegmentId > 0 Then
                            If Not String.IsNullOrEmpty(Campos.ToString.Trim) Then
                                Campos.Append(" AND ")
                            End If
                            Campos.AppendFormat(" cli.{0} = '{1}' ", EntityName.MarketSegmentId, MarketSegmentId)
                        End If
                        If StatusId > 0 Then
                            If Not String.IsNullOrEmpty(Campos.ToString.Trim) Then
                                Campos.Append(" AND ")
                            End If
                            Campos.AppendFormat(" cli.{0} = '{1}' ", EntityName.StatusId, StatusId)
                        End If
                        If Not String.IsNullOrEmpty(ContactName) Then
                            If Not String.IsNullOrEmpty(Campos.ToString.Trim) Then
                                Campos.Append(" AND ")
                            End If
                            ' Keeps clients that have at least one contact whose "name" contains
                            ' the text and whose id is above 0. For ContactName "Ana" the fragment
                            ' reads " cli.<id> IN (SELECT <client id> FROM <contact table> WHERE
                            ' name LIKE '%Ana%' AND <id> > 0) ".
                            Campos.Append(String.Format(" cli.{0} IN ", EntityName.Id))
                            Campos.Append(String.Format(" (SELECT {0} FROM {1} ", EntityName.ClientId, ContactTableName))
                            Campos.Append(String.Format(" WHERE {0} LIKE '%{1}%' AND {2} > 0) ", "name", sqlEscape(ContactName), EntityName.Id))
                        End If
                        If CountryId > 0 Then
                            If Not String.IsNullOrEmpty(Campos.ToString.Trim) Then
                                Campos.Append(" AND ")
                            End If
                            ' The country filter targets the "Pais2" column, the same column
                            ' GetClient(DataRow) maps to IdPais.
                            Campos.AppendFormat(" cli.{0} = '{1}' ", "Pais2", CountryId)
                        End If
                        If StateId > 0 Then
                            If Not String.IsNullOrEmpty(Campos.ToString.Trim) Then
                                Campos.Append(" AND ")
                            End If
                            Campos.AppendFormat(" cli.{0} = '{1}' ", EntityName.StateId, StateId)
                        End If
                        If Not String.IsNullOrEmpty(Phone) Then
                            If Not String.IsNullOrEmpty(Campos.ToString.Trim) Then
                                Campos.Append(" AND ")
                            End If
                            ' Phone matches anywhere in the client's Telefono column, using the
                            ' fully qualified PROCNASA.Funciones.sqlEscape.
                            Campos.AppendFormat(" cli.{0} LIKE '%{1}%' ", "Telefono", PROCNASA.Funciones.sqlEscape(Phone))
                        End If
                        If CampainId > 0 Then
                            If Not String.IsNullOrEmpty(Campos.ToString.Trim) Then
                                Campos.Append(" AND ")
                            End If
                            ' Keeps clients that appear, through the literal cli_id column, in at
                            ' least one event row of the given campaign with an id above 0.
                            Campos.Append(String.Format(" cli.{0} IN (SELECT {1} FROM {2} ", EntityName.Id, "cli_id", EventTableName))
                            Campos.Append(String.Format(" WHERE {0} = {1} AND {2} > 0) ", EntityName.CampainId, CampainId, EntityName.Id))
                        End If

                        ' The id test and the ORDER BY are appended to the condition text itself,
                        ' so this fragment must stay last in the query. With no filters the final
                        ' clause is "WHERE  cli.<id> > 0 ORDER BY cli.<commercial name> ".
                        If Not String.IsNullOrEmpty(Campos.ToString.Trim) Then
                            Campos.Append(" AND ")
                        End If
                        Campos.Append(String.Format(" cli.{0} > 0 ORDER BY cli.{1} ", EntityName.Id, EntityName.CommercialName))
                        Dim Consulta As New StringBuilder
                        ' DISTINCT applies to the whole select list, not only to the parenthesised
                        ' id, so a client appears once for each distinct combination of the
                        ' selected columns.
                        Consulta.Append(String.Format("SELECT DISTINCT(cli.{0}) AS Id , cli.{1} AS Clave ", EntityName.Id, EntityName.Code))
                        Consulta.Append(String.Format(", cli.{0} ", EntityName.CommercialName))
                        Consulta.Append(String.Format(", cli.{0} , cli.{1} ", EntityName.RFC, EntityName.TagId))
                        Consulta.Append(String.Format(", stt.{0} AS State ", State.NameField))
                        Consulta.Append(String.Format(", cnt.{0} AS Country ", Country.NameField))
                        Consulta.Append(String.Format(", cli.{0} AS ContactName ", "name"))
                        Consulta.Append(String.Format(", cli.{0} AS ContactPhone ", "name"))
                        Consulta.Append(String.Format(" FROM {0} cli ", TableName))
                        ' All joins are LEFT JOINs, so clients without a matching state or country
                        ' are still returned, with State or Country left null.
                        Consulta.Append(String.Format(" LEFT JOIN {0} bus ON bus.Id = cli.{1} ", hed_bus_co, EntityName.CoreBusinessId))
                        Consulta.Append(String.Format(" LEFT JOIN {0} agt ON agt.Id = cli.{1} ", hed_agt_co, EntityName.ExecutiveId))
                        Consulta.Append(String.Format(" LEFT JOIN {0} ms ON ms.{2} = cli.{1} ", hed_ms_co, EntityName.MarketSegmentId, EntityName.Id))
                        Consulta.Append(String.Format(" LEFT JOIN {0} sts ON sts.{2} = cli.{1} ", hed_sts_co, EntityName.StatusId, EntityName.Id))
                        Consulta.Append(String.Format(" LEFT JOIN {0} cnt ON cnt.Id = cli.{1} ", hed_cnt_co, "Pais2"))
                        Consulta.Append(String.Format(" LEFT JOIN {0} stt ON stt.Id = cli.{1} ", hed_stt_co, EntityName.StateId))
                        Consulta.Append(String.Format(" WHERE {0} ", Campos.ToString))
                        ' Executed with SqlHelper and this instance's connection string.
                        ResultDataTable = SqlHelper.ExecuteDatatable(Consulta.ToString, ConnectionString)

                    Else
                        Throw New Exception("Error en tabla a obtener infomación")
                    End If
                Else
                    Throw New Exception("Error en tabla a obtener infomación")
                End If
            Catch ex As Exception
                Dim ex_Msg As String = String.Format("Error al procesar la solicitud. {0}", ex.Message)
                Console.WriteLine(ex_Msg)
                Throw New Exception(ex_Msg)
            End Try
            Return ResultDataTable
        End Function

        ''' <summary>
        ''' Builds a production report for a date range by joining clients to the header table of
        ''' the book identified by FR240010BookId, matching the client code to the header's
        ''' Referencia, and summing detail importe per client and header. A second branch, combined
        ''' with UNION ALL, lists headers whose Referencia matches no client, with Id 0,
        ''' EmpresaPadre 0, empty name and Importe 0. The book ids come from
        ''' CLS_GeneralConfigDAL.GetEntityObject.
        ''' </summary>
        Public Function GetClientTreeProduction(ByVal HotelId As Integer, ByVal InitialDate As Date, ByVal FinalDate As Date) As DataTable
            Dim Sb_Comando As StringBuilder
            Dim hed_par_co As String
            Dim hed_fac_co As String
            Dim ResultDT As DataTable
            Dim ConfigOptions As CLS_GeneralConfigInfo
            Dim hed_fac_det As String

            Try
                Sb_Comando = New StringBuilder
                ConfigOptions = CLS_GeneralConfigDAL.GetEntityObject
                Dim Where As New StringBuilder
                ' With HotelId above 0 the filter "par.empr_padre = HotelId AND" is placed in
                ' front of the date filter and used by both branches.
                If HotelId > 0 Then
                    Where.Append(String.Format(" par.empr_padre = {0} AND ", HotelId))
                End If
                ' Both ends of the range are inclusive and the dates are written as yyyy-MM-dd
                ' text, so only the date part of InitialDate and FinalDate is used.
                Where.Append(String.Format(" (fac.Fecha >= '{0}' AND fac.Fecha <= '{1}') ", Format(InitialDate, "yyyy-MM-dd"), Format(FinalDate, "yyyy-MM-dd")))
                Dim Table_Header As New CLS_MAESTRA With {.ConnectionString = ConnectionString}
                hed_par_co = Table_Header.GetHeaderTableName(BookName)
                ' The header and detail table names come from the configured book id, so the
                ' report follows whichever book the configuration points to.
                hed_fac_co = Table_Header.GetHeaderTableName(ConfigOptions.FR240010BookId)
                hed_fac_det = Table_Header.GetDetailTableName(ConfigOptions.FR240010BookId)
                Sb_Comando.AppendLine("SELECT *")
                Sb_Comando.AppendLine("FROM (")
                Sb_Comando.AppendLine("SELECT")
                Sb_Comando.AppendLine(String.Format(" par.{0} AS Id, par.{1} AS EmpresaPadre, par.{2} AS Codigo", EntityName.Id, EntityName.EmpresaPadre, EntityName.Code))
                ' Amounts are summed and cast to DECIMAL(18,2); header StatusId 225 is shown as
                ' VIGENTE, 226 as CANCELADO, and any other value as an empty string.
                Sb_Comando.AppendLine(String.Format(", par.{0} AS NombreComercial, fac.TipoCambio, fac.Referencia, CAST(SUM(dets.importe) AS DECIMAL(18,2)) AS Importe, (CASE WHEN fac.StatusId = 225 THEN 'VIGENTE' WHEN fac.StatusId = 226 THEN 'CANCELADO' ELSE '' END) AS Estatus", EntityName.CommercialName))
                Sb_Comando.AppendLine(String.Format(" FROM {0} AS par", hed_par_co))
                ' The client filter and date range sit in the INNER JOIN condition, so clients
                ' without a header in range do not appear in the first branch.
                Sb_Comando.AppendLine(String.Format(" INNER JOIN {0} fac ON (par.{1} = fac.Referencia AND {2})", hed_fac_co, EntityName.Code, Where.ToString))
                ' Headers without detail rows still appear; SUM over no matching details gives
                ' NULL, so their Importe is NULL.
                Sb_Comando.AppendLine(String.Format(" LEFT JOIN {0} dets ON (fac.{1} = dets.{1})", hed_fac_det, "fr240010_id"))
                ' The grouping uses the literal cli_id while the select uses EntityName.Id, so
                ' both must name the same column.
                Sb_Comando.AppendLine("GROUP BY par.cli_id")
                Sb_Comando.AppendLine(String.Format(", par.{0}, par.{1}, par.{2}, fac.TipoCambio, fac.Referencia, fac.StatusId", EntityName.EmpresaPadre, EntityName.Code, EntityName.CommercialName))
                Sb_Comando.AppendLine("UNION ALL")
                Sb_Comando.AppendLine("SELECT")
                Sb_Comando.AppendLine(" 0 AS Id, 0 AS EmpresaPadre, fac.Referencia AS Codigo, '' AS NombreComercial, fac.TipoCambio, fac.Referencia, 0 AS Importe, '' AS Estatus")
                Sb_Comando.AppendLine(String.Format(" FROM {0} fac", hed_fac_co))
                Sb_Comando.AppendLine(String.Format(" LEFT JOIN {0} par ON (par.{1} = fac.Referencia)", hed_par_co, EntityName.Code))
                ' In this branch par is NULL for every row, so when HotelId is above 0 the
                ' "par.empr_padre = HotelId" part of the filter cannot be true and the branch
                ' returns no rows; with HotelId 0 it lists every unmatched header in range.
                Sb_Comando.AppendLine(String.Format(" WHERE par.cli_id IS NULL AND {0}", Where.ToString))
                Sb_Comando.AppendLine(") AS T")
                ' Unmatched headers carry EmpresaPadre 0, so they sort before clients whose parent
                ' id is positive.
                Sb_Comando.AppendLine("ORDER BY EmpresaPadre, Codigo, NombreComercial")

                ResultDT = SqlHelper.ExecuteDatatable(Sb_Comando.ToString, ConnectionString)

            Catch ex As Exception
                Dim Er_msg As String = String.Format("Error al obtener la función. {0}", ex.Message)
                Console.WriteLine(Er_msg)
                Throw New Exception(Er_msg)
            End Try
            Return ResultDT
        End Function

        ''' <summary>
        ''' Lists active clients with an id above 0, ordered by commercial name, with code, names,
        ''' RFC, reference and the state's name. Only the team table name is checked: when it cannot
        ''' be resolved the method returns Nothing without throwing. The client, core-business and
        ''' state table names come from Functions.GetHeaderTableName, which receives no connection
        ''' string.
        ''' </summary>
        Public Function GetSimpleTreeReport() As DataTable
            Dim hed_agt_co As String
            Dim ResultDT As DataTable = Nothing
            Dim Sb_Comando As StringBuilder
            Try
                hed_agt_co = New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName(TeamDAL.BookName)
                If Not String.IsNullOrEmpty(hed_agt_co) Then

                    Sb_Comando = New StringBuilder
                    Sb_Comando.AppendLine(String.Format("SELECT cli.{0} AS Id", EntityName.Id))
                    Sb_Comando.AppendLine(String.Format(", cli.{0} AS EmpresaPadre", EntityName.EmpresaPadre))
                    Sb_Comando.AppendLine(String.Format(", cli.{0} AS Codigo", EntityName.Code))
                    Sb_Comando.AppendLine(String.Format(", cli.{0} AS NombreComercial", EntityName.CommercialName))
                    Sb_Comando.AppendLine(String.Format(", cli.{0} AS NombreLegal", ClientFieldName.LegalName))
                    Sb_Comando.AppendLine(String.Format(", cli.{0} AS RFC", EntityName.RFC))
                    Sb_Comando.AppendLine(String.Format(", cli.{0} AS Referencia", EntityName.TagId))
                    ' The column aliased Pais carries the state table's name field, so consumers
                    ' reading Pais get that value.
                    Sb_Comando.AppendLine(String.Format(", sta.{0} AS Pais", State.NameField))
                    Sb_Comando.AppendLine(String.Format(" FROM {0} cli ", Functions.GetHeaderTableName(BookName)))
                    Sb_Comando.AppendLine(String.Format(" LEFT JOIN {0} agt ON agt.{2} = cli.{1} ", hed_agt_co, EntityName.ExecutiveId, ClientTeamReportFieldsName.Employee_Id))
                    Sb_Comando.AppendLine(String.Format(" LEFT JOIN {0} bus ON cli.{1} = bus.{2} ", Functions.GetHeaderTableName(CoreBusinessDAL.BookName), EntityName.CoreBusinessId, EntityName.Id))
                    Sb_Comando.AppendLine(String.Format(" LEFT JOIN {0} sta ON cli.{1} =  sta.{2} ", Functions.GetHeaderTableName(State.BookName), EntityName.StateId, EntityName.Id))
                    ' Only clients whose IsActive column equals 1 are included, the value Insert
                    ' and Update write for an active client.
                    Sb_Comando.AppendLine(String.Format(" WHERE cli.{0} > 0 AND cli.{1} = 1 ORDER BY cli.{2} ", EntityName.Id, EntityName.IsActive, EntityName.CommercialName))
                    ResultDT = SqlHelper.ExecuteDatatable(Sb_Comando.ToString, ConnectionString)

                End If

            Catch ex As Exception
                Dim Er_Msg As String = String.Format("Error al obtener el reporte. {0}", ex.Message)
                Console.WriteLine(Er_Msg)
                Throw New Exception(Er_Msg)
            End Try
            Return ResultDT
        End Function

        ''' <summary>
        ''' Builds an aggregated account report for one hotel up to CloseDate. Checks run in order:
        ''' StatCode1 must be given, the general configuration must have an Id above 0, the
        ''' account-configuration and posting tables must resolve, and StatCode1 must map to a
        ''' FormatoId above 0 for that hotel; each failure throws its own message, wrapped by the
        ''' Catch. The query sums posting amounts per estate row, account, hotel and executive.
        ''' </summary>
        Public Function GetStatisticReport(ByVal CloseDate As Date, ByVal HotelId As Integer, ByVal StatCode1 As String, ByVal StatCode2 As String) As DataTable
            Dim asn_co As String
            Dim hed_est_co As String
            Dim stat2_id As Object
            Dim ConfOptions As CLS_GeneralConfigInfo
            Dim hed_estcta_co As String
            Dim frm_co As String
            Dim stat1_id As Object
            Dim hed_cta_co As String
            Dim par_co As String
            Dim Abonotxt As String
            Dim Cargotxt As String
            Dim Consolidadotxt As String

            Dim ResultDT As DataTable
            Try
                If Not String.IsNullOrEmpty(StatCode1) Then
                    ' The general configuration supplies the book ids of the
                    ' account-configuration, posting and estate tables used below.
                    ConfOptions = CLS_GeneralConfigDAL.GetEntityObject
                    If ConfOptions.Id > 0 Then
                        Dim Table_Header As New CLS_MAESTRA With {.ConnectionString = ConnectionString}
                        hed_cta_co = Table_Header.GetHeaderTableName(ConfOptions.TabConfBookId)
                        asn_co = Table_Header.GetHeaderTableName(ConfOptions.FR240010BookId)
                        hed_est_co = Table_Header.GetHeaderTableName(ConfOptions.Tab_EstBookId)

                        hed_estcta_co = Table_Header.GetHeaderTableName(GuestAccountDAL.BookName)
                        par_co = Table_Header.GetHeaderTableName(BookName)
                        frm_co = Table_Header.GetHeaderTableName(TeamDAL.BookName)

                        If Not String.IsNullOrEmpty(hed_cta_co) AndAlso Not String.IsNullOrEmpty(asn_co) Then
                            ' stat2_id starts at 0 so that, when StatCode2 is empty, the later
                            ' check on it fails and Abonotxt stays empty.
                            stat2_id = 0
                            ' ExecuteScalar yields the FormatoId of the first matching row, or
                            ' Nothing when the code does not exist for that hotel; HotelId is
                            ' written unquoted.
                            stat1_id = SqlHelper.ExecuteScalar(String.Format("SELECT FormatoId FROM {0} WHERE Clave = '{1}' AND EmpresaId = {2}", hed_cta_co, sqlEscape(StatCode1), HotelId), ConnectionString)
                            If Not String.IsNullOrEmpty(StatCode2) Then
                                stat2_id = SqlHelper.ExecuteScalar(String.Format("SELECT FormatoId FROM {0} WHERE Clave = '{1}' AND EmpresaId = {2}", hed_cta_co, sqlEscape(StatCode2), HotelId), ConnectionString)
                            End If
                            ' The id must be non-null, numeric and above 0; a code missing for the
                            ' hotel ends in the "No existe la cuenta estandar 1." exception.
                            If stat1_id IsNot Nothing AndAlso IsNumeric(stat1_id) AndAlso CInt(stat1_id) > 0 Then
                                Cargotxt = String.Format("SUM(CASE WHEN FormatoId = {0} THEN Importe ELSE 0 END)", stat1_id)
                                Abonotxt = String.Empty
                                If stat2_id IsNot Nothing AndAlso IsNumeric(stat2_id) AndAlso CInt(stat2_id) > 0 Then
                                    Abonotxt = String.Format("SUM(CASE WHEN FormatoId = {0} THEN Importe ELSE 0 END)", stat2_id)
                                End If

                                ' A scalar subquery that sums Importe over every row of the
                                ' posting table whose FormatoId equals stat1_id, giving 0 when
                                ' there is none; it is compared with the estate table's Id in the
                                ' join condition below.
                                Consolidadotxt = String.Format("ISNULL((SELECT {1} FROM {0}), 0)", asn_co, Cargotxt)

                                Dim CommandTxt As New StringBuilder
                                CommandTxt.AppendLine(String.Format("SELECT {0}.Nivel6L AS Code, {0}.Id AS Id, {0}.Hotel AS Hotel, {1}.CtaId AS CtaId", hed_est_co, hed_estcta_co))
                                CommandTxt.AppendLine(String.Format(", {0}.Id AS ExecutiveId", frm_co))
                                ' CloseDate is written as yyyy-MM-dd and converted with
                                ' CONVERT(DATE, ...), so every date comparison in the report works
                                ' on whole days.
                                CommandTxt.AppendLine(String.Format(", SUM(CASE WHEN {0}.FechaCierre <= CONVERT(DATE,'{1}') THEN {0}.Importe ELSE 0 END) AS SaldoTotalAnterior", asn_co, Format(CloseDate, "yyyy-MM-dd")))
                                CommandTxt.AppendLine(String.Format(", SUM(CASE WHEN {0}.FechaInput <= CONVERT(DATE,'{1}') THEN {0}.Importe ELSE 0 END) AS SaldoMesAnterior", asn_co, Format(CloseDate, "yyyy-MM-dd")))
                                CommandTxt.AppendLine(String.Format(", SUM(CASE WHEN {0}.FechaInput = CONVERT(DATE,'{1}') THEN {0}.Importe ELSE 0 END) AS Daily", asn_co, Format(CloseDate, "yyyy-MM-dd")))
                                CommandTxt.AppendLine(String.Format(", SUM(CASE WHEN {0}.FechaInput <= CONVERT(DATE,'{1}') THEN {0}.Importe ELSE 0 END) AS Cumulate", asn_co, Format(CloseDate, "yyyy-MM-dd")))
                                CommandTxt.AppendLine(String.Format(", SUM(CASE WHEN {0}.FechaMvto = CONVERT(DATE,'{1}') THEN {0}.Importe ELSE 0 END) AS SaldoDiario", asn_co, Format(CloseDate, "yyyy-MM-dd")))
                                ' Positive and negative amounts are split: postings of 100 and -40
                                ' give Cargos 100, Abonos -40 and Consolidado 60.
                                CommandTxt.AppendLine(String.Format(", SUM(CASE WHEN {0}.Importe > 0 THEN {0}.Importe ELSE 0 END) AS Cargos", asn_co))
                                CommandTxt.AppendLine(String.Format(", SUM(CASE WHEN {0}.Importe < 0 THEN {0}.Importe ELSE 0 END) AS Abonos", asn_co))
                                CommandTxt.AppendLine(String.Format(", SUM({0}.Importe) AS Consolidado", asn_co))
                                ' Presupuesto is the largest single Importe in the group, 0 when
                                ' the group has none.
                                CommandTxt.AppendLine(String.Format(", ISNULL(MAX({0}.Importe), 0) AS Presupuesto", asn_co))
                                CommandTxt.AppendLine(String.Format(", MAX({0}.Referencia) AS CtaContable", asn_co))
                                CommandTxt.AppendLine(String.Format(" FROM {0}", asn_co))
                                CommandTxt.AppendLine(String.Format(" LEFT JOIN {0}", hed_est_co))
                                CommandTxt.AppendLine(String.Format(" ON ({0}.Id <> {1} AND {0}.IdHotel = {2})", hed_est_co, Consolidadotxt, HotelId))
                                CommandTxt.AppendLine(String.Format(" LEFT JOIN {0}", hed_estcta_co))
                                CommandTxt.AppendLine(String.Format(" ON ({0}.Referencia = {1}.Referencia)", asn_co, hed_estcta_co))
                                ' Clients are joined on cli_id equal to the estate row's IdHotel,
                                ' and executives through the client's ejecutivo column.
                                CommandTxt.AppendLine(String.Format(" LEFT JOIN {0} ON ({0}.cli_id = ", par_co))
                                CommandTxt.AppendLine(String.Format("{0}.IdHotel)", hed_est_co))
                                CommandTxt.AppendLine(String.Format(" LEFT JOIN {0}", frm_co))
                                CommandTxt.AppendLine(String.Format(" ON ({0}.Id = ", frm_co))
                                CommandTxt.AppendLine(String.Format("{0}.ejecutivo)", par_co))
                                CommandTxt.AppendLine(" WHERE 1 = 1")
                                ' Only postings dated on or before CloseDate by FechaMvto and
                                ' belonging to the given HotelId are aggregated.
                                CommandTxt.AppendLine(String.Format(" AND {0}.FechaMvto <= CONVERT(DATE,'{1}')", asn_co, Format(CloseDate, "yyyy-MM-dd")))
                                CommandTxt.AppendLine(String.Format(" AND {0}.EmpresaId = {1}", asn_co, HotelId))
                                ' The grouping includes the estate row, hotel, executive and
                                ' account, so each combination produces one result row.
                                CommandTxt.AppendLine(String.Format(" GROUP BY {0}.Nivel6L, {0}.Id, {0}.Hotel, {0}.IdHotel, {1}.Id, {2}.CtaId", hed_est_co, frm_co, hed_estcta_co))

                                ResultDT = SqlHelper.ExecuteDatatable(CommandTxt.ToString, ConnectionString)
                            Else
                                Throw New Exception("No existe la cuenta estandar 1.")
                            End If
                        Else
                            Throw New Exception("No existe configurada la tabla de 'Nueva Póliza (Asnset)'. Verifique el reloj")
                        End If
                    Else
                        Throw New Exception("No hay opciones de configuración establecidas. Verifique")
                    End If

                Else
                    Throw New Exception("No esta establecida la cuenta estándar 01.")
                End If

            Catch ex As Exception
                Dim Msg As String = String.Format("Error al generar el reporte. {0}", ex.Message)
                Console.WriteLine(Msg)
                Throw New Exception(Msg)
            End Try
            Return ResultDT
        End Function
        ''' <summary>
        ''' Shared, so it does not use an instance ConnectionString; both the table lookup and the
        ''' query read the global SystemConnectionString, and a missing CONFIG makes the call fail
        ''' with the wrapped error message. Returns every column of clients flagged with sincuenta =
        ''' 1 and tieneasientos = 1. The table name is not checked for emptiness before being
        ''' concatenated into the query.
        ''' </summary>
        Public Shared Function cxc_ObtenClientesSinCuenta() As DataTable
            Dim ResultDT As DataTable = Nothing
            Dim hed_cli_co As String
            Try
                hed_cli_co = New CLS_MAESTRA With {.ConnectionString = PROCNASA.[GLOBAL].CONFIG.SystemConnectionString}.GetHeaderTableName(BookName)
                ResultDT = SqlHelper.ExecuteDatatable("SELECT [cli].* FROM " & hed_cli_co & " cli WHERE cli.sincuenta = 1 AND cli.tieneasientos = 1", PROCNASA.[GLOBAL].CONFIG.SystemConnectionString)
            Catch ex As Exception
                Dim Errmsg As String = String.Format("GetNoAccountClientError. {0}", ex.Message)
                Console.WriteLine(Errmsg)
                Throw New Exception(Errmsg)
            End Try
            Return ResultDT
        End Function

        ''' <summary>
        ''' Looks up a client that matches both the RFC, compared exactly after sqlEscape, and the
        ''' cli_id, so an RFC paired with another client's id finds nothing. Not-found and
        ''' missing-table cases behave as in the other GetClient overloads: the first throws a
        ''' wrapped exception, the second shows a message box and returns Nothing.
        ''' </summary>
        Public Function GetClient(ByVal RFC As String, ID As Integer) As CLS_ClientInfo
            Dim ActualTableName As String
            Dim Client_DT As DataTable
            Dim Client_Obj As CLS_ClientInfo = Nothing
            Try
                ActualTableName = New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName(BookName)
                If Not String.IsNullOrEmpty(ActualTableName) Then
                    ' With RFC "R1" and ID 42 the WHERE clause reads "<rfc column> = 'R1' AND
                    ' cli_id = 42".
                    Client_DT = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {1} = '{2}' AND cli_id = {3}", ActualTableName, ClientFieldName.RFC, sqlEscape(RFC), ID), ConnectionString)
                    If Client_DT IsNot Nothing AndAlso Client_DT.Rows.Count > 0 Then
                        Client_Obj = GetClient(Client_DT.Rows(0))
                    Else
                        Throw New Exception(String.Format("No se encontró el cliente en sistema."))
                    End If
                Else
                    MessageBox.Show(String.Format("{0} no esta definido en el reloj", BookName))
                End If
            Catch ex As Exception
                Dim Msg As String = String.Format("Error al obtener el cliente. {0}", ex.Message)
                Console.WriteLine(Msg)
                Throw New Exception(Msg)
            End Try
            Return Client_Obj
        End Function
    End Class
End Namespace
