''' <summary>
''' Objeto de acceso a datos Companía
''' </summary>
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.PROCNASA.DataAccess
Namespace eBook.DataLayer.DefaultBooks
    ''' <summary>
    ''' Reads and writes the company record kept in the book named by m_BookNamePrefix. The physical
    ''' table is looked up at run time from that prefix. The same thirteen column names are used
    ''' both to read a row into CLS_CompaniaInfo and to write one back.
    ''' </summary>
    Public Class CLS_CompaniaDAO
        Inherits CLS_BaseDataObject
        '' Se inicia el DAO especificando los nombres válidos de libro.

        Public Const m_BookNamePrefix As String = "eFact_CompanyInfo"

        ''' <summary>
        ''' Obtiene la información de Compañía de la empresa
        ''' </summary>
        ''' <returns>Objeto Clase CLS_CompaniaInfo</returns>
        Public Function GetCompaniaInfo() As CLS_CompaniaInfo
            ' tmpComp stays Nothing unless a row is found. Callers therefore get Nothing, not an
            ' empty object, when the query returns no table or no rows.
            Dim tCompania As DataTable = Nothing
            Dim c As DataRow = Nothing
            Dim tmpComp As CLS_CompaniaInfo = Nothing
            Try
                ' The row comes from GetCompaniaInfoAsTable, so only rows with st = 1 can be
                ' mapped here.
                tCompania = GetCompaniaInfoAsTable()
                If Not tCompania Is Nothing Then
                    If tCompania.Rows.Count > 0 Then
                        ' Only the first row is mapped and any further rows with st = 1 are
                        ' ignored. The query has no ORDER BY, so the database decides which row
                        ' comes first.
                        c = tCompania.Rows(0)
                        tmpComp = New CLS_CompaniaInfo
                        With tmpComp
                            ' ID must hold a value CInt can convert; otherwise the conversion
                            ' throws and the Catch below wraps the error.
                            .Id = CInt(c("ID"))
                            ' ToString turns a DBNull column into an empty string, so a missing
                            ' text column comes back as "" instead of failing.
                            .Rfc = c("RFC").ToString
                            .RazonSocial = c("RAZONSOCIAL").ToString
                            ' DomicilioFical is written through directly, so it must not be
                            ' Nothing at this point or this line throws.
                            .DomicilioFical.Calle = c("CALLE").ToString
                            .DomicilioFical.noExterior = c("NUMEROEXTERIOR").ToString
                            .DomicilioFical.noInterior = c("NUMEROINTERIOR").ToString
                            .DomicilioFical.Colonia = c("COLONIA").ToString
                            .DomicilioFical.Localidad = c("LOCALIDAD").ToString
                            .DomicilioFical.Municipio = c("MUNICIPIO").ToString
                            .DomicilioFical.Estado = c("ESTADO").ToString
                            .DomicilioFical.Pais = c("PAIS").ToString
                            .DomicilioFical.CodigoPostal = c("CODIGOPOSTAL").ToString
                            .DomicilioFical.Referencia = c("REFERENCIA").ToString
                            .Telefono = c("TELEFONO").ToString
                        End With
                    End If
                End If

                Return tmpComp
            Catch ex As Exception
                ' Only the message of the original error is carried into the new exception.
                Throw New Exception(String.Format("Error al obtener los datos de la Empresa, Error: {0}", ex.Message))
            End Try
        End Function
        ''' <summary>
        ''' Obtiene la información de la empresa en forma de Tabla DataTable
        ''' </summary>
        ''' <returns>Objeto Clase DataTable con la información de la empresa.</returns>
        Public Function GetCompaniaInfoAsTable() As DataTable
            Dim strSQL As String
            Try
                ' A new CLS_MAESTRA is created with this object's connection string. It maps the
                ' book prefix to the actual header table name, which is then placed into the SQL
                ' text.
                Dim CLSHeaders As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
                Dim strTblHeaders As String = CLSHeaders.GetHeaderTableName(m_BookNamePrefix)
                ' Every column of the rows with st = 1 is selected, and GetCompaniaInfo reads
                ' those columns by name.
                strSQL = String.Format( _
                                        "SELECT " & vbCrLf &
                                        " * " & vbCrLf &
                                        " FROM {0} " & vbCrLf &
                                        " WHERE " & vbCrLf &
            " st = 1 " & vbCrLf, strTblHeaders)

                Dim tResultado As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(strSQL, Me.ConnectionString)

                Return tResultado
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Obtiene el esquema de la información regresada por el libro de compañias.
        ''' </summary>
        ''' <returns>Objeto Clase DataTable con la estructura del libro Tabla de Compañía</returns>
        Public Function GetCompaniaTableSchema() As DataTable
            ' The schema lookup is handed to the shared Functions helper with the same prefix. It
            ' therefore describes the same book that the other methods read and write.
            Return CoreFoundation.eBOOK.DataLayer.Functions.getTableSchema(m_BookNamePrefix)
        End Function

        ''' <summary>
        ''' Obtiene el número de documento de compañía     
        ''' </summary>
        ''' <returns>Número de documento insertado</returns>
        Public Function GetDocumentNumber() As Integer
            Dim CLSHeaders As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
            Dim strTblHeaders As String = CLSHeaders.GetHeaderTableName(m_BookNamePrefix)

            ' Sorting DOC in descending order and taking the top row gives the largest document
            ' number among rows with ST = 1. For DOC values 3, 7 and 5 the result is 7.
            Dim strSQL As String = String.Format("select top 1 doc " _
                                                                            & "from {0} " _
                                                                            & "where ST = 1 " _
                                                                            & " Order by DOC desc", strTblHeaders)
            Dim result As Object = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteScalar(strSQL, Me.ConnectionString)
            ' If the result is Nothing, is not numeric, or is 0 or below, no Return runs. The
            ' function then reaches its end, and Visual Basic returns the Integer default of 0.
            If Not result Is Nothing Then
                If IsNumeric(result) Then
                    If CInt(result) > 0 Then
                        Return CInt(result)
                    End If
                End If
            End If
        End Function
        ''' <summary>
        ''' Insert a new Company record and Returns the Id of Inserted Record
        ''' </summary>
        ''' <param name="CompaniaInfo">Object Class CLS_CompaniaInfo to insert</param>
        ''' <returns>Id of inserted Record</returns>
        ''' <remarks></remarks>
        Public Function Insert(ByVal CompaniaInfo As CLS_CompaniaInfo) As Integer
            Try
                ' Each field name matches a column that GetCompaniaInfo reads, and every value is
                ' sent as text. Id is left out because the new id comes back from the insert.
                Dim tFields As New List(Of CLS_FieldValues)
                With CompaniaInfo
                    tFields.Add(New CLS_FieldValues("RFC", .Rfc, ModEnums.FieldType.Texto))
                    tFields.Add(New CLS_FieldValues("RAZONSOCIAL", .RazonSocial, ModEnums.FieldType.Texto))
                    tFields.Add(New CLS_FieldValues("CALLE", .DomicilioFical.Calle, ModEnums.FieldType.Texto))
                    tFields.Add(New CLS_FieldValues("NUMEROEXTERIOR", .DomicilioFical.noExterior, ModEnums.FieldType.Texto))
                    tFields.Add(New CLS_FieldValues("NUMEROINTERIOR", .DomicilioFical.noInterior, ModEnums.FieldType.Texto))
                    tFields.Add(New CLS_FieldValues("COLONIA", .DomicilioFical.Colonia, ModEnums.FieldType.Texto))
                    tFields.Add(New CLS_FieldValues("LOCALIDAD", .DomicilioFical.Localidad, ModEnums.FieldType.Texto))
                    tFields.Add(New CLS_FieldValues("MUNICIPIO", .DomicilioFical.Municipio, ModEnums.FieldType.Texto))
                    tFields.Add(New CLS_FieldValues("ESTADO", .DomicilioFical.Estado, ModEnums.FieldType.Texto))
                    tFields.Add(New CLS_FieldValues("PAIS", .DomicilioFical.Pais, ModEnums.FieldType.Texto))
                    tFields.Add(New CLS_FieldValues("CODIGOPOSTAL", .DomicilioFical.CodigoPostal, ModEnums.FieldType.Texto))
                    tFields.Add(New CLS_FieldValues("REFERENCIA", .DomicilioFical.Referencia, ModEnums.FieldType.Texto))
                    tFields.Add(New CLS_FieldValues("TELEFONO", .Telefono, ModEnums.FieldType.Texto))
                End With

                ' Nothing is passed as the third argument of InsertinBook, and the id it returns
                ' is handed back to the caller.
                Dim NewId As Integer = CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(m_BookNamePrefix, tFields, Nothing)
                Return NewId
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Actualiza la información de la empresa
        ''' </summary>
        ''' <param name="CompaniaInfo">Objeto Clase CLS_CompaniaInfo con la información de la empresa a actualizar.</param>
        ''' <returns>Número de renglón actualizado</returns>
        Public Function Update(ByVal CompaniaInfo As CLS_CompaniaInfo) As Integer
            Try
                ' This is the same field list as Insert. Keep the two lists and the reads in
                ' GetCompaniaInfo in step when a column is added.
                Dim tFields As New List(Of CLS_FieldValues)
                With CompaniaInfo
                    tFields.Add(New CLS_FieldValues("RFC", .Rfc, ModEnums.FieldType.Texto))
                    tFields.Add(New CLS_FieldValues("RAZONSOCIAL", .RazonSocial, ModEnums.FieldType.Texto))
                    tFields.Add(New CLS_FieldValues("CALLE", .DomicilioFical.Calle, ModEnums.FieldType.Texto))
                    tFields.Add(New CLS_FieldValues("NUMEROEXTERIOR", .DomicilioFical.noExterior, ModEnums.FieldType.Texto))
                    tFields.Add(New CLS_FieldValues("NUMEROINTERIOR", .DomicilioFical.noInterior, ModEnums.FieldType.Texto))
                    tFields.Add(New CLS_FieldValues("COLONIA", .DomicilioFical.Colonia, ModEnums.FieldType.Texto))
                    tFields.Add(New CLS_FieldValues("LOCALIDAD", .DomicilioFical.Localidad, ModEnums.FieldType.Texto))
                    tFields.Add(New CLS_FieldValues("MUNICIPIO", .DomicilioFical.Municipio, ModEnums.FieldType.Texto))
                    tFields.Add(New CLS_FieldValues("ESTADO", .DomicilioFical.Estado, ModEnums.FieldType.Texto))
                    tFields.Add(New CLS_FieldValues("PAIS", .DomicilioFical.Pais, ModEnums.FieldType.Texto))
                    tFields.Add(New CLS_FieldValues("CODIGOPOSTAL", .DomicilioFical.CodigoPostal, ModEnums.FieldType.Texto))
                    tFields.Add(New CLS_FieldValues("REFERENCIA", .DomicilioFical.Referencia, ModEnums.FieldType.Texto))
                    tFields.Add(New CLS_FieldValues("TELEFONO", .Telefono, ModEnums.FieldType.Texto))
                End With

                ' CompaniaInfo.Id selects the record to update, so it must carry the id of an
                ' existing row, such as one read by GetCompaniaInfo or returned by Insert.
                ' UpdateinBook's result is returned unchanged.
                Dim TotalRows As Integer = CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(m_BookNamePrefix, tFields, Nothing, CompaniaInfo.Id)
                Return TotalRows
            Catch ex As Exception
                ' Any failure from building the list or from UpdateinBook is thrown on to the
                ' caller rather than handled here.
                Throw ex
            End Try

        End Function
    End Class
End Namespace
