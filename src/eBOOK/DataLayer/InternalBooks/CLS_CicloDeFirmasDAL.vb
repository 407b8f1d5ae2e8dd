' Provides read and write access to the signature-cycle table and to the process table it points
' at. The constructor takes the connection string from the global configuration and looks up the
' physical table name through CLS_MAESTRA using BookName. Reads build SQL text with String.Format,
' run it through SqlHelper, and map rows with GetEntityObject(Row). Inserts and updates instead
' pass a CLS_FieldValues list to Functions.InsertinBook and UpdateinBook. Every query method
' depends on the constructor having filled both ConnectionString and _HeaderTableName.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer

Namespace eBook.DataLayer.InternalBooks
    Public Class CLS_CicloDeFirmasDAL

        ''' <summary>
        ''' Book key used to resolve the header table name in the constructor and to address
        ''' InsertinBook and UpdateinBook.
        ''' </summary>
        Public Const BookName As String = "iCicloDeFirmas"

        Public Const BookName2 As String = "ProceduresDb"

        ''' <summary>
        ''' Stays empty when the configuration or its connection string is missing, so every query
        ''' built from it would then target "[]".
        ''' </summary>
        Private _HeaderTableName As String = String.Empty
        ''' <summary>
        ''' Set by the constructor from the global configuration, but public so a caller can point
        ''' the instance at another database afterwards.
        ''' </summary>
        Public Property ConnectionString As String

        Public Sub New()
            ' Leaves both ConnectionString and _HeaderTableName unset when no configuration is
            ' loaded.
            If LORVAVEX.PROCNASA.[GLOBAL].CONFIG Is Nothing Then Exit Sub

            If Not String.IsNullOrEmpty(LORVAVEX.PROCNASA.[GLOBAL].CONFIG.SystemConnectionString) Then
                Me.ConnectionString = LORVAVEX.PROCNASA.[GLOBAL].CONFIG.SystemConnectionString

                'Asignando la tabla con la que trabajará el objeto
                '----------------------------------------------------------------------
                Dim m As CLS_MAESTRA = New CLS_MAESTRA()
                ' Done only after the connection string is known, because the table name is
                ' resolved once here and reused by every query method.
                Me._HeaderTableName = m.GetHeaderTableName(BookName)

            End If
        End Sub

        ''' <summary>
        ''' Maps one row onto a new CLS_CicloDeFirmasInfo. Nullable columns are copied only when not
        ''' DBNull, so null columns keep the object's defaults. A Nothing row yields an empty
        ''' object, not Nothing. Every named column must exist in the row, or the DataRow indexer
        ''' throws.
        ''' </summary>
        Public Function GetEntityObject(ByVal Row As DataRow) As CLS_CicloDeFirmasInfo
            Dim oCicloDeFirmasInfo As CLS_CicloDeFirmasInfo = New CLS_CicloDeFirmasInfo()

            If Not Row Is Nothing Then
                With oCicloDeFirmasInfo

                    'Id
                    If Not IsDBNull(Row("Id")) Then .Id = CInt(Row("Id"))

                    ' Text columns skip the DBNull check because DBNull.ToString() gives an empty
                    ' string, so a null Clave becomes "".
                    .Clave = Row("Clave").ToString().Trim()

                    'BookId
                    If Not IsDBNull(Row("BookId")) Then .BookId = CInt(Row("BookId"))

                    .Descripcion = Row("Descripción").ToString().Trim()

                    .Nombre = Row("Nombre").ToString().Trim()

                    'TipodeCiclo
                    If Not IsDBNull(Row("TipodeCiclo")) Then .TipodeCiclo = CType(CInt(Row("TipodeCiclo")), CLS_CicloDeFirmasInfo.eTipoDeCiclo)

                    'PermitirCancelar
                    If Not IsDBNull(Row("PermitirCancelar")) Then .PermitirCancelar = CInt(Row("PermitirCancelar"))

                    'PermitirDescartar
                    If Not IsDBNull(Row("PermitirDescartar")) Then .PermitirDescartar = CInt(Row("PermitirDescartar"))

                    'ProcesoTerminalCiclo
                    If Not IsDBNull(Row("ProcesoTerminalCiclo")) Then .ProcesoTerminalCiclo = CInt(Row("ProcesoTerminalCiclo"))

                    'UseSchedule
                    If Not IsDBNull(Row("UseSchedule")) Then .UseSchedule = CBool(Row("UseSchedule"))

                    'ScheduleId
                    If Not IsDBNull(Row("ScheduleId")) Then .ScheduleId = CInt(Row("ScheduleId"))

                    'ActivarFirmaLote
                    If Not IsDBNull(Row("Activarfirmalote")) Then .ActivarFirmaLote = CBool(Row("Activarfirmalote"))

                    'AutoFinalizaProceso
                    If Not IsDBNull(Row("Autofinalizaproceso")) Then .AutoFinalizaProceso = CBool(Row("Autofinalizaproceso"))

                    'ReporteLotes
                    If Not IsDBNull(Row("Reportelotes")) Then .ReporteLotes = CInt(Row("Reportelotes"))

                    'ActivaDevolucion
                    If Not IsDBNull(Row("activadevolucion")) Then .ActivaDevolucion = CBool(Row("activadevolucion"))

                    'ReporteDevolucion
                    If Not IsDBNull(Row("ReporteDevolucion")) Then .ReporteDevolucion = CInt(Row("ReporteDevolucion"))

                    'CamposValidacionSustitucion
                    If Not IsDBNull(Row("Camposvalidacionsustitucion")) Then .CamposValidacionSustitucion = CStr(Row("Camposvalidacionsustitucion"))

                End With
            End If

            Return oCicloDeFirmasInfo
        End Function

        ''' <summary>
        ''' Returns every row of the cycle table unfiltered, as a DataTable rather than entity
        ''' objects.
        ''' </summary>
        Public Function GetEntityObject() As DataTable
            Dim Query As String = "select * from [{0}]"
            Query = String.Format(Query, Me._HeaderTableName)

            Return SqlHelper.ExecuteDatatable(Query, ConnectionString)
        End Function

        ''' <summary>
        ''' Looks up by Clave and returns Nothing when no row matches. When several rows match, only
        ''' the first is mapped.
        ''' </summary>
        Public Function GetEntityObject(ByVal Clave As String) As CLS_CicloDeFirmasInfo
            Dim oCicloDeFirmasInfo As CLS_CicloDeFirmasInfo = Nothing
            Dim Query As String = "select * from [{0}] where [{1}]='{2}'"

            ' A Nothing key is treated as empty, and single quotes are doubled so the literal
            ' stays closed: A'B becomes 'A''B'.
            Query = String.Format(Query, Me._HeaderTableName, "Clave", If(Clave, String.Empty).Replace("'", "''"))

            Dim Dt As DataTable = SqlHelper.ExecuteDatatable(Query, ConnectionString)

            If Not Dt Is Nothing Then
                If Dt.Rows.Count > 0 Then oCicloDeFirmasInfo = GetEntityObject(Dt.Rows(0))
            End If

            Return oCicloDeFirmasInfo
        End Function

        ''' <summary>
        ''' Reads Rows(0) without a count check, so the Id must exist for this overload to return.
        ''' </summary>
        Public Function GetEntityObject(ByVal Id As Integer) As CLS_CicloDeFirmasInfo
            Dim Query As String = "select * from [{0}] where [Id]={1}"
            Query = String.Format(Query, Me._HeaderTableName, Id)

            Dim Dt As DataTable
            Dt = SqlHelper.ExecuteDatatable(Query, ConnectionString)

            Return GetEntityObject(Dt.Rows(0))
        End Function

        ''' <summary>
        ''' Returns 0 for a Nothing argument, since Exit Function leaves the Integer default. Id is
        ''' not sent, unlike Update. The field names here must match the column names read back in
        ''' GetEntityObject(Row).
        ''' </summary>
        Public Function Insert(ByVal CicloDeFirmasInfo As CLS_CicloDeFirmasInfo) As Integer
            If CicloDeFirmasInfo Is Nothing Then Exit Function

            With CicloDeFirmasInfo
                Dim Lista As List(Of CLS_FieldValues) = New List(Of CLS_FieldValues)

                Lista.Add(New CLS_FieldValues("Clave", .Clave, ModEnums.FieldType.Clave))
                Lista.Add(New CLS_FieldValues("BookId", CStr(.BookId), ModEnums.FieldType.Numero))
                Lista.Add(New CLS_FieldValues("Descripción", .Descripcion, ModEnums.FieldType.Texto))

                Lista.Add(New CLS_FieldValues("Nombre", .Nombre, ModEnums.FieldType.Texto))
                ' The enum goes through its integer value, so a TipodeCiclo of 2 is stored as the
                ' text "2" even though the field is typed Texto.
                Lista.Add(New CLS_FieldValues("TipodeCiclo", CStr(CInt(.TipodeCiclo)), ModEnums.FieldType.Texto))
                Lista.Add(New CLS_FieldValues("PermitirCancelar", CStr(CInt(.PermitirCancelar)), ModEnums.FieldType.SiNo))
                Lista.Add(New CLS_FieldValues("PermitirDescartar", CStr(CInt(.PermitirDescartar)), ModEnums.FieldType.SiNo))
                Lista.Add(New CLS_FieldValues("ProcesoTerminalCiclo", CStr(CInt(.ProcesoTerminalCiclo)), ModEnums.FieldType.Numero))
                ' CStr of a Boolean yields "True" or "False", which is the text handed to the SiNo
                ' field handler.
                Lista.Add(New CLS_FieldValues("UseSchedule", CStr(.UseSchedule), ModEnums.FieldType.SiNo))
                Lista.Add(New CLS_FieldValues("ScheduleId", CStr(CInt(.ScheduleId)), ModEnums.FieldType.Numero))
                Lista.Add(New CLS_FieldValues("Activarfirmalote", CStr(CBool(.ActivarFirmaLote)), ModEnums.FieldType.SiNo))
                Lista.Add(New CLS_FieldValues("Autofinalizaproceso", CStr(CBool(.AutoFinalizaProceso)), ModEnums.FieldType.SiNo))
                Lista.Add(New CLS_FieldValues("Reportelotes", CStr(CInt(.ReporteLotes)), ModEnums.FieldType.Numero))
                Lista.Add(New CLS_FieldValues("activadevolucion", CStr(CBool(.ActivaDevolucion)), ModEnums.FieldType.SiNo))
                Lista.Add(New CLS_FieldValues("ReporteDevolucion", CStr(CInt(.ReporteDevolucion)), ModEnums.FieldType.Numero))
                Lista.Add(New CLS_FieldValues("Camposvalidacionsustitucion", CStr(CStr(.CamposValidacionSustitucion)), ModEnums.FieldType.Texto))

                Return Functions.InsertinBook(CLS_CicloDeFirmasDAL.BookName, Lista, Nothing, ConnectionString)
            End With

        End Function


        ''' <summary>
        ''' Sends the same field list as Insert plus Id, and also passes .Id separately so
        ''' UpdateinBook can locate the row. Returns 0 for a Nothing argument.
        ''' </summary>
        Public Function Update(ByVal CicloDeFirmasInfo As CLS_CicloDeFirmasInfo) As Integer
            If CicloDeFirmasInfo Is Nothing Then Exit Function

            Dim Lista As List(Of CLS_FieldValues) = New List(Of CLS_FieldValues)

            With CicloDeFirmasInfo
                Lista.Add(New CLS_FieldValues("Clave", .Clave, ModEnums.FieldType.Clave))
                Lista.Add(New CLS_FieldValues("BookId", CStr(.BookId), ModEnums.FieldType.Numero))
                Lista.Add(New CLS_FieldValues("Descripción", .Descripcion, ModEnums.FieldType.Texto))
                Lista.Add(New CLS_FieldValues("Id", CStr(.Id), ModEnums.FieldType.Numero))

                Lista.Add(New CLS_FieldValues("Nombre", .Nombre, ModEnums.FieldType.Texto))
                Lista.Add(New CLS_FieldValues("TipodeCiclo", CStr(CInt(.TipodeCiclo)), ModEnums.FieldType.Texto))
                Lista.Add(New CLS_FieldValues("PermitirCancelar", CStr(CInt(.PermitirCancelar)), ModEnums.FieldType.SiNo))
                Lista.Add(New CLS_FieldValues("PermitirDescartar", CStr(CInt(.PermitirDescartar)), ModEnums.FieldType.SiNo))
                Lista.Add(New CLS_FieldValues("ProcesoTerminalCiclo", CStr(CInt(.ProcesoTerminalCiclo)), ModEnums.FieldType.Numero))
                Lista.Add(New CLS_FieldValues("UseSchedule", CStr(.UseSchedule), ModEnums.FieldType.SiNo))
                Lista.Add(New CLS_FieldValues("ScheduleId", CStr(CInt(.ScheduleId)), ModEnums.FieldType.Numero))
                Lista.Add(New CLS_FieldValues("Activarfirmalote", CStr(CBool(.ActivarFirmaLote)), ModEnums.FieldType.SiNo))
                Lista.Add(New CLS_FieldValues("Autofinalizaproceso", CStr(CBool(.AutoFinalizaProceso)), ModEnums.FieldType.SiNo))
                Lista.Add(New CLS_FieldValues("Reportelotes", CStr(CInt(.ReporteLotes)), ModEnums.FieldType.Numero))
                Lista.Add(New CLS_FieldValues("activadevolucion", CStr(CBool(.ActivaDevolucion)), ModEnums.FieldType.SiNo))
                Lista.Add(New CLS_FieldValues("ReporteDevolucion", CStr(CInt(.ReporteDevolucion)), ModEnums.FieldType.Numero))
                Lista.Add(New CLS_FieldValues("Camposvalidacionsustitucion", CStr(CStr(.CamposValidacionSustitucion)), ModEnums.FieldType.Texto))

                Return Functions.UpdateinBook(CLS_CicloDeFirmasDAL.BookName, Lista, Nothing, .Id, ConnectionString)
            End With

        End Function

        ''' <summary>
        ''' The result is whatever scalar the helper returns for the DELETE, converted to Integer.
        ''' </summary>
        Public Function Delete([Id] As Integer) As Integer
            Dim Query As String = "delete from [{0}] where [Id]={1}"
            Query = String.Format(Query, Me._HeaderTableName, Id)

            Return CInt(SqlHelper.ExecuteScalar(Query, ConnectionString))

        End Function

#Region "GetEntityObjectByBookId"
        ''' <summary>
        ''' Has no access modifier, so it is Public by default. BookId is formatted inside quotes
        ''' and compared as a literal, and every matching row is returned.
        ''' </summary>
        Function getEntityObjectByBookId(BookId As Integer) As DataTable
            Dim Query As String = "select * from [{0}] where [{1}]='{2}'"
            Query = String.Format(Query, Me._HeaderTableName, "BookId", BookId)
            Return SqlHelper.ExecuteDatatable(Query, ConnectionString)
        End Function
#End Region

        ''' <summary>
        ''' Returns Id, Clave and Nombre for every cycle, or Nothing when the table name cannot be
        ''' resolved.
        ''' </summary>
        Public Function GetSimpleHelpTable() As DataTable
            Dim Result As DataTable = Nothing

            Dim m As CLS_MAESTRA = New CLS_MAESTRA()
            m.ConnectionString = ConnectionString

            ' Resolves the table name again by the same literal as BookName instead of reusing
            ' _HeaderTableName.
            Dim HeaderTableName As String = Functions.GetHeaderTableName("iCicloDeFirmas")
            If Not String.IsNullOrEmpty(HeaderTableName) Then
                ' Only placeholder {3} occurs in the format string, so the three column-name
                ' arguments before the table name are ignored.
                Result = SqlHelper.ExecuteDatatable(
                    String.Format("Select Id,Clave,Nombre From [{3}]",
                    "Id", "Clave", "Nombre", HeaderTableName), ConnectionString)
            End If

            Return Result
        End Function


#Region "Obtener datatable de proceso"
        ''' <summary>
        ''' Same shape as GetSimpleHelpTable, but lists Id, Clave and Descripción from the process
        ''' table resolved by the "iProceso" key.
        ''' </summary>
        Public Function GetProcessHelpTable() As DataTable
            Dim Result As DataTable = Nothing

            Dim m As CLS_MAESTRA = New CLS_MAESTRA()
            m.ConnectionString = ConnectionString

            Dim HeaderTableName As String = Functions.GetHeaderTableName("iProceso")
            If Not String.IsNullOrEmpty(HeaderTableName) Then
                Result = SqlHelper.ExecuteDatatable(
                    String.Format("Select Id,Clave,Descripción From [{3}]",
                    "Id", "Clave", "Descripción", HeaderTableName), ConnectionString)
            End If

            Return Result
        End Function

        ''' <summary>
        ''' Returns the process row that a given cycle names as its ProcesoTerminalCiclo. For cycle
        ''' 7 whose ProcesoTerminalCiclo is 12, it returns process 12. Any exception is swallowed
        ''' and Nothing is returned.
        ''' </summary>
        Public Function GetProcessHelpById(CicloId As Integer) As DataTable
            Dim Result As DataTable = Nothing
            'En cilos se va a buscar por ID
            'Condicion despues es el ciclo

            Try
                ' Resolves the process table through the global system connection string rather
                ' than Me.ConnectionString. If no configuration is loaded, the resulting exception
                ' is caught below.
                Dim HeaderTableName As String = Functions.GetHeaderTableName("iProceso",
                                LORVAVEX.PROCNASA.[GLOBAL].CONFIG.SystemConnectionString)

                ' Placeholders: {0} is Id, {3} is ProcesoTerminalCiclo, {4} is the cycle table,
                ' {5} is the process table and {6} is CicloId. The subquery must return at most
                ' one value, which holds because it filters on Id.
                Result = SqlHelper.ExecuteDatatable(
                    String.Format(
                    "Select Id,Clave,Descripción From [{5}] " +
                    "Where [{0}] = (Select [{3}] From [{4}] " +
                    "Where [{0}]={6})",
                    "Id", "Clave", "Descripción", "ProcesoTerminalCiclo", Me._HeaderTableName, HeaderTableName,
                    CicloId), Me.ConnectionString)

            Catch ex As Exception

            End Try

            ' Stays Nothing when the lookup threw or when the query found no row shape to return.
            Return Result
        End Function
#End Region

        ''' <summary>
        ''' Runs the caller's SQL text as given and converts its scalar to Integer. On any exception
        ''' the function falls through and returns the Integer default 0.
        ''' </summary>
        Public Function ExecuteProcedureTerminalCF(query As String) As Integer
            Try
                Return CInt(SqlHelper.ExecuteScalar(query, ConnectionString))
            Catch ex As Exception
            End Try
        End Function

    End Class
End Namespace
