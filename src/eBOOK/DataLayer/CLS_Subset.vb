' Reads and writes subset configurations. Each one is stored as a header row plus process detail
' rows, in tables that a CLS_MAESTRA registry resolves from the BookName key. Readers fetch header
' rows by Id, by Clave or by a filter built from a sample object, and map each DataRow into a
' CLS_SubsetInfo. The single-row lookups also attach the detail rows, mapped into
' CLS_SubsetProcessInfo items. Writers flatten the object into CLS_FieldValues lists and hand
' header and details together to Functions.InsertinBook or Functions.UpdateinBook. Every query and
' registry lookup uses the ConnectionString property, which the caller must set before any call
' when CONFIG supplies none.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer

Namespace eBook.DataLayer
    Public Class CLS_Subset
        ''' <summary>
        ''' Registry key for both the header and detail table lookups, and the book name passed to
        ''' the insert and update helpers; changing it points every method at a different book.
        ''' </summary>
        Public Const BookName As String = "SubSet_Sist"

        ''' <summary>
        ''' Backing value for ConnectionString; it stays Nothing when the constructor finds no
        ''' usable CONFIG value and the caller never assigns one.
        ''' </summary>
        Private _ConnectionString As String

#Region "Public Properties"
        Public Property ConnectionString() As String
            Get
                Return _ConnectionString
            End Get
            Set(value As String)
                _ConnectionString = value
            End Set
        End Property
#End Region
#Region "Constructor"
        Public Sub New()
            ' The system connection string is copied only when CONFIG exists and its value is
            ' non-empty, so an instance created before configuration is available needs
            ' ConnectionString set by hand.
            If Not CONFIG Is Nothing AndAlso Not String.IsNullOrEmpty(CONFIG.SystemConnectionString) Then
                _ConnectionString = CONFIG.SystemConnectionString
            End If
        End Sub
