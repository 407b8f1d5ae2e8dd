Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer

Namespace eBook.DataLayer.InternalBooks

    ''' <summary>
    ''' Data access for ProgramParameters records. Every method that reaches its catch block
    ''' rethrows a new plain Exception whose message is ERROR_MESSAGE formatted with the original
    ''' message, and the original exception is not attached as InnerException.
    ''' </summary>
    Public Class CLS_ProgramParametersDAL
#Region "Constants"
        'Definicion de constante de nombre de tabla cabecera
        Public Const BookName As String = "ProgramParameters"
#End Region

#Region "Attributes"
        'objeto de tipo string que almacenara el nombre de tabla cabecera
        Private _strTableName As String
        'objeto de tipo string que almacenara la cadena de conexion
        Private _strConnectionString As String
#End Region

#Region "Constructors"
        ''' <summary>
        ''' constructor de la clase
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            'inicializando nombre de tabla cabecera
            _strTableName = GetHeaderTableName(BookName)
            'inicializando cadena de conexion por defecto
            If (Not PROCNASA.[GLOBAL].CONFIG Is Nothing) Then
                ' The connection string is taken from the global config only when the config
                ' exists and its value is non-empty. Otherwise ConnectionString stays Nothing
                ' until a caller assigns it, and every query uses whatever it holds at call time.
                If Not String.IsNullOrEmpty(PROCNASA.[GLOBAL].CONFIG.SystemConnectionString) Then
                    ConnectionString = PROCNASA.[GLOBAL].CONFIG.SystemConnectionString
                End If
            End If
        End Sub
#End Region

#Region "PublicProperties"

        ''' <summary>
        ''' obtiene o establece la cadena de conexion actual
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property ConnectionString As String
            Get
                Return _strConnectionString
            End Get
            Set(value As String)
                _strConnectionString = value
            End Set
        End Property
#End Region

#Region "PublicFunctions"
        ''' <summary>
        ''' devuelve un objeto de la entidad a partir de los datos contenidos en el objeto Datarow de la base de par√°metros
        ''' </summary>
        ''' <param name="Row">Objeto Datarow que se utilizara para extraer los valores y construir el objeto entidad</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetEntityObjects(ByVal Row As DataRow) As CLS_ProgramParametersInfo
            Dim enProgramParametersInfo As CLS_ProgramParametersInfo = Nothing

            Try
                ' A Nothing row gives Nothing back instead of raising an error.
                If Not (Row Is Nothing) Then
                    Dim enProgramParametersInfoTmp As New CLS_ProgramParametersInfo

                    ' Each column is copied only when it is not DBNull, so null columns leave the
                    ' property with the value the new entity starts with. A row that lacks one of
                    ' these columns makes the indexer throw, which surfaces as the wrapped error
                    ' below.
                    With enProgramParametersInfoTmp
                        'Mapeando el resultado del datareader con la propiedad ProgramParametersInfo.Comparator de la clase Info
                        If Not IsDBNull(Row("COMPARATOR")) Then
                            .Comparator = CType(Row("COMPARATOR"), String)
                        End If
                        'Mapeando el resultado del datareader con la propiedad ProgramParametersInfo.Description de la clase Info
                        If Not IsDBNull(Row("DESCRIPTION")) Then
                            .Description = CType(Row("DESCRIPTION"), String)
                        End If
                        'Mapeando el resultado del datareader con la propiedad ProgramParametersInfo.Id de la clase Info
                        If Not IsDBNull(Row("ID")) Then
                            .Id = CType(Row("ID"), Integer)
                        End If
                        'Mapeando el resultado del datareader con la propiedad ProgramParametersInfo.Name de la clase Info
                        If Not IsDBNull(Row("NAME")) Then
                            .Name = CType(Row("NAME"), String)
                        End If
                        'Mapeando el resultado del datareader con la propiedad ProgramParametersInfo.DefaultValue de la clase Info
                        If Not IsDBNull(Row("DEFAULTVALUE")) Then
                            .DefaultValue = CType(Row("DEFAULTVALUE"), String)
                        End If
                        'Mapeando el resultado del datareader con la propiedad ProgramParametersInfo.EnvironmentVariable de la clase Info
                        If Not IsDBNull(Row("ENVIRONMENTVARIABLE")) Then
                            .EnvironmentVariable = CType(Row("ENVIRONMENTVARIABLE"), Integer)
                        End If
                        'Mapeando el resultado del datareader con la propiedad ProgramParametersInfo.FieldType de la clase Info
                        If Not IsDBNull(Row("FIELDTYPE")) Then
                            .FieldType = CType(Row("FIELDTYPE"), String)
                        End If
                        'Mapeando el resultado del datareader con la propiedad ProgramParametersInfo.IdHelp de la clase Info
                        If Not IsDBNull(Row("IDHELP")) Then
                            .IdHelp = CType(Row("IDHELP"), Integer)
                        End If
                        'Mapeando el resultado del datareader con la propiedad ProgramParametersInfo.ProcedureId de la clase Info
                        If Not IsDBNull(Row("PROCEDUREID")) Then
                            .ProcedureId = CType(Row("PROCEDUREID"), Integer)
                        End If
                        'Mapeando el resultado del datareader con la propiedad ProgramParametersInfo.Mandatory de la clase Info
                        If Not IsDBNull(Row("MANDATORY")) Then
                            ' Mandatory and Read_Only are read back as Boolean, matching the 1 or
                            ' 0 that Insert and Update write.
                            .Mandatory = CType(Row("MANDATORY"), Boolean)
                        End If
                        'Mapeando el resultado del datareader con la propiedad ProgramParametersInfo.Read_Only de la clase Info
                        If Not IsDBNull(Row("READ_ONLY")) Then
                            .Read_Only = CType(Row("READ_ONLY"), Boolean)
                        End If
                        'Mapeando el resultado del datareader con la propiedad ProgramParametersInfo.Type de la clase Info
                        If Not IsDBNull(Row("TYPE")) Then
                            .Type = CType(Row("TYPE"), String)
                        End If

                    End With
                    enProgramParametersInfo = enProgramParametersInfoTmp
                End If
            Catch ex As Exception
                Dim strErrMsg As String = String.Format(My.Resources.ERROR_MESSAGE, ex.Message)
                Console.WriteLine(strErrMsg)
                Throw New Exception(strErrMsg)
            End Try

            Return enProgramParametersInfo

        End Function

        ''' <summary>
        ''' devuelve un objeto de la entidad a partir de los datos contenidos en la base de datos de parametros
        ''' </summary>
        ''' <param name="Id">Identificador de la tabla a ubicar</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetEntityObjects(ByVal Id As Integer) As CLS_ProgramParametersInfo
            Dim enProgramParametersInfo As CLS_ProgramParametersInfo = Nothing
            Dim tbProgramParametersInfo As DataTable = Nothing

            Try
                ' An Id of zero or below skips the query and returns Nothing without an error.
                If Id > 0 Then
                    If Not String.IsNullOrEmpty(_strTableName) Then
                        tbProgramParametersInfo = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format(PROCNASATransactions.ConsultarCabeceras, _strTableName, Id.ToString), ConnectionString)

                        If Not (tbProgramParametersInfo Is Nothing) Then
                            ' If the query returns several rows, only the first is used.
                            If tbProgramParametersInfo.Rows.Count > 0 Then enProgramParametersInfo = GetEntityObjects(tbProgramParametersInfo.Rows.Item(0))
                        End If
                    Else
                        ' _strTableName is empty at this point, so the formatted message carries
                        ' no table name.
                        Throw New Exception(String.Format(My.Resources.SQL_HEADERS_PROPERTY_MISSING, _strTableName))
                    End If
                End If
            Catch ex As Exception
                Dim strErrMsg As String = String.Format(My.Resources.ERROR_MESSAGE, ex.Message)
                Console.WriteLine(strErrMsg)
                Throw New Exception(strErrMsg)
            End Try

            Return enProgramParametersInfo
        End Function

        ''' <summary>
        ''' devuelve un objeto de la entidad a partir de los datos contenidos en la base de datos de parametros
        ''' </summary>
        ''' <param name="Name"></param>
        ''' <param name="ProcedureId"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetEntityObjects(ByVal Name As String, ByVal ProcedureId As Integer) As CLS_ProgramParametersInfo
            Dim enProgramParametersInfo As CLS_ProgramParametersInfo = Nothing
            Dim tbProgramParametersInfo As DataTable = Nothing

            Try
                ' An empty or Nothing name skips the query and returns Nothing.
                If Not String.IsNullOrEmpty(Name) Then
                    If Not String.IsNullOrEmpty(_strTableName) Then
                        ' Single quotes in the name are doubled so the value stays inside its
                        ' quoted SQL text literal; for example, a name written as it's is sent as
                        ' it''s. ProcedureId goes into the query as text, so the name is matched
                        ' within that procedure.
                        tbProgramParametersInfo = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format(PROCNASATransactions.ConsultarCabecerasCampoString, _strTableName, Name.Replace("'", "''"), ProcedureId.ToString), ConnectionString)
                        If Not tbProgramParametersInfo Is Nothing Then
                            ' Only the first matching row is mapped.
                            If tbProgramParametersInfo.Rows.Count > 0 Then enProgramParametersInfo = GetEntityObjects(tbProgramParametersInfo.Rows.Item(0))
                        End If
                    Else
                        Throw New Exception(String.Format(My.Resources.SQL_HEADERS_PROPERTY_MISSING, _strTableName))
                    End If
                End If
            Catch ex As Exception
                Dim strErrMsg As String = String.Format(My.Resources.ERROR_MESSAGE, ex.Message)
                Console.WriteLine(strErrMsg)
                Throw New Exception(strErrMsg)
            End Try

            Return enProgramParametersInfo

        End Function

        ''' <summary>
        ''' devuelve un objeto de la entidad a partir de los datos contenidos en la base de datos de parametros
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetEntityObjects() As List(Of CLS_ProgramParametersInfo)
            Dim enListProgramParametersInfo As List(Of CLS_ProgramParametersInfo) = Nothing

            Try
                Dim enList = New List(Of CLS_ProgramParametersInfo)
                If Not String.IsNullOrEmpty(_strTableName) Then
                    Dim tbListProgramParametersInfo = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format(PROCNASATransactions.ConsultarTodasCabeceras, _strTableName), ConnectionString)
                    ' When the query gives no rows, the method returns Nothing rather than an
                    ' empty list, so callers must test for Nothing before iterating.
                    If (Not tbListProgramParametersInfo Is Nothing) AndAlso tbListProgramParametersInfo.Rows.Count <> 0 Then

                        For Each dtrowTmp As DataRow In tbListProgramParametersInfo.Rows
                            ' Each row goes through the DataRow overload, so one row that fails to
                            ' map aborts the whole list.
                            enList.Add(GetEntityObjects(dtrowTmp))
                        Next
                        enListProgramParametersInfo = enList
                    End If
                Else
                    ' This message is formatted with BookName, while the single-record lookups
                    ' format theirs with _strTableName.
                    Throw New Exception(String.Format(My.Resources.SQL_HEADERS_PROPERTY_MISSING, BookName))
                End If
            Catch ex As Exception
                Dim strErrMsg As String = String.Format(My.Resources.ERROR_MESSAGE, ex.Message)
                Console.WriteLine(strErrMsg)
                Throw New Exception(strErrMsg)
            End Try

            Return enListProgramParametersInfo
        End Function

        ''' <summary>
        ''' devuelve una lista de la entidad a partir de los datos contenidos en la base de datos de parametros
        ''' </summary>
        ''' <param name="Id"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetEntityObjectsList(ByVal Id As Integer) As List(Of CLS_ProgramParametersInfo)
            Dim enListProgramParametersInfo As List(Of CLS_ProgramParametersInfo) = Nothing

            Try
                Dim enList = New List(Of CLS_ProgramParametersInfo)
                If Not String.IsNullOrEmpty(_strTableName) Then
                    ' Id is formatted straight into the query text with no range check, unlike the
                    ' single lookup by Id, which skips values of zero or below.
                    Dim tbListProgramParametersInfo = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format(PROCNASATransactions.ConsultarAventajadoParaTablaCabeceras, _strTableName, Id), ConnectionString)
                    ' As with the full list, no rows means Nothing is returned, not an empty list.
                    If (Not tbListProgramParametersInfo Is Nothing) AndAlso tbListProgramParametersInfo.Rows.Count <> 0 Then

                        For Each dtrowTmp As DataRow In tbListProgramParametersInfo.Rows
                            enList.Add(GetEntityObjects(dtrowTmp))
                        Next
                        enListProgramParametersInfo = enList
                    End If
                Else
                    Throw New Exception(String.Format(My.Resources.SQL_HEADERS_PROPERTY_MISSING, BookName))
                End If
            Catch ex As Exception
                Dim strErrMsg As String = String.Format(My.Resources.ERROR_MESSAGE, ex.Message)
                Console.WriteLine(strErrMsg)
                Throw New Exception(strErrMsg)
            End Try

            Return enListProgramParametersInfo

        End Function

        ''' <summary>
        ''' inserta un registro en la entidad cabecera de la base de datos de parametros
        ''' </summary>
        ''' <param name="ProgramParametersInfo"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Insert(ByVal ProgramParametersInfo As CLS_ProgramParametersInfo) As Integer
            ' Stays 0 when ProgramParametersInfo is Nothing, so a result of 0 can also mean that
            ' no insert was attempted.
            Dim intProgramParametersInfoId As Integer

            Try
                If Not ProgramParametersInfo Is Nothing Then

                    ' Every field is added whether or not it is set. Mandatory and Read_Only are
                    ' sent as 1 or 0, so True becomes 1 and False becomes 0.
                    Dim oListFieldValues = New List(Of CLS_FieldValues)

                    With ProgramParametersInfo
                        'Agregar al objeto de lista de valores para insertar
                        oListFieldValues.Add(New CLS_FieldValues("COMPARATOR", .Comparator, FieldType.Texto))
                        'Agregar al objeto de lista de valores para insertar
                        oListFieldValues.Add(New CLS_FieldValues("DESCRIPTION", .Description, FieldType.Texto))
                        'Agregar al objeto de lista de valores para insertar
                        oListFieldValues.Add(New CLS_FieldValues("NAME", .Name, FieldType.Texto))
                        'Agregar al objeto de lista de valores para insertar
                        oListFieldValues.Add(New CLS_FieldValues("DEFAULTVALUE", .DefaultValue, FieldType.Texto))
                        'Agregar al objeto de lista de valores para insertar
                        oListFieldValues.Add((New CLS_FieldValues("ENVIRONMENTVARIABLE", .EnvironmentVariable, FieldType.Numero)))
                        'Agregar al objeto de lista de valores para insertar
                        oListFieldValues.Add(New CLS_FieldValues("FIELDTYPE", .FieldType, FieldType.Texto))
                        'Agregar al objeto de lista de valores para insertar
                        oListFieldValues.Add((New CLS_FieldValues("IDHELP", .IdHelp, FieldType.Numero)))
                        'Agregar al objeto de lista de valores para insertar
                        oListFieldValues.Add((New CLS_FieldValues("PROCEDUREID", .ProcedureId, FieldType.Numero)))
                        'Agregar al objeto de lista de valores para insertar
                        oListFieldValues.Add((New CLS_FieldValues("MANDATORY", IIf(.Mandatory, 1, 0), FieldType.Numero)))
                        'Agregar al objeto de lista de valores para insertar
                        oListFieldValues.Add(New CLS_FieldValues("READ_ONLY", IIf(.Read_Only, 1, 0), FieldType.Texto))
                        'Agregar al objeto de lista de valores para insertar
                        oListFieldValues.Add(New CLS_FieldValues("TYPE", .Type, FieldType.Texto))

                    End With

                    ' The book name is passed here, not _strTableName. The returned value becomes
                    ' the method result.
                    intProgramParametersInfoId = InsertinBook(BookName, oListFieldValues, Nothing)

                End If
            Catch ex As Exception
                Dim strErrMsg As String = String.Format(My.Resources.ERROR_MESSAGE, ex.Message)
                Console.WriteLine(strErrMsg)
                Throw New Exception(strErrMsg)
            End Try

            Return intProgramParametersInfoId

        End Function

        ''' <summary>
        ''' Actualiza un registro de la entidad cabecera de la base de datos de par√°metros
        ''' </summary>
        ''' <param name="ProgramParametersInfo"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Update(ByVal ProgramParametersInfo As CLS_ProgramParametersInfo) As Integer
            ' Stays 0 when ProgramParametersInfo is Nothing, because no update call is made.
            Dim intProgramParametersInfoUpdatedId As Integer

            Try
                If Not ProgramParametersInfo Is Nothing Then
                    ' Each column is listed, not only the changed ones, so the stored row takes
                    ' every value the entity carries.
                    Dim oListFields = New List(Of CLS_FieldValues)

                    With ProgramParametersInfo
                        'Agregar al objeto de lista de valores para actualizar
                        oListFields.Add(New CLS_FieldValues("COMPARATOR", .Comparator, FieldType.Texto))
                        'Agregar al objeto de lista de valores para actualizar
                        oListFields.Add(New CLS_FieldValues("DESCRIPTION", .Description, FieldType.Texto))
                        'Agregar al objeto de lista de valores para actualizar
                        oListFields.Add(New CLS_FieldValues("NAME", .Name, FieldType.Texto))
                        'Agregar al objeto de lista de valores para actualizar
                        oListFields.Add(New CLS_FieldValues("DEFAULTVALUE", .DefaultValue, FieldType.Texto))
                        'Agregar al objeto de lista de valores para actualizar
                        oListFields.Add((New CLS_FieldValues("ENVIRONMENTVARIABLE", .EnvironmentVariable, FieldType.Numero)))
                        'Agregar al objeto de lista de valores para actualizar
                        oListFields.Add(New CLS_FieldValues("FIELDTYPE", .FieldType, FieldType.Texto))
                        'Agregar al objeto de lista de valores para actualizar
                        oListFields.Add((New CLS_FieldValues("IDHELP", .IdHelp, FieldType.Numero)))
                        'Agregar al objeto de lista de valores para actualizar
                        oListFields.Add((New CLS_FieldValues("PROCEDUREID", .ProcedureId, FieldType.Numero)))
                        'Agregar al objeto de lista de valores para actualizar
                        oListFields.Add((New CLS_FieldValues("MANDATORY", IIf(.Mandatory, 1, 0), FieldType.Numero)))
                        'Agregar al objeto de lista de valores para actualizar
                        oListFields.Add(New CLS_FieldValues("READ_ONLY", IIf(.Read_Only, 1, 0), FieldType.Texto))
                        'Agregar al objeto de lista de valores para actualizar
                        oListFields.Add(New CLS_FieldValues("TYPE", .Type, FieldType.Texto))

                    End With

                    ' The row to update is picked by ProgramParametersInfo.Id.
                    intProgramParametersInfoUpdatedId = UpdateinBook(BookName, oListFields, Nothing, ProgramParametersInfo.Id)
                End If
            Catch ex As Exception
                Dim strErrMsg As String = String.Format(My.Resources.ERROR_MESSAGE, ex.Message)
                Console.WriteLine(strErrMsg)
                Throw New Exception(strErrMsg)
            End Try

            Return intProgramParametersInfoUpdatedId

        End Function

        ''' <summary>
        '''  Elimina un registro de la entidad cabecera de la base de datos de parametros
        ''' </summary>
        ''' <param name="Id"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Delete(ByVal Id As Integer) As Integer

            Try
                If Not String.IsNullOrEmpty(_strTableName) Then
                    Dim intNumAffected As Integer

                    ' The scalar result is converted to Integer. If the call returns Nothing, it
                    ' converts to 0, and a DBNull result makes the conversion throw into the catch
                    ' below. Id is not range-checked before the delete runs.
                    intNumAffected = CType(PROCNASA.DataAccess.SqlHelper.ExecuteScalar(String.Format(PROCNASATransactions.EliminarCabecera, _strTableName, Id), ConnectionString), Integer)
                    Return intNumAffected
                Else
                    Throw New Exception(String.Format(My.Resources.SQL_HEADERS_PROPERTY_MISSING, BookName))
                End If

            Catch ex As Exception
                Dim strErrMsg As String = String.Format(My.Resources.ERROR_MESSAGE, ex.Message)
                Console.WriteLine(strErrMsg)
                Throw New Exception(strErrMsg)

            End Try
        End Function

        Public Function GetSimpleTableHelp() As DataTable
            Dim tbResult As DataTable
            tbResult = Nothing
            Try

                ' When the table name is empty, Nothing is returned.
                If Not String.IsNullOrEmpty(_strTableName) Then
                    tbResult = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format(PROCNASATransactions.ConsultarTablaSimple, _strTableName), ConnectionString)

                End If

            Catch ex As Exception
                Dim strErrMsg As String = String.Format(My.Resources.ERROR_MESSAGE, ex.Message)
                Console.WriteLine(strErrMsg)
                Throw New Exception(strErrMsg)
            End Try

            Return tbResult


        End Function


#End Region
    End Class
End Namespace
