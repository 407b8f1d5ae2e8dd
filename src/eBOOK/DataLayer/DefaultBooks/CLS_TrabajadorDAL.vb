' Reads and writes worker records kept in the "eTrabajador" book and builds report tables from
' them by formatting SQL text and running it against SQL Server. Most table names are looked up at
' run time: methods ask CLS_MAESTRA or Functions.GetHeaderTableName for a book's header table and
' format that name into the query, and only GetClientsByClave uses a literal table name.
' GetTrabajador and FindBy turn result rows into CLS_ClientInfo objects through GetClient, while
' Insert and Update flatten an object into a CLS_FieldValues list for the book helpers in
' Functions. Every query runs on the ConnectionString property, which the constructor fills from
' the global configuration when one is present. Each data method catches any exception, prints a
' message to the console and throws a new Exception whose text is a Spanish prefix followed by the
' original message.
Option Strict Off

Imports System.Text
Imports System.Windows.Forms

Imports LORVAVEX.PROCNASA.Constantes
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common
Imports LORVAVEX.MINETRA.CoreFoundation.Front.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Front.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.ModFunciones

Namespace eBOOK.DataLayer.DefaultBooks
''' <summary>
''' Holds no state apart from the connection string, so one instance can serve many calls in any
''' order, as long as ConnectionString is set before the first query.
''' </summary>
Public Class CLS_TrabajadorDAL

#Region "Properties names con los nombres de los libros"

    ''' <summary>
    ''' Book key passed to GetHeaderTableName and to the Functions insert and update helpers to find
    ''' the physical header table. UpdateTrabajadorTree also uses it as the column prefix
    ''' "eTrabajador.Id" when it reads its input rows.
    ''' </summary>
    Public Const BookName As String = "eTrabajador"

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Copies the system connection string only when the global configuration object exists and
    ''' holds a non-empty value. Otherwise ConnectionString stays Nothing, and the caller must
    ''' assign it before calling any method that queries.
    ''' </summary>
    Public Sub New()
        ' AndAlso short-circuits, so SystemConnectionString is never read when CONFIG is Nothing.
        If (Not [GLOBAL].CONFIG Is Nothing) AndAlso _
           (Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString)) Then
            Me.ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
        End If
    End Sub

#End Region

