' Loads the general electronic-invoicing configuration from a single database row into a
' CLS_GeneralConfigInfo object. The constructor takes the connection string from the global
' configuration when one is set. Otherwise the caller must set ConnectionString before any query.
' GetGeneralConfiguracion finds the physical table for the catalog key through CLS_MAESTRA, reads
' its first row and copies each column onto the object it was given. Most columns are copied only
' when they are not DBNull, so values already on the object act as defaults. The parameterless
' overload uses this to default PSECFDI to UUID.
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer

Namespace eBook.DataLayer.Facturak


    Public Class CLS_GeneralConfigDAL
        ''' <summary>
        ''' Catalog key that CLS_MAESTRA and CLS_Conf_Bloq use to find this book's physical header
        ''' table and its book id.
        ''' </summary>
        Public Const BookName As String = "eFact_GralConfig"
        ''' <summary>
        ''' Stays Nothing when the global configuration is missing or its connection string is
        ''' empty; it must then be set before any method that queries.
        ''' </summary>
        Public Property ConnectionString As String

        Public Sub New()

            If [GLOBAL].CONFIG IsNot Nothing Then
                If Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
                    ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
                End If
            End If

        End Sub

        Public Function GetGeneralConfiguracion() As EntityObjects.Facturak.CLS_GeneralConfigInfo

            ' Seeds a new object with PSECFDI = UUID, so the result still carries UUID when the
            ' table has no rows or its PSECFDI column is DBNull.
            Return GetGeneralConfiguracion(New EntityObjects.Facturak.CLS_GeneralConfigInfo With {.PSECFDI = EntityObjects.Facturak.CLS_GeneralConfigInfo.ePSECFDI.UUID})

        End Function


        ''' <summary>
        ''' Creates a CLS_SqlCommandWithTransaction on the current ConnectionString; no return type
        ''' is declared, so callers receive it typed as Object.
        ''' </summary>
        Public Function getTransaction()

            Return New CLS_SqlCommandWithTransaction(ConnectionString)

        End Function


        ''' <summary>
        ''' Fills and returns the same instance that was passed in. With no rows, the object comes
        ''' back unchanged. A DBNull column leaves the matching property as it was, except
        ''' AppendTaxAlways and GenericPDF, which get fixed defaults.
        ''' </summary>
        Public Function GetGeneralConfiguracion(ByVal GeneralConfiguracionInfo As EntityObjects.Facturak.CLS_GeneralConfigInfo) As EntityObjects.Facturak.CLS_GeneralConfigInfo
            Try
                Dim maestraDAL As New eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = ConnectionString}
                ' The table name is resolved at run time from the catalog. An empty name means the
                ' book is not registered, and the method throws before it builds any query.
                Dim GeneralConfiguracionTableName As String = maestraDAL.GetHeaderTableName(BookName)

                If String.IsNullOrEmpty(GeneralConfiguracionTableName) Then
                    Throw New Exception("No se puede realizar la operación. No se encuentra el catalogo.")
                End If


                ' Every row is fetched, but only Rows(0) is read, so any further rows are ignored.
                Dim qry As String = String.Format("Select * FROM {0}", GeneralConfiguracionTableName)
                Dim DT As DataTable = SqlHelper.ExecuteDatatable(qry, ConnectionString)
                If DT IsNot Nothing AndAlso DT.Rows.Count > 0 Then
                    Dim row As DataRow = DT.Rows(0)

                    With GeneralConfiguracionInfo
                        ' Id, GenerarConFechaDeSistema and ModoAgenciasAuto are read without a
                        ' DBNull check, so the row must hold values in these columns or the
                        ' conversion or comparison raises an exception, which is rethrown to the
                        ' caller.
                        .Id = row("Id")

                        If Not IsDBNull(row("CFDVersion")) Then
                            .CFDVersion = CType(row("CFDVersion"), EntityObjects.Facturak.CLS_GeneralConfigInfo.eCFDVersion)
                        End If

                        ' Only a stored value of 1 gives True. For example, 0 or 2 both give
                        ' False. The GenerarConFechaDeSistema column feeds the
                        ' MostrarFhaGenerarCFD property.
                        .MostrarFhaGenerarCFD = IIf(row("GenerarConFechaDeSistema") = 1, True, False)

                        ' FechaContabilizacion is read only when the book is registered (a bookId
                        ' of 0 means it is not) and its dataset header schema has that column.
                        ' Reading a column the table lacks would throw.
                        Dim bookId As Integer = New eBOOK.DataLayer.CLS_Conf_Bloq().GetBookId(BookName)
                        If bookId <> 0 Then
                            Dim bookds As New eBOOK.DataLayer.Datasets.CLS_BookDataset(BookName, String.Empty)
                            If bookds.HeaderTable.Columns.Contains("FechaContabilizacion") Then
                                .FechaContabilizacion = IIf(row("FechaContabilizacion") = 1, True, False)
                            End If
                        End If

                        .ModoAgenciasAuto = IIf(row("ModoAgenciasAuto") = 1, True, False)

                        If Not IsDBNull(row("PSECFDI")) Then
                            .PSECFDI = CType(row("PSECFDI"), EntityObjects.Facturak.CLS_GeneralConfigInfo.ePSECFDI)
                        End If

                        ' This flag and the others written in this style are only ever set to
                        ' True. A stored 0 never clears a True that was already on the passed
                        ' object.
                        If Not IsDBNull(row("CFDIEnProduccion")) Then
                            If row("CFDIEnProduccion") = 1 Then
                                .CFDIEnProduccion = True
                            End If
                        End If

                        ' ToString turns DBNull into an empty string, so these text columns need
                        ' no null check. Trim removes surrounding spaces.
                        .UserName = row("UserName").ToString.Trim
                        .Password = row("Password").ToString.Trim
                        .ImportedDirectory = row("ImportedDirectory").ToString.Trim
                        .ImportInputDirectory = row("ImportInputDirectory").ToString.Trim
                        If Not IsDBNull(row("OldDaysAllowedForImport")) Then
                            ' Assigned through implicit conversion from the cell's Object. A value
                            ' that cannot convert to the property type raises an exception.
                            .OldDaysAllowedForImport = row("OldDaysAllowedForImport")
                        End If
                        If Not IsDBNull(row("AllowImportUnauthorized")) Then
                            If row("AllowImportUnauthorized") = 1 Then
                                .AllowImportUnauthorized = True
                            End If
                        End If
                        If Not IsDBNull(row("ImportCFDIdentity")) Then
                            If row("ImportCFDIdentity") = 1 Then
                                .ImportCFDIdentity = True
                            End If
                        End If
                        If Not IsDBNull(row("SendCFDIToMinetra")) Then
                            ' Unlike the set-only flags, this assignment writes both True and
                            ' False whenever the column is not null.
                            .SendCFDIToMinetra = IIf(row("SendCFDIToMinetra") = 1, True, False)
                        End If
                        If Not IsDBNull(row("ImportProcessPrefacturas")) Then
                            .ImportProcessPrefacturas = row("ImportProcessPrefacturas")
                        End If

                        If Not IsDBNull(row("ValidateforWebService")) Then
                            ' Inverted pattern: only a stored 0 writes False. Any other non-null
                            ' value, or DBNull, leaves the property as it was.
                            If row("ValidateforWebService") = 0 Then
                                .ValidateforWebService = False
                            End If
                        End If

                        If Not IsDBNull(row("NoDecimalesCFD")) Then
                            .NoDecimalesCFD = row("NoDecimalesCFD")
                        End If

                        ' Null becomes an empty string through ToString, as with the other text
                        ' columns.
                        .RegimenFiscal = row("RegimenFiscal").ToString.Trim

                        If Not IsDBNull(row("ValidateXMLforWebService")) Then
                            ' Same inverted pattern as ValidateforWebService. Only 0 clears the
                            ' flag.
                            If row("ValidateXMLforWebService") = 0 Then
                                .ValidateXMLforWebService = False
                            End If
                        End If
                        If Not IsDBNull(row("CxCContabilizaAutomatica")) Then
                            If row("CxCContabilizaAutomatica") = 1 Then
                                .CxCContabilizaAutomatica = True
                            End If
                        End If

                        If Not IsDBNull(row("HideExchangeRateXML")) Then
                            If row("HideExchangeRateXML") = 1 Then
                                .HideExchangeRateXML = True
                            End If
                        End If

                        ' These credential and identifier columns are copied as trimmed text, so a
                        ' null cell becomes an empty string.
                        .IdIntegrador = row("IdIntegrador").ToString.Trim
                        .Konesh_token = row("Konesh_token").ToString.Trim
                        .Konesh_cuenta = row("Konesh_cuenta").ToString.Trim
                        .Konesh_usuario = row("Konesh_usuario").ToString.Trim
                        .Konesh_password = row("Konesh_password").ToString.Trim

                        If Not IsDBNull(row("IdVistaFacturasFijas")) Then
                            .IdVistaFacturasFijas = row("IdVistaFacturasFijas")
                        End If

                        If Not IsDBNull(row("IdGuardataProject")) Then
                            .IdGuardataProject = row("IdGuardataProject")
                        End If
                        If Not IsDBNull(row("IsAutomaticSending2Guardata")) Then
                            If row("IsAutomaticSending2Guardata") = 1 Then
                                .IsAutomaticSending2Guardata = True
                            End If
                        End If
                        '03/09/2022 se agrego bandera para envio de XML y creacio  de regitros en digitalizador Facturak
                        If Not IsDBNull(row("IsDigitalizadorFacturak")) Then
                            If row("IsDigitalizadorFacturak") = 1 Then
                                .IsDigitalizadorFacturak = True
                            End If
                        End If
                        '09/12/2022 Se agrega valida si es digitalizador validaNET
                        If Not IsDBNull(row("IsDigitalizadorValidaNET")) Then
                            If row("IsDigitalizadorValidaNET") = 1 Then
                                .IsDigitalizadorValidaNET = True
                            End If
                        End If
                        If Not IsDBNull(row("ImportProcessSortBy")) Then
                            .ImportProcessSortBy = row("ImportProcessSortBy")
                        End If
                        If Not IsDBNull(row("SavePDFInDB")) Then
                            ' Assigned directly with implicit conversion rather than compared to
                            ' 1, so its stored value is whatever the property type accepts.
                            .SavePDFInDB = row("SavePDFInDB")
                        End If

                        If Not IsDBNull(row("FieldsOperation")) Then
                            .FieldsOperation = row("FieldsOperation")
                        End If

                        If Not IsDBNull(row("IsPDFRequired")) Then
                            If row("IsPDFRequired") = 1 Then
                                .IsPDFRequired = True
                            End If
                        End If
                        If Not IsDBNull(row("FormatOutputName")) Then
                            .FormatOutputName = row("FormatOutputName")
                        End If
                        If Not IsDBNull(row("IsAutoSendAcuse")) Then
                            .IsAutoSendAcuse = row("IsAutoSendAcuse")
                        End If
                        'startx 21-04-2023
                        If Not IsDBNull(row("SeEnviaAlGenerar")) Then
                            .SeEnviaAlGenerar = row("SeEnviaAlGenerar")
                        End If
                        'endx 21-04-2023
                        'startimg 04/12/2023
                        If Not IsDBNull(row("SeImprimeAlGenerar")) Then
                            .SeImprimeAlGenerar = row("SeImprimeAlGenerar")
                        End If
                        'endimg
                        'startx 01-03-2024
                        If Not IsDBNull(row("CierreDiarioActivo")) Then
                            .CierreDiarioActivo = row("CierreDiarioActivo")
                        End If
                        'endx 01-03-2024
                        'startx 06-06-2024
                        If Not IsDBNull(row("IdProjectHistorial")) Then
                            .IdProjectHistorial = row("IdProjectHistorial")
                        End If
                        'endx
                        'startx 07-06-2024
                        If Not IsDBNull(row("ConservaNombreOriginal")) Then
                            .ConservaNombreOriginal = row("ConservaNombreOriginal")
                        End If
                        'endx
                        'startx 12-10-2024
                        If Not IsDBNull(row("SeEnviaCC")) Then
                            .SeEnviaCC = row("SeEnviaCC")
                        End If
                        'endx
                        'startx  12/06/2024
                        If Not IsDBNull(row("ValInterna")) Then
                            .ValInterna = row("ValInterna")
                        End If
                        'endx
                        'startx 03-02-2025
                        If (Not IsDBNull(row("ValidarSoloEnSAT"))) Then
                            .ValidarSoloEnSAT = row("ValidarSoloEnSAT")
                        End If
                        'enx
                        'starx 17-07-2025 ValidaXML SINF
                        If (Not IsDBNull(row("IdSINFProject"))) Then
                            .IdSINFProject = row("IdSINFProject")
                        End If
                        'endx
                        'startx 28/08/2025
                        .CuentaPagoDefault = row("CuentaPagoDefault").ToString.Trim
                        'endx
                        'startx 07/11/2025 se agregan las validaciones a listas negras
                        If (Not IsDBNull(row("ValListas"))) Then
                            .ValListas = row("ValListas")
                        End If
                        'end

                        'startx 11/12/2025
                        If (Not IsDBNull(row("FeedBackProcess"))) Then
                            .FeedBackProcess = row("FeedBackProcess")
                        End If
                        'end

                        'startx 17-12-2025 Se agrega serie y control de nombre CFDI40_NC_Anticipo.xslt
                        If (Not IsDBNull(row("SerieNCAnticipo"))) Then
                            .SerieNCAnticipo = row("SerieNCAnticipo")
                        End If
                        ' Unlike most columns, DBNull here writes the default True, overwriting
                        ' whatever the passed object held.
                        If (Not IsDBNull(row("AppendTaxAlways"))) Then
                            .AppendTaxAlways = row("AppendTaxAlways")
                        Else
                            .AppendTaxAlways = True
                        End If
                        'endx

                        'startx 19-12-2025 Se agrega bandera para pdf generico
                        If (Not IsDBNull(row("GenericPDF"))) Then
                            .GenericPDF = row("GenericPDF")
                        Else
                            ' A null GenericPDF always writes False, again overwriting any value
                            ' on the incoming object.
                            .GenericPDF = False
                        End If
                        'endx

                        'startx 20-10-2025 Agregando la propiedad faltante
                        If (Not IsDBNull(row("idCxCProcesoDeContabilizacion"))) Then
                            .idCxCProcesoDeContabilizacion = row("idCxCProcesoDeContabilizacion")
                        End If
                        'endx

                        If (Not IsDBNull(row("SeriePAGDefault"))) Then
                            .SeriePAGDefault = row("SeriePAGDefault")
                        End If

                        If (Not IsDBNull(row("TipoPagoClientes"))) Then
                            .TipoPagoClientes = row("TipoPagoClientes")
                        End If

                        If (Not IsDBNull(row("CorreosPago"))) Then
                            .CorreosPago = row("CorreosPago")
                        End If

                        If (Not IsDBNull(row("PSECFDIconsultas"))) Then
                            .PSECFDIconsultas = row("PSECFDIconsultas")
                        End If

                        If (Not IsDBNull(row("CuentasPropinas"))) Then
                            .CuentasPropinas = row("CuentasPropinas")
                        End If

                    End With
                End If
                ' The same object is returned whether or not a row was found.
                Return GeneralConfiguracionInfo
            Catch ex As Exception
                Throw ex
            End Try

        End Function

    End Class

End Namespace