#End Region
#Region "Funciones Generales"
        ''' <summary>
        ''' Obtiene la configuracion de un subset por su Id
        ''' </summary>
        ''' <param name="Id"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetSubSetConfiguration(ByVal Id As Integer) As InternalBooks.CLS_SubsetInfo
            ' Stays Nothing when no header row has this Id, and that Nothing is what the caller
            ' receives.
            Dim SubSet As InternalBooks.CLS_SubsetInfo = Nothing
            ' Each method builds its own CLS_MAESTRA with the same connection string, so the
            ' registry lookup and the data query run over the same connection settings.
            Dim di As New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            ' Resolved on every call; an empty name means the book has no registered header table
            ' and leads to the Case Else exception.
            Dim tblMaestra As String = di.GetHeaderTableName(BookName)

            ' Visual Basic string comparison treats Nothing as equal to an empty string, so a
            ' Nothing table name also falls to Case Else rather than reaching the query.
            Select Case tblMaestra
                Case Is <> String.Empty
                    ' Id is an Integer, so formatting it yields only digits and an optional minus
                    ' sign; for Id 12 and table T the statement is SELECT * FROM [T] WHERE ID =
                    ' 12.
                    Dim dt As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM [{0}] WHERE ID = {1}", tblMaestra, Id), ConnectionString)

                    If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                        ' Only the first returned row is mapped; any further rows with the same Id
                        ' are ignored.
                        SubSet = GetSubSetConfiguration(dt.Rows.Item(0))
                        If Not SubSet Is Nothing Then
                            ' Processes are loaded with the Id read back from the row by the
                            ' mapper, not with the argument.
                            SubSet.Processes = GetSubsetProcessList(SubSet.Id)
                        End If
                    End If

                Case Else
                    Throw New Exception("No fue posible identificar la biblioteca o la base de datos en la que se almacenan las SubSet")
            End Select

            Return SubSet
        End Function

        ''' <summary>
        ''' Obtiene la configuracion de un subset por su clave
        ''' </summary>
        ''' <param name="Code"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetSubSetConfiguration(ByVal Code As String) As InternalBooks.CLS_SubsetInfo
            Dim SubSet As InternalBooks.CLS_SubsetInfo = Nothing
            Dim di As New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim tblMaestra As String = di.GetHeaderTableName(BookName)

            Select Case tblMaestra
                Case Is <> String.Empty
                    ' Single quotes in the code are doubled before embedding, so a code O'X is
                    ' sent as Clave = 'O''X'.
                    Dim dt As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM [{0}] WHERE Clave = '{1}'", tblMaestra, Replace(Code, "'", "''")), ConnectionString)
                    If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                        ' Same mapping and process attachment as the Id overload; a code matching
                        ' several rows yields only the first.
                        SubSet = GetSubSetConfiguration(dt.Rows.Item(0))
                        If Not SubSet Is Nothing Then
                            SubSet.Processes = GetSubsetProcessList(SubSet.Id)
                        End If
                    End If
                Case Else
                    Throw New Exception("No fue posible identificar la biblioteca o la base de datos en la que se almacenan las SubSet")
            End Select

            Return SubSet
        End Function
        ''' <summary>
        ''' Obtiene la lista de procesos definidos en un subset
        ''' </summary>
        ''' <param name="SubsetId"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetSubsetProcessList(ByVal SubsetId As Integer) As List(Of InternalBooks.CLS_SubsetProcessInfo)
            Dim di As New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            ' Processes come from the detail table registered for the same BookName, not from the
            ' header table.
            Dim tblDetalle As String = di.GetDetailTableName(BookName)
            Select Case tblDetalle
                Case Is <> String.Empty
                    ' Detail rows are filtered on their ID column equal to the subset's Id, and
                    ' each matching row becomes one process in the order the table returns them.
                    Dim dt As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM [{0}] WHERE ID = {1}", tblDetalle, SubsetId), ConnectionString)
                    ' The list is created whenever a table name was resolved, so a subset with no
                    ' detail rows gets an empty list, never Nothing.
                    Dim Processes As New List(Of InternalBooks.CLS_SubsetProcessInfo)
                    If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                        For Each Row As DataRow In dt.Rows
                            Processes.Add(GetSubsetProcessConfiguration(Row))
                        Next
                    End If
                    Return Processes
                ' An unresolved detail table raises here even when GetSubSetConfiguration has
                ' already found the header row, so the whole lookup fails.
                Case Else
                    Throw New Exception("No fue posible identificar la biblioteca o la base de datos en la que se almacenan la configuracion de los Subsets")
            End Select
        End Function

        ''' <summary>
        ''' Maps one detail DataRow into a process item; GetSubsetProcessList calls it once per row.
        ''' </summary>
        Public Function GetSubsetProcessConfiguration(ByVal Row As DataRow) As InternalBooks.CLS_SubsetProcessInfo
            ' A missing row is treated as an error, not as an empty result.
            If Row Is Nothing Then
                Throw New Exception("No se especificó la fila de la cual extraer los datos")
            Else
                Dim Process As New InternalBooks.CLS_SubsetProcessInfo
                With Process
                    ' Path and name are trimmed, while Parameters is upper-cased but not trimmed;
                    ' a DBNull column becomes an empty string through ToString.
                    .FullPath = Row.Item("Ruta_Proceso").ToString.Trim
                    .ProcessName = Row.Item("Proceso").ToString.Trim
                    .Parameters = Row.Item("Parametros").ToString.ToUpper
                    ' The flag is set True only when the column holds exactly 1; DBNull or any
                    ' other value leaves the default of a new instance. Visible below follows the
                    ' same rule.
                    If Not IsDBNull(Row.Item("Ejecutar_Autimaticamente")) Then
                        If Row.Item("Ejecutar_Autimaticamente") = 1 Then
                            .UpdateAfterExecution = True
                        End If
                    End If
                    If Not IsDBNull(Row.Item("Visible")) Then
                        If Row.Item("Visible") = 1 Then
                            .Visible = True
                        End If
                    End If

                End With
                Return Process
            End If
        End Function

        ''' <summary>
        ''' Obtiene la configuracion de un subset a partir de la fila de datos del datatable
        ''' </summary>
        ''' <param name="Row"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetSubSetConfiguration(ByVal Row As DataRow) As InternalBooks.CLS_SubsetInfo
            If Row Is Nothing Then
                Throw New Exception("No se especificó la fila de la cual extraer los datos")
            Else
                Dim SubSet As New InternalBooks.CLS_SubsetInfo
                With SubSet
                    ' A DBNull Id leaves the property at its default; a value that cannot convert
                    ' to Integer makes CType throw InvalidCastException.
                    If Not IsDBNull(Row.Item("Id")) Then .Id = CType(Row("Id"), Integer)
                    ' Clave and Titulo never stay Nothing: a DBNull column turns into an empty
                    ' string through ToString and Trim.
                    .Code = Row.Item("Clave").ToString.Trim
                    .Title = Row.Item("Titulo").ToString.Trim
                    ' The stored number is cast to the enumeration without a range check, so an
                    ' unknown value survives as an unnamed enum value.
                    If Not IsDBNull(Row.Item("Origen_Tipo")) Then .SourceType = CType(Row.Item("Origen_Tipo"), InternalBooks.CLS_SubsetInfo.eSubSetSourceType)
                    If Not IsDBNull(Row.Item("Origen_Id")) Then .SourceId = CType(Row.Item("Origen_Id"), Integer)
                    If Not IsDBNull(Row.Item("Filtro_Id")) Then .FilterId = CType(Row.Item("Filtro_Id"), Integer)
                    ' Each boolean flag follows one rule: True only for a non-null 1, otherwise
                    ' left as a new instance starts.
                    If Not IsDBNull(Row.Item("Permitir_Altas")) AndAlso Row.Item("Permitir_Altas") = 1 Then .AllowNew = True
                    If Not IsDBNull(Row.Item("Permitir_Edicion")) AndAlso Row.Item("Permitir_Edicion") = 1 Then .AllowEdit = True
                    If Not IsDBNull(Row.Item("BotonExcel")) AndAlso Row.Item("BotonExcel") = 1 Then .DisplayExcelButton = True

                    If Not IsDBNull(Row.Item("MultiSelect")) AndAlso Row.Item("MultiSelect") = 1 Then .MultiSelect = True

                    'Correos
                    If Not IsDBNull(Row.Item("Plantilla_Correo_Id")) Then .EmailTemplate = CType(Row.Item("Plantilla_Correo_Id"), Integer)
                    If Not IsDBNull(Row.Item("BotonCorreo")) AndAlso Row.Item("BotonCorreo") = 1 Then .DisplayEmailButton = True
                    If Not IsDBNull(Row.Item("BotonPreview")) AndAlso Row.Item("BotonPreview") = 1 Then .DisplayPreviewButton = True
                    If Not IsDBNull(Row.Item("Solo_Lectura")) AndAlso Row.Item("Solo_Lectura") = 1 Then .ReadOnly = True
                    If Not IsDBNull(Row.Item("Permitir_Borrado")) AndAlso Row.Item("Permitir_Borrado") = 1 Then .AllowDelete = True
                    If Not IsDBNull(Row.Item("Permitir_Edicion_En_Pantalla")) AndAlso Row.Item("Permitir_Edicion_En_Pantalla") = 1 Then .AllowEditOnGrid = True

                    ' CInt rounds a fractional stored value to the nearest integer instead of
                    ' failing, using banker's rounding for halves.
                    If Not IsDBNull(Row.Item("Id_Ciclo_de_Firmas")) Then .IdCicloDeFirmas = CInt(Row.Item("Id_Ciclo_de_Firmas"))
                    If Not IsDBNull(Row.Item("Permiso_ABC")) Then .PermisoABC = CInt(Row.Item("Permiso_ABC"))
                    If Not IsDBNull(Row.Item("GenerarArchivo")) Then .GenerateFile = CInt(Row.Item("GenerarArchivo"))
                    ' The detail source fields mirror the header source fields and use the same
                    ' enumeration type.
                    If Not IsDBNull(Row.Item("Origen_Tipo_detalle")) Then .SourceTypeDetail = CType(Row.Item("Origen_Tipo_detalle"), InternalBooks.CLS_SubsetInfo.eSubSetSourceType)
                    If Not IsDBNull(Row.Item("Origen_Id_detalle")) Then .SourceIdDetail = CInt(Row.Item("Origen_Id_detalle"))
                    If Not IsDBNull(Row.Item("Origen_detalle")) AndAlso Row.Item("Origen_detalle") = 1 Then .SourceDetail = True
                    .RelationShipFieldDet = Row.Item("Campo_relacion_detalle").ToString.Trim
                    .RelationShipFieldEnc = Row.Item("Campo_relacion_Encabezado").ToString.Trim
                End With
                Return SubSet
            End If
        End Function

        'Insert and Update for Subset 
        Public Function Insert(ByVal SubsetInfo As InternalBooks.CLS_SubsetInfo) As Integer

            '14-02-2014 A consecuencia de la implementacion de las CAPTURAS (substes con reglas de negocio)
            'Se necesita que la insercion registre tanto los valores que se hayan capturado a traves de la pantalla
            'Como los valores que determine la regla de negocio a nivel de campo
            If SubsetInfo Is Nothing Then
                Throw New Exception("No se proporcionó el objeto SubSet a insertar")
            End If

            ' Header values are collected in the order the book helper receives them. Each boolean
            ' becomes 1 or 0, so the reader's test for 1 restores it; for example, AllowNew True
            ' is written as Permitir_Altas 1.
            Dim Encabezado As New List(Of CLS_FieldValues)
            With SubsetInfo
                ' Only Clave is tagged FieldType.Clave; the other columns are tagged as text or
                ' number.
                Encabezado.Add(New CLS_FieldValues("Clave", .Code, ModEnums.FieldType.Clave))
                Encabezado.Add(New CLS_FieldValues("Titulo", .Title, ModEnums.FieldType.Texto))
                ' Enumeration values are passed as their underlying numbers, tagged as numeric.
                Encabezado.Add(New CLS_FieldValues("Origen_Tipo", .SourceType, ModEnums.FieldType.Numero))
                Encabezado.Add(New CLS_FieldValues("Origen_Id", .SourceId, ModEnums.FieldType.Numero))
                Encabezado.Add(New CLS_FieldValues("Filtro_Id", .FilterId, ModEnums.FieldType.Numero))
                Encabezado.Add(New CLS_FieldValues("Permitir_Altas", IIf(.AllowNew, 1, 0), ModEnums.FieldType.Numero))
                Encabezado.Add(New CLS_FieldValues("Permitir_Edicion", IIf(.AllowEdit, 1, 0), ModEnums.FieldType.Numero))
                Encabezado.Add(New CLS_FieldValues("BotonExcel", IIf(.DisplayExcelButton, 1, 0), ModEnums.FieldType.Numero))
                Encabezado.Add(New CLS_FieldValues("MultiSelect", IIf(.MultiSelect, 1, 0), ModEnums.FieldType.Numero))
                Encabezado.Add(New CLS_FieldValues("BotonCorreo", IIf(.DisplayEmailButton, 1, 0), ModEnums.FieldType.Numero))
                Encabezado.Add(New CLS_FieldValues("Plantilla_Correo_Id", .EmailTemplate, ModEnums.FieldType.Numero))
                Encabezado.Add(New CLS_FieldValues("BotonPreview", IIf(.DisplayPreviewButton, 1, 0), ModEnums.FieldType.Numero))
                Encabezado.Add(New CLS_FieldValues("Solo_Lectura", IIf(.ReadOnly, 1, 0), ModEnums.FieldType.Numero))
                Encabezado.Add(New CLS_FieldValues("Permitir_Borrado", IIf(.AllowDelete, 1, 0), ModEnums.FieldType.Numero))
                Encabezado.Add(New CLS_FieldValues("Permitir_Edicion_En_Pantalla", IIf(.AllowEditOnGrid, 1, 0), ModEnums.FieldType.Numero))
                Encabezado.Add(New CLS_FieldValues("Id_Ciclo_de_Firmas", .IdCicloDeFirmas, ModEnums.FieldType.Numero))
                Encabezado.Add(New CLS_FieldValues("Permiso_ABC", .PermisoABC, ModEnums.FieldType.Numero))
                ' GenerateFile is written as its stored number here, while Update reduces it to 1
                ' or 0; a value of 3 is saved as 3 on insert and as 1 on update.
                Encabezado.Add(New CLS_FieldValues("GenerarArchivo", .GenerateFile, ModEnums.FieldType.Numero))
                Encabezado.Add(New CLS_FieldValues("Origen_Tipo_detalle", .SourceTypeDetail, ModEnums.FieldType.Numero))
                Encabezado.Add(New CLS_FieldValues("Origen_Id_detalle", .SourceIdDetail, ModEnums.FieldType.Numero))
                Encabezado.Add(New CLS_FieldValues("Origen_detalle", IIf(.SourceDetail, 1, 0), ModEnums.FieldType.Numero))
                Encabezado.Add(New CLS_FieldValues("Campo_relacion_detalle", .RelationShipFieldDet, ModEnums.FieldType.Texto))
                Encabezado.Add(New CLS_FieldValues("Campo_relacion_Encabezado", .RelationShipFieldEnc, ModEnums.FieldType.Texto))

                ' Holds one inner list per process; these lists carry no subset Id column of their
                ' own.
                Dim Detalles As New List(Of List(Of CLS_FieldValues))
                ' A Nothing or empty Processes collection sends an empty detail list rather than
                ' Nothing.
                If Not .Processes Is Nothing Then
                    If .Processes.Count > 0 Then
                        For Each Proceso As InternalBooks.CLS_SubsetProcessInfo In .Processes
                            Dim Detalle As New List(Of CLS_FieldValues)
                            Detalle.Add(New CLS_FieldValues("Proceso", Proceso.ProcessName, ModEnums.FieldType.Texto))
                            Detalle.Add(New CLS_FieldValues("Ruta_Proceso", Proceso.FullPath, ModEnums.FieldType.Texto))
                            Detalle.Add(New CLS_FieldValues("Parametros", Proceso.Parameters, ModEnums.FieldType.Texto))
                            Detalle.Add(New CLS_FieldValues("Ejecutar_Autimaticamente", IIf(Proceso.UpdateAfterExecution, 1, 0), ModEnums.FieldType.Numero))
                            Detalle.Add(New CLS_FieldValues("Visible", IIf(Proceso.Visible, 1, 0), ModEnums.FieldType.Numero))
                            Detalles.Add(Detalle)
                        Next
                    End If
                End If
                ' The Integer returned is whatever InsertinBook reports.
                Return Functions.InsertinBook(BookName, Encabezado, Detalles, ConnectionString)
            End With
        End Function

        ''' <summary>
        ''' Actualiza la configuracion de subset
        ''' </summary>
        ''' <param name="SubsetInfo">informacion de la configuracion de subset</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Update(ByVal SubsetInfo As InternalBooks.CLS_SubsetInfo) As Integer
            If SubsetInfo Is Nothing Then
                Throw New Exception("No se proporcionó el objeto SubSet a insertar")
            Else
                ' The header list matches Insert column for column except GenerarArchivo, so a new
                ' column has to be added to both methods.
                Dim Encabezado As New List(Of CLS_FieldValues)
                With SubsetInfo
                    Encabezado.Add(New CLS_FieldValues("Clave", .Code, ModEnums.FieldType.Clave))
                    Encabezado.Add(New CLS_FieldValues("Titulo", .Title, ModEnums.FieldType.Texto))
                    Encabezado.Add(New CLS_FieldValues("Origen_Tipo", .SourceType, ModEnums.FieldType.Numero))
                    Encabezado.Add(New CLS_FieldValues("Origen_Id", .SourceId, ModEnums.FieldType.Numero))
                    Encabezado.Add(New CLS_FieldValues("Filtro_Id", .FilterId, ModEnums.FieldType.Numero))
                    Encabezado.Add(New CLS_FieldValues("Permitir_Altas", IIf(.AllowNew, 1, 0), ModEnums.FieldType.Numero))
                    Encabezado.Add(New CLS_FieldValues("Permitir_Edicion", IIf(.AllowEdit, 1, 0), ModEnums.FieldType.Numero))
                    Encabezado.Add(New CLS_FieldValues("BotonExcel", IIf(.DisplayExcelButton, 1, 0), ModEnums.FieldType.Numero))
                    Encabezado.Add(New CLS_FieldValues("MultiSelect", IIf(.MultiSelect, 1, 0), ModEnums.FieldType.Numero))
                    Encabezado.Add(New CLS_FieldValues("BotonCorreo", IIf(.DisplayEmailButton, 1, 0), ModEnums.FieldType.Numero))
                    Encabezado.Add(New CLS_FieldValues("Plantilla_Correo_Id", .EmailTemplate, ModEnums.FieldType.Numero))
                    Encabezado.Add(New CLS_FieldValues("BotonPreview", IIf(.DisplayPreviewButton, 1, 0), ModEnums.FieldType.Numero))
                    Encabezado.Add(New CLS_FieldValues("Solo_Lectura", IIf(.ReadOnly, 1, 0), ModEnums.FieldType.Numero))
                    Encabezado.Add(New CLS_FieldValues("Permitir_Borrado", IIf(.AllowDelete, 1, 0), ModEnums.FieldType.Numero))
                    Encabezado.Add(New CLS_FieldValues("Permitir_Edicion_En_Pantalla", IIf(.AllowEditOnGrid, 1, 0), ModEnums.FieldType.Numero))
                    Encabezado.Add(New CLS_FieldValues("Id_Ciclo_de_Firmas", .IdCicloDeFirmas, ModEnums.FieldType.Numero))
                    Encabezado.Add(New CLS_FieldValues("Permiso_ABC", .PermisoABC, ModEnums.FieldType.Numero))
                    ' Any nonzero GenerateFile becomes 1 and 0 stays 0; for example, 3 is stored
                    ' as 1.
                    Encabezado.Add(New CLS_FieldValues("GenerarArchivo", IIf(.GenerateFile <> 0, 1, 0), ModEnums.FieldType.Numero))
                    Encabezado.Add(New CLS_FieldValues("Origen_Tipo_detalle", .SourceTypeDetail, ModEnums.FieldType.Numero))
                    Encabezado.Add(New CLS_FieldValues("Origen_Id_detalle", .SourceIdDetail, ModEnums.FieldType.Numero))
                    Encabezado.Add(New CLS_FieldValues("Origen_detalle", IIf(.SourceDetail, 1, 0), ModEnums.FieldType.Numero))
                    Encabezado.Add(New CLS_FieldValues("Campo_relacion_detalle", .RelationShipFieldDet, ModEnums.FieldType.Texto))
                    Encabezado.Add(New CLS_FieldValues("Campo_relacion_Encabezado", .RelationShipFieldEnc, ModEnums.FieldType.Texto))

                    ' Details are rebuilt entirely from the object's Processes, so this list is
                    ' the full set of processes sent with the update.
                    Dim Detalles As New List(Of List(Of CLS_FieldValues))
                    If Not .Processes Is Nothing Then
                        If .Processes.Count > 0 Then
                            For Each Proceso As InternalBooks.CLS_SubsetProcessInfo In .Processes
                                Dim Detalle As New List(Of CLS_FieldValues)
                                Detalle.Add(New CLS_FieldValues("Proceso", Proceso.ProcessName, ModEnums.FieldType.Texto))
                                Detalle.Add(New CLS_FieldValues("Ruta_Proceso", Proceso.FullPath, ModEnums.FieldType.Texto))
                                Detalle.Add(New CLS_FieldValues("Parametros", Proceso.Parameters, ModEnums.FieldType.Texto))
                                Detalle.Add(New CLS_FieldValues("Ejecutar_Autimaticamente", IIf(Proceso.UpdateAfterExecution, 1, 0), ModEnums.FieldType.Numero))
                                Detalle.Add(New CLS_FieldValues("Visible", IIf(Proceso.Visible, 1, 0), ModEnums.FieldType.Numero))

                                Detalles.Add(Detalle)
                            Next
                        End If
                    End If
                    ' Math.Abs turns a negative Id into its positive form, so -15 updates row 15;
                    ' Integer.MinValue makes Math.Abs throw OverflowException.
                    Return Functions.UpdateinBook(BookName, Encabezado, Detalles, Math.Abs(SubsetInfo.Id), ConnectionString)
                End With
            End If
        End Function

        ''' <summary>
        ''' Borra una configuracion de subset
        ''' </summary>
        ''' <param name="ConfigurationID">Id de la configuracion de subset a borrar</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Delete(ByVal ConfigurationID As Integer) As Integer
            Dim di As New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim tblMaestra As String = di.GetHeaderTableName(BookName)

            Select Case tblMaestra
                Case Is <> String.Empty
                    ' When the registry returns no header table there is no Case Else, so nothing
                    ' is deleted and the function returns the Integer default of 0. This statement
                    ' runs on the ConnectionString property, like the table lookup.
                    Return SqlHelper.ExecuteScalar(String.Format("DELETE FROM [{0}] WHERE {1} = {2}; SELECT @@ROWCOUNT", tblMaestra, Functions.PrimaryKey, ConfigurationID), ConnectionString)
            End Select
        End Function

#End Region
#Region "Consultas Avanzadas"
        ''' <summary>
        ''' Consulta de datos de configuracion de subset
        ''' </summary>
        ''' <param name="SubSet"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function FindBy(ByVal SubSet As InternalBooks.CLS_SubsetInfo) As List(Of InternalBooks.CLS_SubsetInfo)
            Dim oWhere As String
            Dim objBeSubSet, objBeSubSetX As InternalBooks.CLS_SubsetInfo
            Dim lsbeSubSet As List(Of InternalBooks.CLS_SubsetInfo) = Nothing
            Dim dr As DataRow
            Try
                Dim di As New CLS_MAESTRA With {.ConnectionString = ConnectionString}
                Dim tblMaestra As String = di.GetHeaderTableName(BookName)
                ' A Nothing sample raises in the Else branch, after the registry lookup above has
                ' already run.
                If Not SubSet Is Nothing Then
                    Select Case tblMaestra
                        Case Is <> String.Empty
                            ' A fresh instance supplies the defaults. Each property of the sample
                            ' that differs from its default adds one AND condition, so a value
                            ' equal to its default, such as Id 0, cannot be searched for.
                            objBeSubSet = New InternalBooks.CLS_SubsetInfo
                            ' Starting with 1 = 1 lets every condition begin with AND; with no
                            ' criteria the query returns the whole table.
                            oWhere = "1 = 1"

                            objBeSubSetX = SubSet

                            ' A sample with only FilterId 5 set produces WHERE 1 = 1 AND
                            ' [Filtro_Id]    = 5.
                            If objBeSubSetX.EmailTemplate <> objBeSubSet.EmailTemplate Then oWhere = oWhere & " AND [Plantilla_Correo_Id]    = " & objBeSubSetX.EmailTemplate
                            If objBeSubSetX.FilterId <> objBeSubSet.FilterId Then oWhere = oWhere & " AND [Filtro_Id]    = " & objBeSubSetX.FilterId
                            If objBeSubSetX.Id <> objBeSubSet.Id Then oWhere = oWhere & " AND [Id]    = " & objBeSubSetX.Id
                            If objBeSubSetX.SourceId <> objBeSubSet.SourceId Then oWhere = oWhere & " AND [Origen_Id]    = " & objBeSubSetX.SourceId
                            If objBeSubSetX.SourceType <> objBeSubSet.SourceType Then oWhere = oWhere & " AND [Origen_Tipo]    = " & objBeSubSetX.SourceType
                            ' Title and Code are compared to the defaults case-insensitively and
                            ' matched as substrings with LIKE after doubling quotes; a % or _
                            ' inside the text is not escaped and acts as a LIKE wildcard.
                            If String.Compare(objBeSubSetX.Title, objBeSubSet.Title, True) <> 0 Then oWhere = oWhere & String.Format(" AND [Titulo]    LIKE '%{0}%'", Replace(objBeSubSetX.Title, "'", "''"))
                            If String.Compare(objBeSubSetX.Code, objBeSubSet.Code, True) <> 0 Then oWhere = oWhere & String.Format(" AND [Clave]    LIKE '%{0}%'", Replace(objBeSubSetX.Code, "'", "''"))
                            If objBeSubSetX.IdCicloDeFirmas <> objBeSubSet.IdCicloDeFirmas Then oWhere = oWhere & String.Format(" AND [{0}]    = {1}", "Id_Ciclo_de_Firmas", objBeSubSetX.IdCicloDeFirmas)
                            If objBeSubSetX.PermisoABC <> objBeSubSet.PermisoABC Then oWhere = oWhere & String.Format(" AND [{0}]    = {1}", "Permiso_ABC", objBeSubSetX.PermisoABC)
                            If objBeSubSetX.GenerateFile <> objBeSubSet.GenerateFile Then oWhere = oWhere & String.Format(" AND [{0}]    = {1}", "GenerarArchivo", objBeSubSetX.GenerateFile)
                            objBeSubSetX = Nothing

                            oWhere = String.Format("WHERE {0}", oWhere)

                            Dim dt As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM [{0}] {1}", tblMaestra, oWhere), ConnectionString)

                            lsbeSubSet = New List(Of InternalBooks.CLS_SubsetInfo)

                            ' When no row matches, control falls through to the final Return
                            ' Nothing, so callers get Nothing rather than an empty list.
                            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                                For Each dr In dt.Rows
                                    ' Rows with a DBNull Id are skipped, and unlike the single
                                    ' lookups no processes are loaded for the items returned here.
                                    If Not IsDBNull(dr("Id")) Then lsbeSubSet.Add(GetSubSetConfiguration(dr))
                                Next
                                Return lsbeSubSet
                            End If

                        Case Else

                            Throw New Exception("No fue posible identificar la biblioteca o la base de datos en la que se almacena la configuracion de Subsets")
                    End Select
                Else
                    Throw New Exception("La configuracion que intento buscar es nula, u objeto no asignado")
                End If
            Catch ex As Exception
                ' Any exception, including the two raised above, is written to the console and
                ' then thrown again to the caller.
                Console.WriteLine("Error al obtener la configuracion de la tabla de verifcaciones. " & ex.Message)
                Throw ex
            End Try

            Return Nothing
        End Function

        ''' <summary>
        ''' Returns every header row unfiltered, or Nothing without raising when no header table
        ''' name is resolved.
        ''' </summary>
        Public Function GetSimpleHelpTable() As DataTable
            Dim oDatatable As DataTable = Nothing
            Dim di As New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim tblMaestra As String = di.GetHeaderTableName(BookName)
            Select Case tblMaestra
                Case Is <> String.Empty
                    oDatatable = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM [{0}]", tblMaestra), ConnectionString)
            End Select
            Return oDatatable
        End Function
        Public Function DeleteProcess(ByVal ProcessId As Integer) As Integer
            Dim di As New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim tblMaestra As String = di.GetDetailTableName(BookName)
            Select Case tblMaestra
                Case Is <> String.Empty
                    Return SqlHelper.ExecuteScalar(String.Format("DELETE FROM [{0}] WHERE " & Functions.PrimaryKey & " = {1}; SELECT @@ROWCOUNT", tblMaestra, ProcessId), ConnectionString)
            End Select

        End Function
        ''' <summary>
        ''' Returns the header rows whose Titulo contains the fixed phrase anywhere, or Nothing when
        ''' no header table name is resolved.
        ''' </summary>
        Public Function GetSimpleHelpTableActualizarProyectobyBiblioteca() As DataTable
            Dim oDatatable As DataTable = Nothing
            Dim di As New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim tblMaestra As String = di.GetHeaderTableName(BookName)
            Select Case tblMaestra
                Case Is <> String.Empty
                    oDatatable = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM [{0}] WHERE Titulo like '%Actualizar a Proyecto por Biblioteca (Recuperar Informacion)%'", tblMaestra), ConnectionString)
            End Select
            Return oDatatable
        End Function
#End Region
    End Class
End Namespace