#Region "Propiedades"

    Private _connection_string As String
    ''' <summary>
    ''' Every method in this class reads this value. It can be changed between calls to point the
    ''' same instance at another database.
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            Return _connection_string
        End Get
        Set(ByVal value As String)
            _connection_string = value
        End Set
    End Property

#End Region

#Region "DataAccess Methods"

    ''' <summary>
    ''' Resolves the book's header table, selects the single row whose Id matches, and maps the
    ''' first returned row through GetClient. A missing row raises an exception that the Catch below
    ''' rewraps. When the book has no header table configured, a message box is shown and the
    ''' function ends without a Return, so by VB rules the caller receives Nothing rather than an
    ''' exception.
    ''' </summary>
    Public Function GetTrabajador(ByVal Id As Long) As eBook.EntityObjects.DefaultBooks.CLS_ClientInfo
        Try
            Dim HeaderTable As String
            ' A fresh CLS_MAESTRA is built for each call and given this instance's connection
            ' string, so the lookup reads the same database the query will use.
            HeaderTable = (New CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}).GetHeaderTableName(CLS_TrabajadorDAL.BookName)
            If Not String.IsNullOrEmpty(HeaderTable) Then
                Dim dt As DataTable
                ' The header table name is placed both after FROM and as the column qualifier, and
                ' the Long Id is formatted straight into the text. For table T and Id 42 the query
                ' is "SELECT * FROM T WHERE T.Id=42".
                dt = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {0}.Id={1}", HeaderTable, Id), Me.ConnectionString)
                ' Only the first row is used. If several rows share the Id, the rest are ignored.
                If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                    Return Me.GetClient(dt.Rows(0))
                Else
                    ' This exception is raised inside the Try, so the caller sees it rewrapped:
                    ' "No fue posible obtener la informacion del trabajador No se obtuvo la
                    ' información del trabajador".
                    Throw New Exception("No se obtuvo la información del trabajador")
                End If
            Else
                ' A WinForms dialog is shown from the data layer, and the call blocks until the
                ' user closes it. Execution then leaves the If without a Return value.
                MessageBox.Show(String.Format("No se configuro el libro {0}", CLS_TrabajadorDAL.BookName))
            End If
        Catch ex As Exception
            ' This rewrap pattern repeats in every method. Only the message text is carried
            ' forward, so callers can't catch a specific exception type. Nested calls stack their
            ' prefixes, as when GetClient fails inside FindBy.
            Dim msg As String
            msg = String.Format("No fue posible obtener la informacion del trabajador {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

    ''' <summary>
    ''' Maps one DataRow onto a new CLS_ClientInfo. The row must contain every column named below,
    ''' because indexing a missing column throws; GetClientsByClave selects exactly this set of
    ''' columns. A Nothing row raises an exception, which the Catch rewraps with the "decargar"
    ''' prefix.
    ''' </summary>
    Public Function GetClient(ByVal Row As DataRow) As eBook.EntityObjects.DefaultBooks.CLS_ClientInfo
        Try
            If Not Row Is Nothing Then
                Dim objClient As New eBook.EntityObjects.DefaultBooks.CLS_ClientInfo
                With objClient
                    ' Text columns go through ToString().Trim(). A DBNull becomes an empty string
                    ' instead of throwing, so these assignments need no IsDBNull check.
                    .Calle = Row("Calle").ToString().Trim()
                    .Clave = Row("Clave").ToString().Trim()
                    ' CodigoPostal is copied with CStr and is not trimmed, unlike the other text
                    ' columns. When the column is DBNull the property keeps whatever value a new
                    ' CLS_ClientInfo starts with.
                    If Not IsDBNull(Row("CodigoPostal")) Then .CodigoPostal = CStr(Row("CodigoPostal"))
                    .Colonia = Row("Colonia").ToString().Trim()
                    ' Numeric columns are assigned only when they aren't DBNull, so a null in the
                    ' database leaves the object's initial value in place rather than zero. CType
                    ' throws if the stored value can't convert to Integer, and the Catch reports
                    ' that failure.
                    If Not IsDBNull(Row("CoreBusinessId")) Then .CoreBusinessId = CType(Row("CoreBusinessId"), Integer)
                    .Email = Row("Email").ToString().Trim()
                    .Estado = Row("Estado").ToString().Trim()
                    If Not IsDBNull(Row("ExecutiveId")) Then .ExecutiveId = CType(Row("ExecutiveId"), Integer)
                    If Not IsDBNull(Row("FatherId")) Then .EmpresaPadre = CType(Row("FatherId"), Integer)
                    If Not IsDBNull(Row("Id")) Then .Id = CType(Row("Id"), Integer)
                    If Not IsDBNull(Row("IdEstado")) Then .IdEstado = CType(Row("IdEstado"), Integer)
                    ' With Option Strict Off, Row("IsActive") = 1 is resolved by late binding.
                    ' IsActive becomes True only when the stored value equals 1. Any other value,
                    ' including 0, -2 or null, leaves the property as it started.
                    If Not IsDBNull(Row("IsActive")) AndAlso Row("IsActive") = 1 Then .IsActive = True
                    .Localidad = Row("Localidad").ToString().Trim()
                    If Not IsDBNull(Row("MarketSegmentId")) Then .MarketSegmentId = CType(Row("MarketSegmentId"), Integer)
                    .Municipio = Row("Municipio").ToString().Trim()
                    .NoExterior = Row("NoExterior").ToString().Trim()
                    .NoInterior = Row("NoInterior").ToString().Trim()
                    .NombreComercial = Row("NombreComercial").ToString().Trim()
                    .Pais = Row("Pais").ToString().Trim()
                    .RazonSocial = Row("RazonSocial").ToString().Trim()
                    .Referencia = Row("Referencia").ToString().Trim()
                    .RFC = Row("RFC").ToString().Trim()
                    ' The stored number is cast straight to the eRFCType enum. A number with no
                    ' matching member still converts, and yields an enum value with no name.
                    If Not IsDBNull(Row("RFCType")) Then .RFCType = CType(Row("RFCType"), eBook.EntityObjects.DefaultBooks.CLS_ClientInfo.eRFCType)
                    If Not IsDBNull(Row("StatusId")) Then .StatusId = CType(Row("StatusId"), Integer)
                    .Web = Row("Web").ToString().Trim()
                    .Observaciones = Row("Observaciones").ToString().Trim()
                    ' The CreditDays column fills DiasCredito; the database column and the
                    ' property have different names.
                    If Not IsDBNull(Row("CreditDays")) Then .DiasCredito = CType(Row("CreditDays"), Integer)
                End With
                Return objClient
            Else
                Throw New Exception("El objeto Datarow no puede ser nulo")
            End If
        Catch ex As Exception
            Dim msg As String
            msg = String.Format("No fue posible decargar el trabajador desde el Datarow {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

    ''' <summary>
    ''' Flattens the client into name, value and type triples, in this order, and lets
    ''' Functions.InsertinBook write them to the eTrabajador book; its Integer result is returned
    ''' unchanged. Id is not in the list, so the stored row's Id doesn't come from this object. A
    ''' Nothing client raises an exception that the Catch rewraps.
    ''' </summary>
    Public Function Insert(ByVal Client As eBook.EntityObjects.DefaultBooks.CLS_ClientInfo) As Integer
        Try
            If Not Client Is Nothing Then
                Dim lstFldVal As List(Of CLS_FieldValues)
                Dim objClient As eBook.EntityObjects.DefaultBooks.CLS_ClientInfo
                lstFldVal = New List(Of CLS_FieldValues)

                ' objClient is only another reference to the same object; no copy is made.
                objClient = Client
                With lstFldVal
                    .Add(New CLS_FieldValues("Calle", objClient.Calle, ModEnums.FieldType.Texto))
                    .Add(New CLS_FieldValues("Clave", objClient.Clave, ModEnums.FieldType.Texto))
                    ' CodigoPostal is already a String and is passed as is, but it is typed
                    ' Numero, so the book helper treats it as a number rather than as quoted text.
                    .Add(New CLS_FieldValues("CodigoPostal", objClient.CodigoPostal, ModEnums.FieldType.Numero))
                    .Add(New CLS_FieldValues("Colonia", objClient.Colonia, ModEnums.FieldType.Texto))
                    ' Integer properties are converted with CStr because CLS_FieldValues takes the
                    ' value as a string; the FieldType tells the helper how to write it.
                    .Add(New CLS_FieldValues("CoreBusinessId", CStr(objClient.CoreBusinessId), ModEnums.FieldType.Numero))
                    .Add(New CLS_FieldValues("Email", objClient.Email, ModEnums.FieldType.Texto))
                    .Add(New CLS_FieldValues("Estado", objClient.Estado, ModEnums.FieldType.Texto))
                    .Add(New CLS_FieldValues("ExecutiveId", CStr(objClient.ExecutiveId), ModEnums.FieldType.Numero))
                    .Add(New CLS_FieldValues("FatherId", CStr(objClient.EmpresaPadre), ModEnums.FieldType.Numero))
                    ' The Boolean is stored as 1 or 0, matching the test GetClient applies when it
                    ' reads IsActive back. IIf returns Object, and CStr turns it into "1" or "0".
                    .Add(New CLS_FieldValues("IsActive", CStr(IIf(objClient.IsActive, 1, 0)), ModEnums.FieldType.Numero))
                    .Add(New CLS_FieldValues("Localidad", objClient.Localidad, ModEnums.FieldType.Texto))
                    .Add(New CLS_FieldValues("MarketSegmentId", CStr(objClient.MarketSegmentId), ModEnums.FieldType.Numero))
                    .Add(New CLS_FieldValues("Municipio", objClient.Municipio, ModEnums.FieldType.Texto))
                    .Add(New CLS_FieldValues("NoExterior", objClient.NoExterior, ModEnums.FieldType.Texto))
                    .Add(New CLS_FieldValues("NoInterior", objClient.NoInterior, ModEnums.FieldType.Texto))
                    .Add(New CLS_FieldValues("NombreComercial", objClient.NombreComercial, ModEnums.FieldType.Texto))
                    .Add(New CLS_FieldValues("Pais", objClient.Pais, ModEnums.FieldType.Texto))
                    .Add(New CLS_FieldValues("RazonSocial", objClient.RazonSocial, ModEnums.FieldType.Texto))
                    .Add(New CLS_FieldValues("Referencia", objClient.Referencia, ModEnums.FieldType.Texto))
                    .Add(New CLS_FieldValues("RFC", objClient.RFC, ModEnums.FieldType.Texto))
                    ' CStr on the enum gives its underlying number as text, so RFCType is written
                    ' as a number, the same form GetClient casts back from.
                    .Add(New CLS_FieldValues("RFCType", CStr(objClient.RFCType), ModEnums.FieldType.Numero))
                    .Add(New CLS_FieldValues("StatusId", CStr(objClient.StatusId), ModEnums.FieldType.Numero))
                    .Add(New CLS_FieldValues("Web", objClient.Web, ModEnums.FieldType.Texto))
                    .Add(New CLS_FieldValues("Observaciones", objClient.Observaciones, ModEnums.FieldType.Texto))
                    .Add(New CLS_FieldValues("IdEstado", CStr(objClient.IdEstado), ModEnums.FieldType.Numero))
                End With
                ' The Nothing argument goes to InsertinBook's third parameter. This method passes
                ' no value there, and Update does the same with UpdateinBook.
                Return Functions.InsertinBook(CLS_TrabajadorDAL.BookName, lstFldVal, Nothing, ConnectionString)
            Else
                Throw New Exception("El objeto ClientInfo no puede ser nulo")
            End If
        Catch ex As Exception
            Dim msg As String
            msg = String.Format("No fue posible guardar el trabajador {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

    ''' <summary>
    ''' Builds the same field list as Insert with Id added first, then asks Functions.UpdateinBook
    ''' to rewrite the row keyed by that Id. Its Integer result is returned. A Nothing client raises
    ''' the "no puede ser nulo" exception, which the Catch rewraps.
    ''' </summary>
    Public Function Update(ByVal Client As eBook.EntityObjects.DefaultBooks.CLS_ClientInfo) As Integer
        Try
            If Not Client Is Nothing Then
                Dim objClient As eBook.EntityObjects.DefaultBooks.CLS_ClientInfo
                objClient = Client
                Dim lstFldVal As New List(Of CLS_FieldValues)
                ' objClient and objItem both refer to Client. The list is filled from objItem and
                ' the key is taken from objClient, so both read the same values.
                Dim objItem As eBook.EntityObjects.DefaultBooks.CLS_ClientInfo = Client
                With lstFldVal
                    ' Id is sent both as a field and, below, as the row key. Change them together,
                    ' or the helper would get a key that disagrees with the Id field.
                    .Add(New CLS_FieldValues("Id", CStr(objItem.Id), ModEnums.FieldType.Numero))
                    .Add(New CLS_FieldValues("Calle", objItem.Calle, ModEnums.FieldType.Texto))
                    .Add(New CLS_FieldValues("Clave", objItem.Clave, ModEnums.FieldType.Texto))
                    .Add(New CLS_FieldValues("CodigoPostal", objItem.CodigoPostal, ModEnums.FieldType.Numero))
                    .Add(New CLS_FieldValues("Colonia", objItem.Colonia, ModEnums.FieldType.Texto))
                    .Add(New CLS_FieldValues("CoreBusinessId", CStr(objItem.CoreBusinessId), ModEnums.FieldType.Numero))
                    .Add(New CLS_FieldValues("Email", objItem.Email, ModEnums.FieldType.Texto))
                    .Add(New CLS_FieldValues("Estado", objItem.Estado, ModEnums.FieldType.Texto))
                    .Add(New CLS_FieldValues("ExecutiveId", CStr(objItem.ExecutiveId), ModEnums.FieldType.Numero))
                    .Add(New CLS_FieldValues("FatherId", CStr(objItem.EmpresaPadre), ModEnums.FieldType.Numero))
                    .Add(New CLS_FieldValues("IsActive", CStr(IIf(objItem.IsActive, 1, 0)), ModEnums.FieldType.Numero))
                    .Add(New CLS_FieldValues("Localidad", objItem.Localidad, ModEnums.FieldType.Texto))
                    .Add(New CLS_FieldValues("MarketSegmentId", CStr(objItem.MarketSegmentId), ModEnums.FieldType.Numero))
                    .Add(New CLS_FieldValues("Municipio", objItem.Municipio, ModEnums.FieldType.Texto))
                    .Add(New CLS_FieldValues("NoExterior", objItem.NoExterior, ModEnums.FieldType.Texto))
                    .Add(New CLS_FieldValues("NoInterior", objItem.NoInterior, ModEnums.FieldType.Texto))
                    .Add(New CLS_FieldValues("NombreComercial", objItem.NombreComercial, ModEnums.FieldType.Texto))
                    .Add(New CLS_FieldValues("Pais", objItem.Pais, ModEnums.FieldType.Texto))
                    .Add(New CLS_FieldValues("RazonSocial", objItem.RazonSocial, ModEnums.FieldType.Texto))
                    .Add(New CLS_FieldValues("Referencia", objItem.Referencia, ModEnums.FieldType.Texto))
                    .Add(New CLS_FieldValues("RFC", objItem.RFC, ModEnums.FieldType.Texto))
                    .Add(New CLS_FieldValues("RFCType", CStr(objItem.RFCType), ModEnums.FieldType.Numero))
                    .Add(New CLS_FieldValues("StatusId", CStr(objItem.StatusId), ModEnums.FieldType.Numero))
                    .Add(New CLS_FieldValues("Web", objItem.Web, ModEnums.FieldType.Texto))
                    .Add(New CLS_FieldValues("Observaciones", objItem.Observaciones, ModEnums.FieldType.Texto))
                    .Add(New CLS_FieldValues("IdEstado", CStr(objItem.IdEstado), ModEnums.FieldType.Numero))
                End With
                ' CLng widens the Integer Id to the Long key parameter of UpdateinBook.
                Return Functions.UpdateinBook(CLS_TrabajadorDAL.BookName, lstFldVal, Nothing, CLng(objClient.Id), ConnectionString)
            Else
                Throw New Exception("El objeto ClientInfo no puede ser nulo")
            End If
        Catch ex As Exception
            Dim msg As String
            msg = String.Format("No fue posible actualizar el trabajador {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

    ''' <summary>
    ''' Searches by example. Any property of Client that differs from the one on a newly constructed
    ''' CLS_ClientInfo becomes an AND condition, and all results are mapped through GetClient and
    ''' ordered by NombreComercial. When the query returns no rows, the inner If ends without a
    ''' Return, so the caller gets Nothing rather than an empty list. A Nothing filter or an
    ''' unconfigured book raises an exception that the Catch rewraps.
    ''' </summary>
    Public Function FindBy(ByVal Client As eBook.EntityObjects.DefaultBooks.CLS_ClientInfo) As List(Of eBook.EntityObjects.DefaultBooks.CLS_ClientInfo)
        Try
            If Not Client Is Nothing Then

                Dim HeaderTable As String
                ' The header table is looked up the same way as in GetTrabajador. Here an empty
                ' name throws instead of showing a message box.
                HeaderTable = (New CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}).GetHeaderTableName(CLS_TrabajadorDAL.BookName)
                If Not String.IsNullOrEmpty(HeaderTable) Then

                    Dim sqlWhere As New StringBuilder
                    With sqlWhere
                        Dim objFilter = Client
                        ' objItem is a baseline, not a record. Its values stand for "no filter".
                        ' Changing CLS_ClientInfo's initial values changes which properties count
                        ' as filters here.
                        Dim objItem = New eBook.EntityObjects.DefaultBooks.CLS_ClientInfo
                        ' Text is compared trimmed and upper-cased only to decide whether the
                        ' filter is set. The condition itself uses the untrimmed value, escaped
                        ' through ModFunciones.sqlEscape, and is an exact match rather than LIKE.
                        ' Both the filter's and the baseline's string must be non-Nothing, or Trim
                        ' throws and the Catch reports it.
                        If objFilter.Calle.Trim.ToUpper() <> objItem.Calle.Trim.ToUpper() Then
                            ' " AND " is added only once something is already in the builder, so
                            ' the first condition has no leading connector. Every block below
                            ' repeats this test.
                            If sqlWhere.ToString().Trim() <> String.Empty Then .Append(" AND ")
                            .AppendFormat("{0}='{1}'", "Calle", ModFunciones.sqlEscape(objFilter.Calle))
                        End If
                        If objFilter.Clave.Trim.ToUpper() <> objItem.Clave.Trim.ToUpper() Then
                            If sqlWhere.ToString().Trim() <> String.Empty Then .Append(" AND ")
                            .AppendFormat("{0}='{1}'", "Clave", ModFunciones.sqlEscape(objFilter.Clave))
                        End If
                        ' CodigoPostal is compared directly, without Trim or ToUpper, so a change
                        ' in case or in surrounding spaces counts as a filter.
                        If objFilter.CodigoPostal <> objItem.CodigoPostal Then
                            If sqlWhere.ToString().Trim() <> String.Empty Then .Append(" AND ")
                            .AppendFormat("{0}='{1}'", "CodigoPostal", ModFunciones.sqlEscape(objFilter.CodigoPostal))
                        End If
                        If objFilter.Colonia.Trim.ToUpper() <> objItem.Colonia.Trim.ToUpper() Then
                            If sqlWhere.ToString().Trim() <> String.Empty Then .Append(" AND ")
                            .AppendFormat("{0}='{1}'", "Colonia", ModFunciones.sqlEscape(objFilter.Colonia))
                        End If
                        If objFilter.EmpresaPadre <> objItem.EmpresaPadre Then
                            If sqlWhere.ToString().Trim() <> String.Empty Then .Append(" AND ")
                            ' FatherId is written without quotes. IdEstado, CoreBusinessId,
                            ' ExecutiveId and MarketSegmentId below are written inside quotes and
                            ' rely on SQL Server converting the text when it compares with the
                            ' column.
                            .AppendFormat("{0}={1}", "FatherId", objFilter.EmpresaPadre)
                        End If
                        If objFilter.Estado.Trim.ToUpper() <> objItem.Estado.Trim.ToUpper() Then
                            If sqlWhere.ToString().Trim() <> String.Empty Then .Append(" AND ")
                            .AppendFormat("{0}='{1}'", "Estado", ModFunciones.sqlEscape(objFilter.Estado))
                        End If
                        If objFilter.Id <> objItem.Id Then
                            If sqlWhere.ToString().Trim() <> String.Empty Then .Append(" AND ")
                            ' Id is written without quotes. A filter with only Id set and the
                            ' other values left as they started produces "Id=42 AND Id<>-1".
                            .AppendFormat("Id={0}", objFilter.Id)
                        End If
                        If objFilter.IdEstado <> objItem.IdEstado Then
                            If sqlWhere.ToString().Trim() <> String.Empty Then .Append(" AND ")
                            .AppendFormat("{0}='{1}'", "IdEstado", objFilter.IdEstado)
                        End If
                        If objFilter.Localidad.Trim.ToUpper() <> objItem.Localidad.Trim.ToUpper() Then
                            If sqlWhere.ToString().Trim() <> String.Empty Then .Append(" AND ")
                            .AppendFormat("{0}='{1}'", "Localidad", ModFunciones.sqlEscape(objFilter.Localidad))
                        End If
                        If objFilter.Municipio.Trim.ToUpper() <> objItem.Municipio.Trim.ToUpper() Then
                            If sqlWhere.ToString().Trim() <> String.Empty Then .Append(" AND ")
                            .AppendFormat("{0}='{1}'", "Municipio", ModFunciones.sqlEscape(objFilter.Municipio))
                        End If
                        If objFilter.NoExterior.Trim.ToUpper() <> objItem.NoExterior.Trim.ToUpper() Then
                            If sqlWhere.ToString().Trim() <> String.Empty Then .Append(" AND ")
                            .AppendFormat("{0}='{1}'", "NoExterior", ModFunciones.sqlEscape(objFilter.NoExterior))
                        End If
                        If objFilter.NoInterior.Trim.ToUpper() <> objItem.NoInterior.Trim.ToUpper() Then
                            If sqlWhere.ToString().Trim() <> String.Empty Then .Append(" AND ")
                            .AppendFormat("{0}='{1}'", "NoInterior", ModFunciones.sqlEscape(objFilter.NoInterior))
                        End If
                        If objFilter.NombreComercial.Trim.ToUpper() <> objItem.NombreComercial.Trim.ToUpper() Then
                            If sqlWhere.ToString().Trim() <> String.Empty Then .Append(" AND ")
                            .AppendFormat("{0}='{1}'", "NombreComercial", ModFunciones.sqlEscape(objFilter.NombreComercial))
                        End If
                        If objFilter.Pais.Trim.ToUpper() <> objItem.Pais.Trim.ToUpper() Then
                            If sqlWhere.ToString().Trim() <> String.Empty Then .Append(" AND ")
                            .AppendFormat("{0}='{1}'", "Pais", ModFunciones.sqlEscape(objFilter.Pais))
                        End If
                        If objFilter.RazonSocial.Trim.ToUpper() <> objItem.RazonSocial.Trim.ToUpper() Then
                            If sqlWhere.ToString().Trim() <> String.Empty Then .Append(" AND ")
                            .AppendFormat("{0}='{1}'", "RazonSocial", ModFunciones.sqlEscape(objFilter.RazonSocial))
                        End If
                        If objFilter.Referencia.Trim.ToUpper() <> objItem.Referencia.Trim.ToUpper() Then
                            If sqlWhere.ToString().Trim() <> String.Empty Then .Append(" AND ")
                            .AppendFormat("{0}='{1}'", "Referencia", ModFunciones.sqlEscape(objFilter.Referencia))
                        End If
                        If objFilter.RFC.Trim.ToUpper() <> objItem.RFC.Trim.ToUpper() Then
                            If sqlWhere.ToString().Trim() <> String.Empty Then .Append(" AND ")
                            .AppendFormat("{0}='{1}'", "RFC", ModFunciones.sqlEscape(objFilter.RFC))
                        End If
                        If objFilter.RFCType <> objItem.RFCType Then
                            If sqlWhere.ToString().Trim() <> String.Empty Then .Append(" AND ")
                            .AppendFormat("{0}={1}", "RFCType", objFilter.RFCType)
                        End If
                        If objFilter.StatusId <> objItem.StatusId Then
                            If sqlWhere.ToString().Trim() <> String.Empty Then .Append(" AND ")
                            .AppendFormat("{0}={1}", "StatusId", objFilter.StatusId)
                        End If
                        If objFilter.Web.Trim.ToUpper() <> objItem.Web.Trim.ToUpper() Then
                            If sqlWhere.ToString().Trim() <> String.Empty Then .Append(" AND ")
                            .AppendFormat("{0}='{1}'", "Web", ModFunciones.sqlEscape(objFilter.Web))
                        End If
                        If objFilter.CoreBusinessId <> objItem.CoreBusinessId Then
                            If sqlWhere.ToString().Trim() <> String.Empty Then .Append(" AND ")
                            .AppendFormat("{0}='{1}'", "CoreBusinessId", objFilter.CoreBusinessId)
                        End If
                        If objFilter.ExecutiveId <> objItem.ExecutiveId Then
                            If sqlWhere.ToString().Trim() <> String.Empty Then .Append(" AND ")
                            .AppendFormat("{0}='{1}'", "ExecutiveId", objFilter.ExecutiveId)
                        End If
                        If objFilter.MarketSegmentId <> objItem.MarketSegmentId Then
                            If sqlWhere.ToString().Trim() <> String.Empty Then .Append(" AND ")
                            .AppendFormat("{0}='{1}'", "MarketSegmentId", objFilter.MarketSegmentId)
                        End If
                        If objFilter.Email.Trim.ToUpper() <> objItem.Email.Trim.ToUpper() Then
                            If sqlWhere.ToString().Trim() <> String.Empty Then .Append(" AND ")
                            .AppendFormat("{0}='{1}'", "Email", ModFunciones.sqlEscape(objFilter.Email))
                        End If
                        ' Id<>-1 is always appended. The WHERE clause is therefore never empty,
                        ' even when no property differs from the baseline, and a filter matching
                        ' only Pais and RFC reads "Pais='MX' AND RFC='ABC' AND Id<>-1".
                        If sqlWhere.ToString().Trim() <> String.Empty Then .Append(" AND ")
                        .Append("Id<>-1")
                    End With
                    Dim dt As DataTable
                    ' This query runs through SQLDisconectedSchema.ExecuteDatatable instead of
                    ' SqlHelper. The header table name qualifies the ORDER BY column, for example
                    ' "ORDER BY T.NombreComercial".
                    dt = CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {1} ORDER BY {0}.{2}", HeaderTable, sqlWhere.ToString(), "NombreComercial"), ConnectionString)
                    If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                        Dim pListClient As New List(Of eBook.EntityObjects.DefaultBooks.CLS_ClientInfo)
                        For Each dtRow As DataRow In dt.Rows
                            ' Rows whose Id is DBNull are skipped. Each remaining row goes through
                            ' GetClient, whose own exception is caught here and rewrapped again,
                            ' so the message carries both prefixes.
                            If Not IsDBNull(dtRow("Id")) Then pListClient.Add(Me.GetClient(dtRow))
                        Next
                        Return pListClient
                    End If
                Else
                    Throw New Exception(String.Format("No se configuro el libro {0}", CLS_TrabajadorDAL.BookName))
                End If
            Else
                Throw New Exception("Se espera el objeto Cliente")
            End If
        Catch ex As Exception
            Dim msg As String
            msg = String.Format("No fue posible buscar por los parámetros definidos {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

    ''' <summary>
    ''' Returns a three-column lookup table (Id, RFC, NombreComercial) for help lists, leaving out
    ''' rows whose IsActive is -2. An unconfigured book raises an exception, which the Catch
    ''' rewraps.
    ''' </summary>
    Public Function GetSimpleHelpTable() As DataTable
        Try
            Dim HeaderTable As String
            HeaderTable = (New CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}).GetHeaderTableName(CLS_TrabajadorDAL.BookName)

            If Not String.IsNullOrEmpty(HeaderTable) Then
                Dim sql As New StringBuilder
                ' The three appends build one statement. For table T the full text is "SELECT Id,
                ' RFC, NombreComercial FROM T WHERE IsActive<>-2 ORDER BY Id".
                sql.Append(String.Format("SELECT {0}, {1}", "Id", "RFC"))
                sql.Append(String.Format(", {0} FROM {1}", "NombreComercial", HeaderTable))
                ' The placeholders are used out of order: {1} takes "IsActive" for the WHERE and
                ' {0} takes "Id" for the ORDER BY.
                sql.Append(String.Format(" WHERE {1}<>-2 ORDER BY {0}", "Id", "IsActive"))

                Return CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(sql.ToString(), Me.ConnectionString)
            Else
                Throw New Exception(String.Format("No se configuro el libro {0}", CLS_TrabajadorDAL.BookName))
            End If
        Catch ex As Exception
            Dim msg As String
            msg = String.Format("No fue posible obtener la tabla de ayuda {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

    ''' <summary>
    ''' Returns every worker whose Clave contains the given text, ordered by Clave. The column list
    ''' is exactly the set GetClient reads, so any returned row can be passed to GetClient. The
    ''' table name is a literal here instead of a GetHeaderTableName lookup, so this method doesn't
    ''' follow the book configuration.
    ''' </summary>
    Public Function GetClientsByClave(ByVal clave As String) As DataTable
        Try
            Dim Sql As String
            Dim dt As DataTable = Nothing
            ' A Nothing clave is treated as an empty string, which gives LIKE '%%'. That pattern
            ' matches every row whose Clave isn't null. For "AB" the condition is Trabajador.Clave
            ' LIKE '%AB%', which matches "XAB1" as well as "AB".
            Sql = "SELECT Trabajador.Calle, Trabajador.Clave, Trabajador.CodigoPostal, Trabajador.Colonia, Trabajador.CoreBusinessId, Trabajador.Email, " & _
                  "Trabajador.Estado, Trabajador.ExecutiveId, Trabajador.FatherId, Trabajador.Id, Trabajador.IdEstado, Trabajador.IsActive, Trabajador.Localidad, Trabajador.MarketSegmentId, " & _
                  "Trabajador.Municipio, Trabajador.NoExterior, Trabajador.NoInterior, Trabajador.NombreComercial, Trabajador.Pais, Trabajador.RazonSocial, " & _
                  "Trabajador.Referencia, Trabajador.RFC, Trabajador.RFCType, Trabajador.StatusId, Trabajador.Web, Trabajador.Observaciones, Trabajador.CreditDays " & _
                  "FROM rstProcnasa_cfgCatalogo_eTrabajador_Nuevo Trabajador WHERE Trabajador.Clave LIKE '%" & ModFunciones.sqlEscape(If(clave, String.Empty)) & "%' ORDER BY Trabajador.Clave"
            ' An empty match comes back as a DataTable with no rows, not as Nothing, unless the
            ' helper itself returns Nothing.
            dt = CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(Sql, ConnectionString)
            Return dt

        Catch ex As Exception
            Dim msg As String
            msg = String.Format("No fue posible obtener la informacion {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

    ''' <summary>
    ''' Writes one UPDATE statement per input row into a single batch and runs it with one
    ''' ExecuteNonQuery call. It returns True when the batch completes, and also when the array is
    ''' empty, in which case nothing is sent. A Nothing array raises the exception below, which the
    ''' Catch rewraps.
    ''' </summary>
    Public Function UpdateTrabajadorTree(ByVal Rows() As DataRow) As Boolean
        Try
            If Not Rows Is Nothing Then
                If Rows.Length > 0 Then
                    Dim sql As New StringBuilder
                    ' Relation names the column that is set. The WHERE clause on the next line
                    ' names FatherId directly, so both sides refer to the same column.
                    Dim Relation As String = "FatherId"
                    With sql
                        For Each dr As DataRow In Rows
                            ' Each row must have a column literally named "eTrabajador.Id" and one
                            ' named "NewFatherId", or indexing throws. A row with 7 and 3 produces
                            ' "UPDATE T SET FatherId=7 WHERE FatherId=3;", which changes every
                            ' record whose FatherId is currently 3, not a single record.
                            .Append(String.Format("UPDATE {0} SET {1}={2}", Functions.GetHeaderTableName(BookName), Relation, dr(BookName & ".Id")))
                            .Append(String.Format(" WHERE FatherId={0};", dr("NewFatherId")))
                        Next
                        ' The statements end in semicolons and go to the server as one batch, so
                        ' one call covers all rows. The table name comes from
                        ' Functions.GetHeaderTableName and is not checked for an empty value
                        ' first.
                        SqlHelper.ExecuteNonQuery(sql.ToString(), Me.ConnectionString)
                    End With
                End If
                Return True
            Else
                Throw New Exception("El objeto Datatable no puede ser nulo")
            End If
        Catch ex As Exception
            Dim msg As String
            msg = String.Format("No fue posible actualizar el arbol de equivalencias {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

    ''' <summary>
    ''' Only five of the nine table names are required before the query is built.
    ''' </summary>
    Public Function GetSimpleSearchTable(ByVal ComercialName As String, ByVal RFC As String, ByVal Code As String, ByVal CoreBusinessId As Integer, ByVal ExecutiveId As Integer, ByVal MarketSegmentId As Integer, ByVal StatusId As Integer, ByVal ContactName As String, ByVal CountryId As Integer, ByVal StateId As Integer, ByVal Phone As String, ByVal CampainId As Integer) As DataTable
        ' Builds a free-form worker search. Each argument adds one condition only when a string
        ' argument is non-empty or an integer argument is above zero, so zero or negative ids mean
        ' "no filter". Name, RFC, phone and contact name match by substring, and Clave matches
        ' exactly.
        Try
            Dim TrabajadorTable As String
            Dim ContactTable As String
            Dim CoreBusinessTable As String
            Dim ExecutiveTable As String
            Dim MarketSegmentTable As String
            Dim StatusTable As String
            Dim CountryTable As String
            Dim StateTable As String
            Dim CampainTable As String

            ' One CLS_MAESTRA instance resolves all nine header table names on this instance's
            ' connection string.
            With New CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
                TrabajadorTable = .GetHeaderTableName(BookName)
                ContactTable = .GetHeaderTableName("eContacto")
                CoreBusinessTable = .GetHeaderTableName("eLineaNegocio")
                ExecutiveTable = .GetHeaderTableName("eEjecutivoCuenta")
                MarketSegmentTable = .GetHeaderTableName("eRamoNegocio")
                StatusTable = .GetHeaderTableName("eStatus")
                CountryTable = .GetHeaderTableName(Country.BookName)
                StateTable = .GetHeaderTableName(State.BookName)
                CampainTable = .GetHeaderTableName("eConfiguracionCampaniaMKT")
            End With

            ' The four names not checked here (market segment, status, country, campaign) are
            ' formatted into the SQL as returned.
            If Not String.IsNullOrEmpty(TrabajadorTable) AndAlso _
               Not String.IsNullOrEmpty(ContactTable) AndAlso _
               Not String.IsNullOrEmpty(CoreBusinessTable) AndAlso _
               Not String.IsNullOrEmpty(ExecutiveTable) AndAlso _
               Not String.IsNullOrEmpty(StateTable) Then

                Dim sql As New StringBuilder

                With sql
                    ' Conditions are appended in parameter order, and the " AND " guard works as
                    ' in FindBy. With ComercialName "Sol" and StatusId 2 the clause starts
                    ' "Trabajador.NombreComercial LIKE '%Sol%' AND Trabajador.StatusId='2'".
                    If Not String.IsNullOrEmpty(ComercialName) Then
                        If Not String.IsNullOrEmpty(.ToString().Trim()) Then .Append(" AND ")
                        .AppendFormat("Trabajador.{0} LIKE '%{1}%'", "NombreComercial", ModFunciones.sqlEscape(ComercialName))
                    End If

                    If Not String.IsNullOrEmpty(RFC) Then
                        If Not String.IsNullOrEmpty(.ToString().Trim()) Then .Append(" AND ")
                        .AppendFormat("Trabajador.{0} LIKE '%{1}%'", "RFC", ModFunciones.sqlEscape(RFC))
                    End If

                    If Not String.IsNullOrEmpty(Code) Then
                        If Not String.IsNullOrEmpty(.ToString().Trim()) Then .Append(" AND ")
                        .AppendFormat("Trabajador.{0}='{1}'", "Clave", ModFunciones.sqlEscape(Code))
                    End If

                    ' Integer filters are written inside quotes, which SQL Server converts when it
                    ' compares them with the column. The > 0 test means a caller can't search for
                    ' id 0 or a negative id.
                    If CoreBusinessId > 0 Then
                        If Not String.IsNullOrEmpty(.ToString().Trim()) Then .Append(" AND ")
                        .AppendFormat("Trabajador.{0}='{1}'", "CoreBusinessId", CoreBusinessId)
                    End If

                    If ExecutiveId > 0 Then
                        If Not String.IsNullOrEmpty(.ToString().Trim()) Then .Append(" AND ")
                        .AppendFormat("Trabajador.{0}='{1}'", "ExecutiveId", ExecutiveId)
                    End If

                    If MarketSegmentId > 0 Then
                        If Not String.IsNullOrEmpty(.ToString().Trim()) Then .Append(" AND ")
                        .AppendFormat("Trabajador.{0}='{1}'", "MarketSegmentId", MarketSegmentId)
                    End If

                    If StatusId > 0 Then
                        If Not String.IsNullOrEmpty(.ToString().Trim()) Then .Append(" AND ")
                        .AppendFormat("Trabajador.{0}='{1}'", "StatusId", StatusId)
                    End If

                    ' Contact name filtering uses an IN subquery on the contact book's
                    ' TrabajadorId column, so a worker matches when any of its contacts has a name
                    ' containing the text.
                    If Not String.IsNullOrEmpty(ContactName) Then
                        If Not String.IsNullOrEmpty(.ToString().Trim()) Then .Append(" AND ")
                        .Append(String.Format("Trabajador.{0} IN (", "Id"))
                        .Append(String.Format(" SELECT Contacto.{0} FROM {1} Contacto", "TrabajadorId", ContactTable))
                        .Append(String.Format(" WHERE Contacto.{0} LIKE '%{1}%' AND Contacto.{2} IS NOT NULL)", "Nombre", ModFunciones.sqlEscape(ContactName), "Id"))
                    End If

                    If CountryId > 0 Then
                        If Not String.IsNullOrEmpty(.ToString().Trim()) Then .Append(" AND ")
                        .AppendFormat("Trabajador.{0}='{1}'", "IdPais", CountryId)
                    End If

                    If StateId > 0 Then
                        If Not String.IsNullOrEmpty(.ToString().Trim()) Then .Append(" AND ")
                        .AppendFormat("Trabajador.{0}='{1}'", "IdEstado", StateId)
                    End If

                    If Not String.IsNullOrEmpty(Phone) Then
                        If Not String.IsNullOrEmpty(.ToString().Trim()) Then .Append(" AND ")
                        ' The phone filter is escaped with Procnasa.Funciones.sqlEscape. Every
                        ' other filter in this method uses ModFunciones.sqlEscape.
                        .AppendFormat("Trabajador.{0} LIKE '%{1}%'", "Telefono", Procnasa.Funciones.sqlEscape(Phone))
                    End If

                    ' Campaign filtering keeps only workers whose Id appears as ClienteId in the
                    ' campaign book for the given CampaniaId.
                    If CampainId > 0 Then
                        If Not String.IsNullOrEmpty(.ToString().Trim()) Then .Append(" AND ")
                        .Append(String.Format("Trabajador.{0} IN (SELECT Campania.{1} FROM {2} Campania", "Id", "ClienteId", CampainTable))
                        .Append(String.Format(" WHERE Campania.{0}={1} AND Campania.{2} IS NOT NULL)", "CampaniaId", CampainId, "Id"))
                    End If

                    ' These two conditions are always added, so the WHERE clause is never empty.
                    ' Rows with Id 0 or below, and rows with an empty NombreComercial, are never
                    ' returned, even when every argument is empty.
                    If Not String.IsNullOrEmpty(.ToString().Trim()) Then .Append(" AND ")
                    .Append(String.Format("Trabajador.{0}>0 AND Trabajador.{1}<>''", "Id", "NombreComercial"))
                End With

                ' SqlStr is the outer SELECT. It reuses the alias Trabajador that the WHERE
                ' fragment already refers to, so renaming that alias means changing both builders.
                Dim SqlStr As New StringBuilder
                With SqlStr
                    ' DISTINCT removes repeated rows when a LEFT JOIN matches more than one lookup
                    ' row for the same worker.
                    .Append(String.Format("SELECT DISTINCT Trabajador.{0}, Trabajador.{1}", "Id", "Clave"))
                    .Append(String.Format(", Trabajador.{0}", "NombreComercial"))
                    .Append(String.Format(", Trabajador.{0}, Trabajador.{1}", "RFC", "StateType"))
                    ' The state and country display columns come from State.NameField and
                    ' Country.NameField, so their source column follows those constants.
                    .Append(String.Format(", Estado.{0} AS Estado", State.NameField))
                    .Append(String.Format(", Pais.{0} AS Pais", Country.NameField))
                    .Append(String.Format(", CoreBusiness.{0} AS CoreBusiness", "Nombre"))
                    .Append(String.Format(", Ejecutivo.{0} AS Ejecutivo", "Nombre"))
                    .Append(String.Format(" FROM {0} Trabajador", TrabajadorTable))
                    ' LEFT JOINs keep workers with no matching lookup row; the joined columns are
                    ' then null instead of the worker being dropped.
                    .Append(String.Format(" LEFT JOIN {0} CoreBusiness ON Trabajador.{1}=CoreBusiness.Id", CoreBusinessTable, "CoreBusinessId"))
                    .Append(String.Format(" LEFT JOIN {0} Ejecutivo ON Trabajador.{1}=Ejecutivo.Id", ExecutiveTable, "ExecutiveId"))
                    .Append(String.Format(" LEFT JOIN {0} RamoNegocio ON Trabajador.{1}=RamoNegocio.{2}", MarketSegmentTable, "MarketSegmentId", "Id"))
                    .Append(String.Format(" LEFT JOIN {0} Estatus ON Trabajador.{1}=Estatus.{2}", StatusTable, "StatusId", "Id"))
                    .Append(String.Format(" LEFT JOIN {0} Pais ON Trabajador.{1}=Pais.Id", CountryTable, "IdPais"))
                    .Append(String.Format(" LEFT JOIN {0} Estado ON Trabajador.{1}=Estado.Id", StateTable, "IdEstado"))
                    .Append(String.Format(" WHERE {0}", sql.ToString()))
                End With
                ' This query runs through SqlHelper, unlike GetSimpleHelpTable, which uses
                ' SQLDisconectedSchema.
                Return SqlHelper.ExecuteDatatable(SqlStr.ToString(), Me.ConnectionString)

            Else
                Throw New Exception("No se configuraron los libros requeridos para la búsqueda")
            End If
        Catch ex As Exception
            Dim msg As String
            msg = String.Format("No fue posible realizar la búsqueda {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

    ''' <summary>
    ''' Counts reservations per worker whose arrival date falls between InitialDate and FinalDate,
    ''' and can limit them to one hotel. Every worker appears in the result, with 0 when none of its
    ''' reservations match. Workers and reservations are matched on Clave, and rows are ordered by
    ''' Clave.
    ''' </summary>
    Public Function GetTrabajadorTreeProduction(ByVal HotelId As Integer, ByVal InitialDate As Date, ByVal FinalDate As Date) As DataTable
        Try
            Dim sql As New StringBuilder
            Dim condition As New StringBuilder
            Dim objConfig As CLS_GeneralConfigInfo
            ' The general configuration supplies the book id of the reservation book
            ' (FR240010BookId).
            objConfig = CLS_GeneralConfigDAL.GetEntityObject()

            ' A HotelId of zero or below leaves out the hotel filter, so every hotel is counted.
            ' The condition text ends with " AND " because the date range is always appended after
            ' it.
            If HotelId > 0 Then condition.Append(String.Format("Reservacion.HotelId={0} AND ", HotelId))
            ' Dates are written as dd/MM/yyyy and read back with CONVERT style 103, which parses
            ' day/month/year whatever the server's language. The time of day is dropped, so the
            ' upper bound is midnight at the start of FinalDate, and a later arrival time on that
            ' day falls outside it.
            condition.Append(String.Format("Reservacion.XArrival>=CONVERT(datetime, '{0}', 103) AND Reservacion.XArrival<=CONVERT(datetime, '{1}', 103)", Format(InitialDate, "dd/MM/yyyy"), Format(FinalDate, "dd/MM/yyyy")))

            Dim ClientTable As String
            Dim ReservationTable As String
            Dim ExecutiveTable As String
            ' The three table names are not checked for an empty value before use.
            With New CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
                ClientTable = .GetHeaderTableName(BookName)
                ReservationTable = .GetHeaderTableName(objConfig.FR240010BookId)
                ExecutiveTable = .GetHeaderTableName("eEjecutivoCuenta")
            End With

            With sql
                ' The outer query sums the derived table, so each worker's two possible rows
                ' (counted and zero) collapse into one. A worker with 3 matching arrivals gives 3
                ' + nothing = 3, and a worker with none gives 0.
                .AppendLine("SELECT Produccion.Id, Produccion.FatherId, Produccion.Clave, Produccion.NombreComercial, SUM(Produccion.Reservaciones) AS Reservaciones")
                .AppendLine("FROM (")
                .AppendLine(" SELECT")
                .AppendLine(String.Format("  Trabajador.{0} AS Id, Trabajador.{1} AS FatherId, Trabajador.{2} AS Clave", "Id", "FatherId", "Clave"))
                .AppendLine(String.Format("  ,Trabajador.{0} AS NombreComercial, COUNT(Reservacion.Id) AS Reservaciones", "NombreComercial"))
                .AppendLine(String.Format("  FROM {0} Trabajador", ClientTable))
                ' The date and hotel filter sits in the INNER JOIN's ON clause, so only matching
                ' reservations are counted for each worker.
                .AppendLine(String.Format("  INNER JOIN {0} Reservacion ON Reservacion.{1}=Trabajador.{1} AND {2}", ReservationTable, "Clave", condition.ToString()))
                .AppendLine(String.Format("  LEFT JOIN {0} Ejecutivo ON Ejecutivo.{1}=Trabajador.ExecutiveId", ExecutiveTable, "Codigo"))
                ' The counted branch excludes workers whose IsActive is -2. The zero branch below
                ' has no such test.
                .AppendLine("  WHERE Trabajador.IsActive<>-2")
                .AppendLine(String.Format("  GROUP BY Trabajador.Id, Trabajador.{0}, Trabajador.{1}, Trabajador.{2}", "FatherId", "Clave", "NombreComercial"))
                ' UNION ALL keeps both branches without removing duplicates; the outer GROUP BY is
                ' what merges them.
                .AppendLine(" UNION ALL")
                .AppendLine(" SELECT")
                .AppendLine("  Trabajador.Id, Trabajador.FatherId, Trabajador.Clave, Trabajador.NombreComercial, 0 AS Reservaciones")
                .AppendLine(String.Format("  FROM {0} Reservacion", ReservationTable))
                ' Because the filter is in the RIGHT JOIN's ON clause and not in a WHERE, a worker
                ' whose reservations all fall outside the range still gets a null-matched row
                ' here. Moving the filter into WHERE would drop that worker instead of reporting
                ' 0.
                .AppendLine(String.Format("  RIGHT JOIN {0} Trabajador ON Reservacion.{1}=Trabajador.{1}", ClientTable, "Clave"))
                .AppendLine(String.Format("  AND {0}", condition.ToString()))
                ' Reservacion.Id IS NULL keeps only workers with no reservation in the filtered
                ' set. For them this branch supplies the zero row.
                .AppendLine("  WHERE Reservacion.Id IS NULL")
                .AppendLine(") AS Produccion GROUP BY Produccion.Id, Produccion.FatherId, Produccion.Clave, Produccion.NombreComercial ORDER BY Produccion.Clave")

                Return SqlHelper.ExecuteDatatable(sql.ToString(), Me.ConnectionString)
            End With

        Catch ex As Exception
            Dim msg As String
            msg = String.Format("No fue posible generar el reporte {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

    ''' <summary>
    ''' Returns a flat worker list with short English aliases (Code, Father, RIF, Name, Executive,
    ''' RFC, Status, Estado) for a tree report, leaving out Ids of 0 or below and IsActive -2,
    ''' ordered by name. Only the executive table is checked. When its name is empty the If is
    ''' skipped and the function returns Nothing without an exception.
    ''' </summary>
    Public Function GetSimpleTreeReport() As DataTable
        Try
            Dim ExecutiveTable As String
            ExecutiveTable = (New CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}).GetHeaderTableName("eEjecutivoCuenta")

            If Not String.IsNullOrEmpty(ExecutiveTable) Then
                Dim sql As New StringBuilder
                With sql
                    ' Callers read the result by these alias names, so renaming an alias changes
                    ' the report's columns.
                    .AppendLine(String.Format("SELECT Trabajador.{0} AS Code", "Id"))
                    .AppendLine(String.Format(",Trabajador.{0} AS Father", "FatherId"))
                    .AppendLine(String.Format(",Trabajador.{0} AS RIF", "Clave"))
                    .AppendLine(String.Format(",Trabajador.{0} AS Name", "NombreComercial"))
                    .AppendLine(String.Format(",Ejecutivo.{0} AS Executive", "Descripcion"))
                    .AppendLine(String.Format(",Trabajador.{0} AS RFC", "RFC"))
                    .AppendLine(String.Format(",Trabajador.{0} AS Status", "StateType"))
                    .AppendLine(String.Format(",Estado.{0} AS Estado", State.NameField))
                    ' The worker, core-business and state table names come from
                    ' Functions.GetHeaderTableName, not from the CLS_MAESTRA instance used for the
                    ' executive table.
                    .AppendLine(String.Format(" FROM {0} Trabajador", Functions.GetHeaderTableName(CLS_TrabajadorDAL.BookName)))
                    ' Here the executive book is joined on its IdEjecutivo column.
                    .AppendLine(String.Format(" LEFT JOIN {0} Ejecutivo ON Trabajador.{1}=Ejecutivo.{2}", ExecutiveTable, "ExecutiveId", "IdEjecutivo"))
                    .AppendLine(String.Format(" LEFT JOIN {0} CoreBusiness ON Trabajador.{1}=CoreBusiness.{2}", Functions.GetHeaderTableName("eLineaNegocio"), "CoreBusinessId", "Id"))
                    .AppendLine(String.Format(" LEFT JOIN {0} Estado ON Trabajador.{1}=Estado.{2}", Functions.GetHeaderTableName(State.BookName), "IdEstado", "Id"))
                    .AppendLine(String.Format(" WHERE Trabajador.{0}>0 AND Trabajador.{1}<>-2 ORDER BY Trabajador.{2}", "Id", "IsActive", "NombreComercial"))
                End With
                Return SqlHelper.ExecuteDatatable(sql.ToString(), Me.ConnectionString)
            End If
        Catch ex As Exception
            Dim msg As String
            msg = String.Format("No fue posible generar el reporte de trabajadores {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

    ''' <summary>
    ''' Builds a one-day statistics report for CloseDate at one hotel. It runs a single SQL batch
    ''' that fills a #TempEst table per StatCode with reservation counts and totals, trims the table
    ''' to the StatCodes tied to StatCode1's HotelNo (or StatCode2's), adds executive and worker
    ''' names, and drops the table. Each unmet precondition throws its own message, which the Catch
    ''' rewraps.
    ''' </summary>
    Public Function GetStatisticReport(ByVal CloseDate As Date, ByVal HotelId As Integer, ByVal StatCode1 As String, ByVal StatCode2 As String) As DataTable
        Try
            ' StatCode1 is required. StatCode2 is optional and widens the HotelNo filter when it
            ' resolves.
            If Not String.IsNullOrEmpty(StatCode1) Then
                Dim objConfig As CLS_GeneralConfigInfo
                objConfig = CLS_GeneralConfigDAL.GetEntityObject()

                ' An Id of zero or below is taken to mean no general configuration record exists.
                If objConfig.Id > 0 Then
                    Dim TabConfTable As String
                    Dim ReservationTable As String
                    Dim EstadisticasTable As String
                    Dim ConfigTabButton As String
                    Dim TrabajadorTable As String
                    Dim ExecutiveTable As String

                    ' The statistics-configuration, reservation and statistics book ids come from
                    ' the general configuration. The other three names are fixed book keys.
                    With New CLS_MAESTRA() With {.ConnectionString = Me.ConnectionString}
                        TabConfTable = .GetHeaderTableName(objConfig.TabConfBookId)
                        ReservationTable = .GetHeaderTableName(objConfig.FR240010BookId)
                        EstadisticasTable = .GetHeaderTableName(objConfig.Tab_EstBookId)
                        ConfigTabButton = .GetHeaderTableName("eConfigTabButton")
                        TrabajadorTable = .GetHeaderTableName(CLS_TrabajadorDAL.BookName)
                        ExecutiveTable = .GetHeaderTableName("eEjecutivoCuenta")
                    End With

                    ' Only the two tables used before the batch is built are checked here. The
                    ' batch itself tests the statistics, button and executive tables with
                    ' OBJECT_ID and RAISERROR.
                    If Not String.IsNullOrEmpty(TabConfTable) AndAlso Not String.IsNullOrEmpty(ReservationTable) Then

                        Dim HotelNo1 As String
                        Dim HotelNo2 As String
                        Dim Stat1 As Object
                        Dim Stat2 As Object

                        ' Stat2 starts at 0 so that when StatCode2 is empty the "> 0" test below
                        ' fails and no second HotelNo is added.
                        Stat2 = 0
                        ' ExecuteScalar returns the first column of the first row, Nothing when no
                        ' row matches, or DBNull when the value is null. Both fail the IsNumeric
                        ' test below.
                        Stat1 = SqlHelper.ExecuteScalar( _
                                String.Format("SELECT EstGeneral.HotelNo FROM {0} EstGeneral WHERE EstGeneral.StatCode='{1}' AND EstGeneral.HotelID={2}", _
                                              TabConfTable, ModFunciones.sqlEscape(StatCode1), HotelId), ConnectionString)

                        If Not String.IsNullOrEmpty(StatCode2) Then
                            Stat2 = SqlHelper.ExecuteScalar( _
                                    String.Format("SELECT EstGeneral.HotelNo FROM {0} EstGeneral WHERE EstGeneral.StatCode='{1}' AND EstGeneral.HotelID={2}", _
                                                  TabConfTable, ModFunciones.sqlEscape(StatCode2), HotelId), ConnectionString)
                        End If

                        ' The HotelNo must be numeric and above zero. Otherwise the report is
                        ' refused with the StatCode1 message, even if StatCode2 would resolve.
                        If Not Stat1 Is Nothing AndAlso IsNumeric(Stat1) AndAlso CInt(Stat1) > 0 Then
                            ' HotelNo values are put in quotes, so the filter compares as text.
                            ' Stat1 12 becomes '12'.
                            HotelNo1 = String.Format("'{0}'", Stat1)
                            HotelNo2 = String.Empty
                            If Not Stat2 Is Nothing AndAlso IsNumeric(Stat2) AndAlso CInt(Stat2) > 0 Then HotelNo2 = String.Format("'{0}'", Stat2)
                            ' The {0} argument (ReservationTable) isn't used by these formats. For
                            ' Stat1 12 and Stat2 15 the filter reads "HotelNo='12' OR
                            ' HotelNo='15'". When it is inserted after "Est." or "Res." below,
                            ' only the first term is qualified with that alias.
                            Dim HotelNoFilter As New StringBuilder(String.Format("HotelNo={1}", ReservationTable, HotelNo1))
                            If Not String.IsNullOrEmpty(HotelNo2) Then
                                HotelNoFilter.Append(String.Format(" OR HotelNo={1}", ReservationTable, HotelNo2))
                            End If

                            ' Everything below is one batch in one string, so #TempEst exists only
                            ' for this call's session. Its statements must stay in this order
                            ' because later UPDATEs read Fecha and ExecutiveId set by earlier
                            ' ones.
                            Dim Sql As New StringBuilder
                            With Sql
                                ' SELECT INTO types each counter column as int from the literal 0.
                                ' Ingreso is typed money through CONVERT(money, 0), so the SUM of
                                ' Amount stored there later keeps its cents and large totals.
                                ' Fecha is typed datetime through
                                ' CONVERT(datetime, NULL), so the later date comparisons work.
                                .AppendLine(String.Format("SELECT Est.StatCode, Boton.Descripcion AS Concepto, CONVERT(datetime, NULL) AS Fecha, 0 AS Reservaciones, 0 AS Llegadas, 0 AS Salidas, 0 AS Canceladas, 0 AS NoShow, 0 AS Noches, 0 AS Adultos, 0 AS Menores, 0 AS Cuartos, CONVERT(money, 0) AS Ingreso, 0 AS ExecutiveId, 0 AS TrabajadorId INTO #TempEst FROM {0} Est INNER JOIN {1} Boton ON Est.StatCode=Boton.StatCode", EstadisticasTable, ConfigTabButton))
                                ' Statistics rows are kept when they have no executive, or an
                                ' executive that exists in the executive book.
                                .AppendLine(String.Format("WHERE Est.ExecutiveId IS NULL OR Est.ExecutiveId IN (SELECT Ejecutivo.Id FROM {0} Ejecutivo)", ExecutiveTable))
                                ' This UPDATE sets Fecha on every row to CloseDate and counts
                                ' reservations whose DateIn is that day. The later sums key on
                                ' DateIn=#TempEst.Fecha and so depend on this step running first.
                                .AppendLine(String.Format("UPDATE #TempEst SET Fecha=CONVERT(datetime, '{1}', 103), Reservaciones=(SELECT COUNT(*) FROM {0} Res WHERE Res.StatCode=#TempEst.StatCode AND Res.DateIn=CONVERT(datetime, '{1}', 103))", ReservationTable, Format(CloseDate, "dd/MM/yyyy")))
                                ' Arrivals, departures, cancellations and no-shows are each
                                ' counted on their own date column against CloseDate, one UPDATE
                                ' per column.
                                .AppendLine(String.Format("UPDATE #TempEst SET Llegadas=(SELECT COUNT(*) FROM {0} Res WHERE Res.StatCode=#TempEst.StatCode AND Res.XArrival=CONVERT(datetime, '{1}', 103))", ReservationTable, Format(CloseDate, "dd/MM/yyyy")))
                                .AppendLine(String.Format("UPDATE #TempEst SET Salidas=(SELECT COUNT(*) FROM {0} Res WHERE Res.StatCode=#TempEst.StatCode AND Res.XDeparture=CONVERT(datetime, '{1}', 103))", ReservationTable, Format(CloseDate, "dd/MM/yyyy")))
                                .AppendLine(String.Format("UPDATE #TempEst SET Canceladas=(SELECT COUNT(*) FROM {0} Res WHERE Res.StatCode=#TempEst.StatCode AND Res.CancelDate=CONVERT(datetime, '{1}', 103))", ReservationTable, Format(CloseDate, "dd/MM/yyyy")))
                                .AppendLine(String.Format("UPDATE #TempEst SET NoShow=(SELECT COUNT(*) FROM {0} Res WHERE Res.StatCode=#TempEst.StatCode AND Res.NoShowDate=CONVERT(datetime, '{1}', 103))", ReservationTable, Format(CloseDate, "dd/MM/yyyy")))
                                ' ISNULL turns the SUM of an empty set, which SQL returns as NULL,
                                ' into 0. A StatCode with no reservations that day shows 0 nights
                                ' instead of null.
                                .AppendLine(String.Format("UPDATE #TempEst SET Noches=(SELECT ISNULL(SUM(Res.Nights), 0) FROM {0} Res WHERE Res.StatCode=#TempEst.StatCode AND Res.DateIn=#TempEst.Fecha)", ReservationTable))
                                .AppendLine(String.Format("UPDATE #TempEst SET Adultos=(SELECT ISNULL(SUM(Res.Adults), 0) FROM {0} Res WHERE Res.StatCode=#TempEst.StatCode AND Res.DateIn=#TempEst.Fecha)", ReservationTable))
                                .AppendLine(String.Format("UPDATE #TempEst SET Menores=(SELECT ISNULL(SUM(Res.Children), 0) FROM {0} Res WHERE Res.StatCode=#TempEst.StatCode AND Res.DateIn=#TempEst.Fecha)", ReservationTable))
                                .AppendLine(String.Format("UPDATE #TempEst SET Cuartos=(SELECT ISNULL(SUM(Res.Rooms), 0) FROM {0} Res WHERE Res.StatCode=#TempEst.StatCode AND Res.DateIn=#TempEst.Fecha)", ReservationTable))
                                .AppendLine(String.Format("UPDATE #TempEst SET Ingreso=(SELECT ISNULL(SUM(Res.Amount), 0) FROM {0} Res WHERE Res.StatCode=#TempEst.StatCode AND Res.DateIn=#TempEst.Fecha)", ReservationTable))
                                ' TOP 1 without ORDER BY takes one matching reservation's
                                ' ExecutiveId, and which one the server returns isn't defined.
                                ' With no match the value becomes NULL.
                                .AppendLine(String.Format("UPDATE #TempEst SET ExecutiveId=(SELECT TOP 1 Res.ExecutiveId FROM {0} Res WHERE Res.StatCode=#TempEst.StatCode AND Res.DateIn=#TempEst.Fecha)", ReservationTable))
                                .AppendLine(String.Format("IF OBJECT_ID('{0}') IS NULL RAISERROR('No existe la tabla {0}', 16, 1)", EstadisticasTable))
                                ' Only StatCodes that have a statistics row for Stat1's HotelNo, or
                                ' Stat2's when set, at HotelId are kept. With Stat1 = 12 and
                                ' HotelId = 3, the subquery filters on "(Est.HotelNo='12') AND Est.HotelID=3".
                                .AppendLine(String.Format("DELETE FROM #TempEst WHERE StatCode NOT IN (SELECT Est.StatCode FROM {0} Est WHERE (Est.{1}) AND Est.HotelID={2})", EstadisticasTable, HotelNoFilter.ToString(), HotelId))
                                .AppendLine(String.Format("IF OBJECT_ID('{0}') IS NULL RAISERROR('No existe la tabla {0}', 16, 1)", ConfigTabButton))
                                ' Concepto is refreshed from the button book only for StatCodes
                                ' that have at least one reservation of any date.
                                .AppendLine(String.Format("UPDATE #TempEst SET Concepto=Boton.Descripcion FROM {1} Boton WHERE Boton.StatCode=#TempEst.StatCode AND EXISTS (SELECT 1 FROM {0} Res WHERE Res.StatCode=#TempEst.StatCode)", ReservationTable, ConfigTabButton))
                                ' The worker is the first one found whose ExecutiveId equals the
                                ' row's. A NULL ExecutiveId matches no worker and leaves
                                ' TrabajadorId NULL.
                                .AppendLine(String.Format("UPDATE #TempEst SET TrabajadorId=(SELECT TOP 1 Trabajador.Id FROM {0} Trabajador WHERE Trabajador.ExecutiveId=#TempEst.ExecutiveId)", TrabajadorTable))
                                ' Any Concepto still NULL falls back to the StatCode text itself,
                                ' so the report column is never blank for a kept row.
                                .AppendLine(String.Format("UPDATE #TempEst SET Concepto=Est.StatCode FROM {0} Est WHERE #TempEst.Concepto IS NULL AND Est.StatCode=#TempEst.StatCode", EstadisticasTable))
                                .AppendLine(String.Format("IF OBJECT_ID('{0}') IS NULL RAISERROR('No existe la tabla {0}', 16, 1)", ExecutiveTable))
                                ' Executive and worker names are looked up with TOP 1 subqueries
                                ' instead of joins, so a duplicate Id in those books can't repeat
                                ' a report row.
                                .AppendLine(String.Format("SELECT #TempEst.*, (SELECT TOP 1 Ejecutivo.Nombre FROM {0} Ejecutivo WHERE Ejecutivo.Id=#TempEst.ExecutiveId) AS Ejecutivo", ExecutiveTable))
                                .AppendLine(String.Format(",(SELECT TOP 1 Trabajador.NombreComercial FROM {0} Trabajador WHERE Trabajador.Id=#TempEst.TrabajadorId) AS Trabajador", TrabajadorTable))
                                .AppendLine("FROM #TempEst")
                                ' Rows are kept when Fecha equals CloseDate, or when some
                                ' reservation with the same StatCode departs on CloseDate.
                                .AppendLine(String.Format("WHERE (#TempEst.Fecha=CONVERT(datetime, '{1}', 103) OR EXISTS (SELECT 1 FROM {0} Res WHERE Res.StatCode=#TempEst.StatCode AND Res.XDeparture=CONVERT(datetime, '{1}', 103)))", ReservationTable, Format(CloseDate, "dd/MM/yyyy")))
                                ' The final list holds only StatCodes with at least one
                                ' reservation whose HotelNo equals Stat1's HotelNo, or Stat2's when set.
                                .AppendLine(String.Format("AND EXISTS (SELECT 1 FROM {0} Res WHERE Res.StatCode=#TempEst.StatCode AND (Res.{1}))", ReservationTable, HotelNoFilter.ToString()))
                                ' DROP TABLE runs after the final SELECT in the same batch. A
                                ' later call on the same session needs it to have run, because
                                ' SELECT INTO fails when #TempEst already exists. The three format
                                ' arguments aren't used by this text.
                                .AppendLine(String.Format("ORDER BY #TempEst.StatCode DROP TABLE #TempEst", EstadisticasTable, ExecutiveTable, ConfigTabButton))
                            End With
                            ' The result set of the final SELECT is returned. The UPDATE and
                            ' DELETE statements before it return no rows.
                            Return SqlHelper.ExecuteDatatable(Sql.ToString(), Me.ConnectionString)
                        Else
                            Throw New Exception("El StateCode1 no existe en la tabla de estadísticas")
                        End If
                    Else
                        Throw New Exception("No existe la tabla del libro de configuración")
                    End If
                Else
                    Throw New Exception("No existe el libro de configuraciones generales")
                End If
            Else
                Throw New Exception("Se espera que se defina el Codigo 1 de estadística")
            End If

        Catch ex As Exception
            ' A RAISERROR from the batch, a missing table or any failed precondition above all
            ' arrive here and reach the caller under the "reporte de estadísticas" prefix.
            Dim msg As String
            msg = String.Format("No fue posible generar el reporte de estadísticas {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

#End Region

End Class
End Namespace
