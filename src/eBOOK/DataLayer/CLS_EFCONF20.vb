' Maps one row of the EFCONF20 table onto an object and builds summaries for it on SQL Server,
' always through CONFIG.SystemConnectionString. LoadFromDB fills the fields from the row with a
' given ID. FindBy turns the non-default fields of a sample object into a WHERE filter and loads
' each matching ID the same way. GetOperationConfig reads the CONFIG rows of the table named in
' NomRep20. LoadSummatoriesFromStoredProcedure looks up a work-table base name through Cvebloq20;
' when that table suffixed with gUsuario.Iniciales exists, it has CreateBaseStoredProcedure write
' and install a procedure that sums every non-CONFIG variable of NomRep20 per level combination,
' then runs it, and otherwise it runs Procedure20. Read and search errors are written to the
' console and rethrown, while the procedure builders report problems in a message box and return
' 0.
Imports System.Windows.Forms
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.PROCNASA.Funciones

Namespace eBook.DataLayer
    ''' <summary>
    ''' One instance holds one configuration row. The summary methods read NomRep20, Cvebloq20, Id
    ''' and Procedure20 from the instance, so these must be loaded or set before calling them.
    ''' </summary>
    Public Class CLS_EFCONF20

#Region "Constants"

        ''' <summary>
        ''' Prefijo para los procedimientos almacenados auto generados.
        ''' </summary>
        ''' <remarks>
        ''' Aqui se puede cambiar a nuestro gusto el prefijo para todos los Stored Procedures auto generados en la aplicación.
        ''' </remarks>
        Public Const BaseStoredProcedurePrefix As String = "usp_DASHBOARD_"

#End Region

#Region "Variables"

#Region "Tablero Variables"

        ''' <summary>
        ''' Key of the EFCONF20 row. FindBy filters on it only when it is non-zero, and it becomes
        ''' part of the generated procedure's name: Id 12 gives usp_DASHBOARD_12_ followed by
        ''' gUsuario.Iniciales.
        ''' </summary>
        Dim m_Id As Integer
        Dim m_Depto As Integer
        ''' <summary>
        ''' The string fields that FindBy compares start as String.Empty rather than Nothing,
        ''' because FindBy calls Trim on both the criteria and a fresh instance; this empty default
        ''' is what FindBy treats as "no criterion".
        ''' </summary>
        Dim m_Nombre20 As String = String.Empty
        ''' <summary>
        ''' Has no initializer, so it is Nothing on a new object until LoadFromDB sets it, to at
        ''' least an empty string. FindBy never reads it.
        ''' </summary>
        Dim m_Prompt20 As String
        ''' <summary>
        ''' Name of the table, optionally schema-qualified, that holds both the CONFIG rows read by
        ''' GetOperationConfig and the variable rows summed by the generated procedure.
        ''' </summary>
        Dim m_NomRep20 As String = String.Empty
        Dim m_NumEmp As Integer
        Dim m_CveTin As Integer
        Dim m_Menu20 As Integer
        Dim m_Estatus As String = String.Empty
        Dim m_ForRep20 As String = String.Empty
        ''' <summary>
        ''' Key used to look up COL_VAR in EFDT20, which gives the base name of the work table in
        ''' LoadSummatoriesFromStoredProcedure.
        ''' </summary>
        Dim m_Cvebloq20 As Integer
        Dim m_RutaXls As String = String.Empty
        Dim m_XlsFormateado20 As String = String.Empty
        ''' <summary>
        ''' Like m_Prompt20, this is Nothing until LoadFromDB sets it.
        ''' </summary>
        Dim m_CrystalReports As String
        Dim m_MaxDetalleCaroneERP As Boolean = False
        Dim m_idReportCaroneERP As Integer = 0
        Dim m_AttachFormateado As Boolean
        ''' <summary>
        ''' Procedure run by LoadSummatoriesFromStoredProcedure when no work table suffixed with
        ''' gUsuario.Iniciales exists.
        ''' </summary>
        Dim m_Procedure As String = String.Empty
        Dim m_BloqDet As Integer
        Dim m_VistaDet As Integer
        Dim m_ColNumDoc As String = String.Empty
        Dim m_AllowZeros As Boolean

#End Region

#End Region

#Region "Productos"

#Region "Constructors"

        ''' <summary>
        ''' Leaves every field at its initializer. FindBy builds one of these as its baseline, so
        ''' changing a field initializer also changes which values FindBy ignores as unset.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Loads the row at once. If no row has that ID, or any read fails, LoadFromDB throws, so a
        ''' failed construction yields no object.
        ''' </summary>
        Public Sub New(ByVal Id As Integer)
            Me.LoadFromDB(Id)
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' Setting Id only changes the field; it does not reload the row or touch the database.
        ''' </summary>
        Public Property Id() As Integer
            Get
                Return Me.m_Id
            End Get
            Set(ByVal Value As Integer)
                Me.m_Id = Value
            End Set
        End Property

        ''' <summary>
        ''' Exposes m_Depto, loaded from column DEPTO20. The property names end in 20 while some
        ''' field names do not, such as m_Depto and m_NumEmp.
        ''' </summary>
        Public Property Depto20() As Integer
            Get
                Return Me.m_Depto
            End Get
            Set(ByVal Value As Integer)
                Me.m_Depto = Value
            End Set
        End Property

        Public Property Nombre20() As String
            Get
                Return Me.m_Nombre20
            End Get
            Set(ByVal Value As String)
                Me.m_Nombre20 = Value
            End Set
        End Property

        Public Property Prompt20() As String
            Get
                Return Me.m_Prompt20
            End Get
            Set(ByVal Value As String)
                Me.m_Prompt20 = Value
            End Set
        End Property

        ''' <summary>
        ''' Passed as ConfigTable to CreateBaseStoredProcedure and read by GetOperationConfig. A
        ''' dotted name such as dbo.X is split and bracketed part by part by QuoteTableName.
        ''' </summary>
        Public Property NomRep20() As String
            Get
                Return Me.m_NomRep20
            End Get
            Set(ByVal Value As String)
                Me.m_NomRep20 = Value
            End Set
        End Property

        Public Property NumEmp20() As Integer
            Get
                Return Me.m_NumEmp
            End Get
            Set(ByVal Value As Integer)
                Me.m_NumEmp = Value
            End Set
        End Property

        Public Property CveTin20() As Integer
            Get
                Return Me.m_CveTin
            End Get
            Set(ByVal Value As Integer)
                Me.m_CveTin = Value
            End Set
        End Property

        Public Property Menu20() As Integer
            Get
                Return Me.m_Menu20
            End Get
            Set(ByVal Value As Integer)
                Me.m_Menu20 = Value
            End Set
        End Property

        Public Property Estatus() As String
            Get
                Return Me.m_Estatus
            End Get
            Set(ByVal Value As String)
                Me.m_Estatus = Value
            End Set
        End Property

        Public Property ForRep20() As String
            Get
                Return Me.m_ForRep20
            End Get
            Set(ByVal Value As String)
                Me.m_ForRep20 = Value
            End Set
        End Property

        ''' <summary>
        ''' Read by LoadSummatoriesFromStoredProcedure and formatted into its EFDT20 lookup. A value
        ''' of 0 is also the default that FindBy skips.
        ''' </summary>
        Public Property Cvebloq20() As Integer
            Get
                Return Me.m_Cvebloq20
            End Get
            Set(ByVal Value As Integer)
                Me.m_Cvebloq20 = Value
            End Set
        End Property

        Public Property RutaXls20() As String
            Get
                Return Me.m_RutaXls
            End Get
            Set(ByVal Value As String)
                Me.m_RutaXls = Value
            End Set
        End Property

        Public Property XlsFormateado20() As String
            Get
                Return Me.m_XlsFormateado20
            End Get
            Set(ByVal Value As String)
                Me.m_XlsFormateado20 = Value
            End Set
        End Property

        Public Property crystalReports() As String
            Get
                Return Me.m_CrystalReports
            End Get
            Set(ByVal Value As String)
                Me.m_CrystalReports = Value
            End Set
        End Property

        ''' <summary>
        ''' Loaded from the column of the same name, and left False when that column is NULL. FindBy
        ''' does not filter on it.
        ''' </summary>
        Public Property maximoDetalleCaroneERP() As Boolean
            Get
                Return Me.m_MaxDetalleCaroneERP
            End Get
            Set(ByVal Value As Boolean)
                Me.m_MaxDetalleCaroneERP = Value
            End Set
        End Property

        Public Property idReportCaroneERP() As Integer
            Get
                Return Me.m_idReportCaroneERP
            End Get
            Set(ByVal Value As Integer)
                Me.m_idReportCaroneERP = Value
            End Set
        End Property

        Public Property AttachFormateado20() As Boolean
            Get
                Return Me.m_AttachFormateado
            End Get
            Set(ByVal Value As Boolean)
                Me.m_AttachFormateado = Value
            End Set
        End Property

        ''' <summary>
        ''' Run as is, without regeneration, when the work table is missing. FindBy compares it
        ''' trimmed and case-insensitively.
        ''' </summary>
        Public Property Procedure20() As String
            Get
                Return Me.m_Procedure
            End Get
            Set(ByVal Value As String)
                Me.m_Procedure = Value
            End Set
        End Property

        Public Property BloqDet20() As Integer
            Get
                Return Me.m_BloqDet
            End Get
            Set(ByVal Value As Integer)
                Me.m_BloqDet = Value
            End Set
        End Property

        Public Property VistaDet20() As Integer
            Get
                Return Me.m_VistaDet
            End Get
            Set(ByVal Value As Integer)
                Me.m_VistaDet = Value
            End Set
        End Property

        Public Property ColNumDoc20() As String
            Get
                Return Me.m_ColNumDoc
            End Get
            Set(ByVal Value As String)
                Me.m_ColNumDoc = Value
            End Set
        End Property

        ''' <summary>
        ''' Loaded from ALLOWZEROS. It stays False when the column is NULL and is not used as a
        ''' FindBy criterion.
        ''' </summary>
        Public Property AllowZeros() As Boolean
            Get
                Return Me.m_AllowZeros
            End Get
            Set(ByVal Value As Boolean)
                Me.m_AllowZeros = Value
            End Set
        End Property


#End Region

#End Region

#Region "Functions And Procedures"


#Region "Product CRUD"

        ''' <summary>
        ''' Carga los datos de la CLS_EFCONF20 (EFCONF20) en la base de datos en mi objeto.
        ''' </summary>
        ''' <param name="Id">Parámetro EFCONF20 recibido en el constructor.</param>
        ''' <remarks></remarks>
        Private Sub LoadFromDB(ByVal Id As Integer)
            ' Every failure inside, including the no-row case below, reaches the Catch and is
            ' rethrown as a new Exception whose text is the fixed prefix plus the original
            ' message.
            Try
                ' Id is an Integer, so its text holds only digits and a sign. Every column named
                ' below with .Item must exist in EFCONF20, or .Item throws and the whole load
                ' fails.
                Dim dt As DataTable = CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable("SELECT * FROM EFCONF20 WHERE ID=" & Id, CONFIG.SystemConnectionString)
                ' Only the first returned row is read; any further rows are ignored.
                If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                    With dt.Rows(0)
                        ' Numeric and Boolean columns are guarded with IsDBNull, so a NULL leaves
                        ' the field at its default of 0 or False. The assignment from Object
                        ' relies on implicit conversion, which compiles only with Option Strict
                        ' Off.
                        If Not IsDBNull(.Item("ID")) Then
                            Me.m_Id = .Item("ID")
                        End If

                        If Not IsDBNull(.Item("DEPTO20")) Then
                            Me.m_Depto = .Item("DEPTO20")
                        End If

                        ' String columns skip the IsDBNull test because DBNull.ToString returns an
                        ' empty string, so a NULL becomes "" and every value is trimmed.
                        Me.m_Nombre20 = .Item("NOMBRE20").ToString.Trim()
                        Me.m_NomRep20 = .Item("NOMREP20").ToString.Trim()
                        If Not IsDBNull(.Item("NUMEMP20")) Then
                            Me.m_NumEmp = .Item("NUMEMP20")
                        End If

                        If Not IsDBNull(.Item("CVETIN20")) Then
                            Me.m_CveTin = .Item("CVETIN20")
                        End If

                        If Not IsDBNull(.Item("MENU20")) Then
                            Me.m_Menu20 = .Item("MENU20")
                        End If

                        ' These are assigned through properties, whose setters only store the
                        ' field, so the effect is the same as writing the field directly.
                        Me.Estatus = .Item("ESTATUS").ToString.Trim()
                        Me.ForRep20 = .Item("FORREP20").ToString.Trim()

                        If Not IsDBNull(.Item("CVEBLOQ20")) Then
                            Me.m_Cvebloq20 = .Item("CVEBLOQ20")
                        End If

                        Me.RutaXls20 = .Item("RUTAXLS20").ToString.Trim()
                        Me.XlsFormateado20 = .Item("XLSFORMATEADO20").ToString.Trim()

                        If Not IsDBNull(.Item("ATTACH_FORMATER")) Then
                            Me.m_AttachFormateado = .Item("ATTACH_FORMATER")
                        End If

                        Me.Procedure20 = .Item("PROCEDURE20").ToString.Trim()
                        If Not IsDBNull(.Item("BLOQDET20")) Then
                            Me.m_BloqDet = .Item("BLOQDET20")
                        End If

                        If Not IsDBNull(.Item("VISTADET20")) Then
                            Me.m_VistaDet = .Item("VISTADET20")
                        End If

                        Me.m_ColNumDoc = .Item("COLNUMDOC20").ToString.Trim()
                        If Not IsDBNull(.Item("ALLOWZEROS")) Then
                            Me.m_AllowZeros = .Item("ALLOWZEROS")
                        End If

                        ' After a load this is "" rather than Nothing even when PROMPT20 is NULL,
                        ' unlike on a freshly constructed object.
                        Me.m_Prompt20 = .Item("PROMPT20").ToString.Trim()

                        ' crystalReports is handled like the other strings; the two values after
                        ' it keep 0 and False when their columns are NULL.
                        Me.crystalReports = .Item("crystalReports").ToString.Trim()
                        If Not IsDBNull(.Item("idReportCaroneERP")) Then
                            Me.idReportCaroneERP = .Item("idReportCaroneERP")
                        End If

                        If Not IsDBNull(.Item("maximoDetalleCaroneERP")) Then
                            Me.maximoDetalleCaroneERP = .Item("maximoDetalleCaroneERP")
                        End If
                    End With
                Else
                    ' This is raised inside the Try, so the caller sees it prefixed with the load
                    ' error text rather than on its own.
                    Throw New Exception("No se encontro información relacionada con el Id.")
                End If

            Catch ex As Exception
                ' The console is the only log. The new Exception keeps the message text but not
                ' the original exception object or its type.
                Dim Mensaje As String = "Error al cargar información del Tablero de Control (Galrator). " & ex.Message
                Console.WriteLine(Mensaje)
                Throw New Exception(Mensaje)
            End Try
        End Sub

#End Region

        ''' <summary>
        ''' Genera las configuraciones definidas (Nombres cortos definidos para las
        ''' operaciones que los admitan, como SUMA, RESTA, ETC.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetOperationConfig() As List(Of CoreFoundation.eBOOK.DataLayer.CLS_DashBoardOperationConfig)
            ' Stays Nothing unless rows are found: an empty NomRep20, a Nothing table or zero
            ' CONFIG rows all return Nothing, never an empty list, so callers must test for
            ' Nothing.
            Dim Configs As List(Of CoreFoundation.eBOOK.DataLayer.CLS_DashBoardOperationConfig) = Nothing
            Try
                If Not String.IsNullOrEmpty(NomRep20) Then
                    ' QuoteTableName brackets each dotted part, so dbo.CFG becomes [dbo].[CFG].
                    ' Only COL_VAR = 'CONFIG' rows are read here; the generated procedure takes
                    ' the other rows of the same table as its variables.
                    Dim Query As String = "SELECT * FROM " & QuoteTableName(NomRep20) & " WHERE COL_VAR ='CONFIG' ORDER BY COLUMNA"

                    Dim dt As DataTable = CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(Query, CONFIG.SystemConnectionString)

                    If Not dt Is Nothing Then
                        If dt.Rows.Count > 0 Then
                            Dim dtConfigs As New List(Of CoreFoundation.eBOOK.DataLayer.CLS_DashBoardOperationConfig)

                            ' Each CONFIG row becomes one object, in COLUMNA order.
                            For Each dr As DataRow In dt.Rows
                                Dim Cnfg As New CoreFoundation.eBOOK.DataLayer.CLS_DashBoardOperationConfig
                                With Cnfg
                                    ' Text columns go through ToString and Trim, so a NULL becomes
                                    ' empty text. These columns must exist in the table, or
                                    ' dr(...) throws and the error is rethrown below.
                                    .Anexo = dr("ANEXO").ToString().Trim()

                                    .C100 = dr("C100").ToString().Trim()
                                    .CNivelD = dr("CNIVELD").ToString().Trim()
                                    .D100 = dr("D100").ToString.Trim()

                                    .Departamento = dr("DEPARTAMENTO").ToString.Trim()
                                    .Encabezado = dr("ENCABEZADO").ToString.Trim()

                                    ' ID, N_VAR, OPER_1 to OPER_3 and RENGLON are guarded with
                                    ' IsDBNull, so a NULL keeps the property's default.
                                    If Not IsDBNull(dr("ID")) Then
                                        .Id = dr("ID")
                                    End If

                                    If Not IsDBNull(dr("N_VAR")) Then
                                        .nVar = dr("N_VAR")
                                    End If

                                    If Not IsDBNull(dr("OPER_1")) Then
                                        .Oper1 = dr("OPER_1")
                                    End If

                                    If Not IsDBNull(dr("OPER_2")) Then
                                        .Oper2 = dr("OPER_2")
                                    End If

                                    If Not IsDBNull(dr("OPER_3")) Then
                                        .Oper3 = dr("OPER_3")
                                    End If

                                    .Print_Row = dr("PRINT_ROW")

                                    If Not IsDBNull(dr("RENGLON")) Then
                                        .Renglon = dr("RENGLON")
                                    End If

                                    ' Campo_CR_1 to Campo_CR_3 and CUENTA_CONTABLE are optional.
                                    ' Columns.Contains checks the result schema first, so a table
                                    ' without them still loads and those properties keep their
                                    ' defaults.
                                    If dt.Columns.Contains("Campo_CR_1") Then
                                        If Not IsDBNull(dr("Campo_CR_1")) Then
                                            .CampoCrystal1 = dr("Campo_CR_1").ToString.Trim()
                                        End If
                                    End If


                                    If dt.Columns.Contains("Campo_CR_2") Then
                                        If Not IsDBNull(dr("Campo_CR_2")) Then
                                            .CampoCrystal2 = dr("Campo_CR_2").ToString.Trim()
                                        End If
                                    End If

                                    If dt.Columns.Contains("Campo_CR_3") Then
                                        If Not IsDBNull(dr("Campo_CR_3")) Then
                                            .CampoCrystal3 = dr("Campo_CR_3").ToString.Trim()
                                        End If
                                    End If

                                    If dt.Columns.Contains("CUENTA_CONTABLE") Then
                                        If Not IsDBNull(dr("CUENTA_CONTABLE")) Then
                                            .CuentaContable = dr("CUENTA_CONTABLE").ToString.Trim()
                                        End If
                                    End If
                                    dtConfigs.Add(Cnfg)
                                End With
                            Next

                            ' The list is handed back only after every row is converted, so an
                            ' exception part way leaves Configs as Nothing before it is rethrown.
                            Configs = dtConfigs
                        End If

                    End If
                End If
            Catch ex As Exception
                ' The table name is added so the message shows which NomRep20 failed.
                Dim ErrMsg As String = "Ocurrió un error al obtener la configuración de las operaciones: " & ex.Message() & " - Tabla: " & NomRep20
                Console.WriteLine(ErrMsg)
                Throw New Exception(ErrMsg)
            End Try

            Return Configs
        End Function

        ''' <summary>
        ''' Obtiene una tabla de totalizaciones, leyendo un StoredProcedure.
        ''' Si existe la tabla de trabajo del usuario, genera antes el
        ''' StoredProcedure base y lo ejecuta; en otro caso ejecuta el
        ''' StoredProcedure definido en Procedure20.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function LoadSummatoriesFromStoredProcedure(ByVal Levels As List(Of CoreFoundation.eBOOK.DataLayer.CLS_CONF_NIVEL)) As DataTable

            ' Stays Nothing unless one of the two branches below returns a table.
            Dim Summatories As DataTable = Nothing

            Dim SQL As New Text.StringBuilder


            Try

                ' Cvebloq20 is an Integer, so only its digits enter the query. The COL_VAR found
                ' is the work table's base name, not a procedure name, despite the variable
                ' SPName.
                SQL.AppendFormat("SELECT COL_VAR AS VAR FROM EFDT20 WHERE CVEBLOQ20={0}", Cvebloq20)

                ' ExecuteScalar gives the first column of the first row, which is trimmed before
                ' use.
                Dim SPName As String = CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteScalar(SQL.ToString(), CONFIG.SystemConnectionString).ToString.Trim()

                ' An empty name means EFDT20 defines no work table for this Cvebloq20, so the
                ' method throws instead of guessing.
                If Not String.IsNullOrEmpty(SPName) Then

                    ' With base name WSVENTAS and gUsuario.Iniciales "AB", the table checked is
                    ' WSVENTAS_AB.
                    If CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.TableExists(SPName & "_" & gUsuario.Iniciales, CONFIG.SystemConnectionString) Then
                        ' The procedure is rebuilt, by ALTER when it exists, on every call while
                        ' the table exists, so it always reflects the given Levels and NomRep20's
                        ' current variables. CreateBaseStoredProcedure shows its own errors and
                        ' does not throw, and its returned Integer is not checked here.
                        CreateBaseStoredProcedure(Levels, SPName & "_" & gUsuario.Iniciales, NomRep20, BaseStoredProcedurePrefix & Id & "_" & gUsuario.Iniciales)
                        ' Example: Id 12 with gUsuario.Iniciales "AB" runs usp_DASHBOARD_12_AB,
                        ' the same name passed to CreateBaseStoredProcedure just above.
                        Summatories = CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.GetTableFromStoredProcedure(BaseStoredProcedurePrefix & Id & "_" & gUsuario.Iniciales, CONFIG.SystemConnectionString)
                    Else

                        ' Procedure20 is passed unchanged, even if empty.
                        Summatories = CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.GetTableFromStoredProcedure(Procedure20, CONFIG.SystemConnectionString)

                    End If
                Else
                    ' Raised inside the Try, so it is rethrown wrapped with the summaries prefix.
                    Throw New Exception("No se encontró la definición del procedimiento a ejecutar relacionado con esta tabla.")
                End If
            Catch ex As Exception
                ' The console is the only log; callers receive a plain Exception with the combined
                ' text.
                Dim ErrMsg As String = "Ocurrió un error al cargar las sumatorias del StoredProcedure: " & ex.Message
                Console.WriteLine(ErrMsg)
                Throw New Exception(ErrMsg)
            End Try

            Return Summatories

        End Function

        ''' <summary>
        ''' Construye un StoredProcedure precontruído para el
        ''' tablero recien creado, usando una lista de niveles o
        ''' columnas definidas con sus tipos.
        ''' </summary>
        ''' <param name="dtNiveles"></param>
        ''' <returns>Regresa el resultado de la ejecución del script del SP,
        ''' o 0 (Cero) si no se generó.</returns>
        ''' <remarks></remarks>
        Public Function CreateBaseStoredProcedure(ByVal dtNiveles As DataTable, ByVal WSTable As String, ByVal ConfigTable As String, ByVal SPName As String) As Integer
            ' 0 is returned whenever the script is not sent: no level table, no visible level, no
            ' DESCRIPCION level, or an error before sending. Otherwise it holds ExecuteNonQuery's
            ' result.
            Dim vRet As Integer = 0

            ' SQLNiveles builds the key for #RES. SQLTA and SQLDTAs are the select lists of the
            ' step queries, SQLSQLCMD is their growing WHERE chain, SQLQueryTYP and SQL_Check hold
            ' the NOMBRE filter, and SQLPasos2 and SQLPasos3 hold the step inserts.
            Dim SQLNiveles As New Text.StringBuilder
            Dim SQLTA As New Text.StringBuilder
            Dim SQLDTAs As New Text.StringBuilder
            Dim SQLQueryTYP As New Text.StringBuilder
            Dim SQL_Check As New Text.StringBuilder
            Dim SQLSQLCMD As New Text.StringBuilder
            Dim SQLPasos2 As New Text.StringBuilder
            Dim SQLPasos3 As New Text.StringBuilder
            Dim SQLExisteSP As New Text.StringBuilder

            Dim SQLStoredProcedure As New Text.StringBuilder

            Try
                If Not dtNiveles Is Nothing Then

                    '// Obtener sólo los campos necesarios
                    Dim rows() As DataRow

                    ' Visible levels are sorted by Orden. That order fixes the order of values
                    ' inside every key, so #RES and the step rows concatenate their levels
                    ' identically.
                    rows = dtNiveles.Select("Ocultar = 0", "Orden", DataViewRowState.CurrentRows)

                    If rows.Length > 0 Then

                        For Each dr As DataRow In rows

                            ' For visible levels A then B, the loop gives SQLNiveles
                            ' "COALESCE([A], ''), COALESCE([B], '')", SQLTA "COALESCE([A], 0),
                            ' COALESCE([B], 0)" and SQLDTAs "CONVERT(varchar(100), [A]),
                            ' CONVERT(varchar(100), [B])". The comma is added only once a list is
                            ' non-empty.
                            Dim Columna As String = QuoteName(dr("Columna").ToString.Trim())

                            ' Niveles
                            SQLNiveles.Append(IIf(SQLNiveles.ToString.Trim() = String.Empty, "COALESCE(" & Columna & ", '')", ", COALESCE(" & Columna & ", '')"))

                            ' Orden de columnas
                            SQLTA.Append(IIf(SQLTA.ToString.Trim() = String.Empty, "COALESCE(" & Columna & ", 0)", ", COALESCE(" & Columna & ", 0)"))

                            ' Valores
                            SQLDTAs.Append(IIf(SQLDTAs.ToString.Trim() = String.Empty, "CONVERT(varchar(100), " & Columna & ")", ", CONVERT(varchar(100), " & Columna & ")"))

                        Next
                    Else
                        ' Shows the message and returns 0 without raising, so callers learn of it
                        ' only through the 0.
                        MessageBox.Show("No existen columnas definidas para generar el SP")
                        Return vRet
                    End If

                    ' Only rows(0), the NOMBRE level with the lowest Orden, is used, and this
                    ' filter does not require it to be visible.
                    rows = dtNiveles.Select("Tipo='NOMBRE'", "Orden", DataViewRowState.CurrentRows)

                    If rows.Length > 0 Then
                        ' The trailing ")" closes the derived table opened by "FROM (" in each
                        ' step; the branch without a NOMBRE level writes ") AS P" itself, so the
                        ' two must stay in step. With @TYP at its default '', the pattern is '%%',
                        ' which matches any non-NULL value.
                        SQLQueryTYP.Append(" AND " & QuoteName(rows(0)("Columna").ToString.Trim()) & " LIKE '%' + @TYP + '%')")
                        ' SQL_Check gets the same text as SQLQueryTYP, so the SQLPasos2 and
                        ' SQLPasos3 blocks come out alike.
                        SQL_Check.Append(" AND " & QuoteName(rows(0)("Columna").ToString.Trim()) & " LIKE '%' + @TYP + '%')")
                    End If

                    ' DESCRIPCION levels are sorted by Orden. This filter ignores Ocultar, so
                    ' hidden DESCRIPCION levels still add step conditions.
                    rows = dtNiveles.Select("Tipo='DESCRIPCION'", "Orden", DataViewRowState.CurrentRows)

                    If rows.Length > 0 Then

                        ' Both queries select the visible levels' values, with NULL turned into 0,
                        ' followed by their texts from the work table, so the derived table has
                        ' twice as many columns as there are visible levels.
                        Dim SQLQUERY2 As String = "SELECT DISTINCT " & SQLTA.ToString() & ", " & SQLDTAs.ToString() & " FROM " & QuoteName(WSTable)
                        Dim SQLQUERY3 As String = "SELECT DISTINCT " & SQLTA.ToString() & ", " & SQLDTAs.ToString() & " FROM " & QuoteName(WSTable)
                        ' Names of the step queries' columns: the levels' codes, then their texts.
                        Dim Visibles As Integer = dtNiveles.Select("Ocultar = 0").Length
                        ' Visibles counts the same "Ocultar = 0" rows as the first loop, so Claves
                        ' and Textos name exactly as many columns as SQLTA and SQLDTAs supply. Two
                        ' visible levels give "C1, C2" and "T1, T2" for the four columns.
                        Dim Claves As String = String.Join(", ", Enumerable.Range(1, Visibles).Select(Function(i) "C" & i))
                        Dim Textos As String = String.Join(", ", Enumerable.Range(1, Visibles).Select(Function(i) "T" & i))

                        ' One step per DESCRIPCION level. With D1 then D2, step 1 inserts NIVEL 1
                        ' keys of rows where D1 is not empty, and step 2 inserts NIVEL 2 keys of
                        ' rows where both D1 and D2 are not empty.
                        For Step_Index As Integer = 0 To rows.Length - 1
                            ' SQLSQLCMD is never cleared between iterations. Each step's text
                            ' therefore carries the conditions of every earlier step: the levels up to
                            ' this one are not empty.
                            SQLSQLCMD.Append(IIf(Step_Index = 0, " WHERE COALESCE(", " AND COALESCE(") & QuoteName(rows(Step_Index)("Columna").ToString.Trim()) & ",'') <> ''")

                            ' A NOMBRE level adds a second, name-filtered query joined by UNION;
                            ' without one, each step has a single query.
                            If SQLQueryTYP.ToString().Trim() <> String.Empty Then
                                SQLPasos2.AppendLine("-- Paso " & (Step_Index + 1) & ": combinaciones de niveles hasta " & QuoteName(rows(Step_Index)("Columna").ToString.Trim()))
                                SQLPasos2.AppendLine("INSERT INTO #LASTRES (NIVEL, CLAVE)")
                                ' The step key concatenates all visible levels, not only those up
                                ' to this step, matching the CLAVE that SQLNiveles builds for
                                ' #RES. For A = 'X' and B = 'Y', both give 'XY', which lets the
                                ' final EXISTS pair them when no level is NULL.
                                SQLPasos2.AppendLine("SELECT " & (Step_Index + 1) & ", CONCAT(N'', " & Claves & ") FROM (")
                                ' SQLSQLCMD is read at this point, so this step uses exactly the
                                ' conditions added up to and including its own level.
                                SQLPasos2.AppendLine(SQLQUERY2 + SQLSQLCMD.ToString())
                                SQLPasos2.AppendLine("UNION")
                                ' UNION also removes duplicate rows between the two queries, on
                                ' top of DISTINCT.
                                SQLPasos2.AppendLine(SQLQUERY2 + SQLSQLCMD.ToString() + SQL_Check.ToString())
                                SQLPasos2.AppendLine("AS P (" & Claves & ", " & Textos & ");")
                                SQLPasos2.AppendLine()
                                ' SQLPasos3 is placed inside the generated loop over variables,
                                ' while SQLPasos2 runs once after it. Both receive the same step
                                ' text.
                                SQLPasos3.AppendLine("-- Paso " & (Step_Index + 1) & ": combinaciones de niveles hasta " & QuoteName(rows(Step_Index)("Columna").ToString.Trim()))
                                SQLPasos3.AppendLine("INSERT INTO #LASTRES (NIVEL, CLAVE)")
                                SQLPasos3.AppendLine("SELECT " & (Step_Index + 1) & ", CONCAT(N'', " & Claves & ") FROM (")
                                SQLPasos3.AppendLine(SQLQUERY3 + SQLSQLCMD.ToString())
                                SQLPasos3.AppendLine("UNION")
                                SQLPasos3.AppendLine(SQLQUERY3 + SQLSQLCMD.ToString() + SQLQueryTYP.ToString())
                                SQLPasos3.AppendLine("AS P (" & Claves & ", " & Textos & ");")
                                SQLPasos3.AppendLine()
                            Else
                                ' Without a NOMBRE level, the ")" closing the derived table is
                                ' written on the AS P line instead.
                                SQLPasos2.AppendLine("-- Paso " & (Step_Index + 1))
                                SQLPasos2.AppendLine("INSERT INTO #LASTRES (NIVEL, CLAVE)")
                                SQLPasos2.AppendLine("SELECT " & (Step_Index + 1) & ", CONCAT(N'', " & Claves & ") FROM (")
                                SQLPasos2.AppendLine(SQLQUERY2 + SQLSQLCMD.ToString())
                                SQLPasos2.AppendLine(") AS P (" & Claves & ", " & Textos & ");")
                                SQLPasos2.AppendLine()
                                SQLPasos3.AppendLine("-- Paso " & (Step_Index + 1))
                                SQLPasos3.AppendLine("INSERT INTO #LASTRES (NIVEL, CLAVE)")
                                SQLPasos3.AppendLine("SELECT " & (Step_Index + 1) & ", CONCAT(N'', " & Claves & ") FROM (")
                                SQLPasos3.AppendLine(SQLQUERY3 + SQLSQLCMD.ToString())
                                SQLPasos3.AppendLine(") AS P (" & Claves & ", " & Textos & ");")
                                SQLPasos3.AppendLine()
                            End If

                        Next

                    Else
                        ' As with the other checks, the user sees a message and the caller gets 0.
                        MessageBox.Show("No existen columnas marcadas como 'DESCRIPCION' definidas para consultar en el SP", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Return vRet
                    End If

                    ' OBJECT_ID with type 'P' is NULL unless a procedure of that name exists, so
                    ' the batch selects 0 or 1. Quotes in the bracketed name are doubled so it
                    ' fits inside the string literal.
                    SQLExisteSP.AppendLine("IF OBJECT_ID('" & QuoteName(SPName).Replace("'", "''") & "', 'P') IS NULL SELECT 0")
                    SQLExisteSP.AppendLine("ELSE SELECT 1")

                    Dim sCommand As String

                    ' The 0 or 1 from the check decides between CREATE and ALTER, so the same call
                    ' both installs and updates the procedure.
                    If CInt(CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteScalar(SQLExisteSP.ToString(), CONFIG.SystemConnectionString)) > 0 Then
                        ' Both forms give @TYP a default of '', so a call that passes no
                        ' parameters filters names with '%%'.
                        sCommand = "ALTER PROCEDURE [dbo]." & QuoteName(SPName) & " @TYP VARCHAR(100) = ''"
                    Else
                        sCommand = "CREATE PROCEDURE [dbo]." & QuoteName(SPName) & " @TYP VARCHAR(100) = ''"
                    End If

                    '// Encabezado del SP
                    SQLStoredProcedure.AppendLine("-- ================================================")
                    ' Now is formatted with the current culture, but it sits on a "--" line, so
                    ' its format cannot break the script.
                    SQLStoredProcedure.AppendLine("-- Fecha de creación: " & Now)
                    SQLStoredProcedure.AppendLine("-- Descripcion:	Totalizaciones para el Tablero: ")
                    SQLStoredProcedure.AppendLine("-- ================================================")
                    SQLStoredProcedure.AppendLine("")

                    '// Definición del SP
                    SQLStoredProcedure.AppendLine(sCommand)
                    SQLStoredProcedure.AppendLine()
                    SQLStoredProcedure.AppendLine("AS")
                    SQLStoredProcedure.AppendLine("BEGIN")
                    ' Row-count messages are suppressed so that only the final SELECT reaches the
                    ' caller.
                    SQLStoredProcedure.AppendLine("SET NOCOUNT ON;")
                    SQLStoredProcedure.AppendLine("DECLARE @VAR nvarchar(128);")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine()
                    ' Drops any #RES, #LASTRES or #SQLQUERY already visible to the session, so the
                    ' CREATE TABLE and SELECT INTO below do not fail on an existing name.
                    SQLStoredProcedure.AppendLine("IF OBJECT_ID('tempdb..#RES') IS NOT NULL")
                    SQLStoredProcedure.AppendLine("DROP TABLE #RES")
                    SQLStoredProcedure.AppendLine("IF OBJECT_ID('tempdb..#LASTRES') IS NOT NULL")
                    SQLStoredProcedure.AppendLine("DROP TABLE #LASTRES")
                    SQLStoredProcedure.AppendLine("IF OBJECT_ID('tempdb..#SQLQUERY') IS NOT NULL")
                    SQLStoredProcedure.AppendLine("DROP TABLE #SQLQUERY")
                    ' #LASTRES holds two kinds of rows: NIVEL 0 rows carry a key, a variable and
                    ' its sum, while NIVEL 1 and above hold only the keys found by each step.
                    SQLStoredProcedure.AppendLine("CREATE TABLE #LASTRES (NIVEL int NOT NULL, CLAVE nvarchar(400) NULL, VARIABLE nvarchar(128) NULL, TOTAL decimal(38, 6) NULL);")
                    ' The IDENTITY column gives the queued commands their run order, read back
                    ' with ORDER BY ID.
                    SQLStoredProcedure.AppendLine("CREATE TABLE #SQLQUERY (ID int IDENTITY(1, 1) NOT NULL, CMD nvarchar(MAX) NOT NULL);")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine()
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine()
                    SQLStoredProcedure.AppendLine("DECLARE @CMD nvarchar(MAX);")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine()
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine()
                    SQLStoredProcedure.AppendLine()
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine()
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("-- Las filas de la tabla de trabajo con la clave de sus niveles")
                    ' The CONCAT(N'', ...) form matches the step keys, so equal level values give
                    ' equal CLAVE text.
                    SQLStoredProcedure.AppendLine("SELECT CONCAT(N'', ")
                    SQLStoredProcedure.AppendLine(SQLNiveles.ToString())
                    ' W.* copies every work-table column next to CLAVE, so the queued SUM commands
                    ' can read any variable by name from #RES.
                    SQLStoredProcedure.AppendLine(") AS CLAVE, W.* INTO #RES FROM " & QuoteName(WSTable) & " AS W;")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("-- Las variables del tablero: las filas de su configuración que no son CONFIG")
                    SQLStoredProcedure.AppendLine()
                    SQLStoredProcedure.AppendLine()
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    ' These are the ConfigTable rows that are not CONFIG, in COLUMNA order, which
                    ' is the complement of what GetOperationConfig reads from the same table.
                    SQLStoredProcedure.AppendLine("DECLARE crsVARS CURSOR LOCAL FOR SELECT COL_VAR FROM " & QuoteTableName(ConfigTable) & " WHERE COL_VAR <> 'CONFIG' ORDER BY COLUMNA")
                    SQLStoredProcedure.AppendLine()
                    SQLStoredProcedure.AppendLine("OPEN crsVARS")
                    SQLStoredProcedure.AppendLine("FETCH NEXT FROM crsVARS INTO @VAR")
                    ' This BEGIN pairs with the END written after the final SELECT, so the
                    ' variable loop, the step inserts and the result all run inside it.
                    SQLStoredProcedure.AppendLine("BEGIN")
                    SQLStoredProcedure.AppendLine()
                    SQLStoredProcedure.AppendLine("WHILE @@FETCH_STATUS = 0")
                    SQLStoredProcedure.AppendLine("BEGIN")
                    SQLStoredProcedure.AppendLine("-- La suma de la variable en cada combinación de niveles")
                    ' For @VAR = VENTAS the queued command is "INSERT INTO #LASTRES (...) SELECT
                    ' 0, CLAVE, N'VENTAS', SUM([VENTAS]) FROM #RES GROUP BY CLAVE". REPLACE
                    ' doubles quotes for the string literal, and QUOTENAME brackets the column
                    ' name.
                    SQLStoredProcedure.AppendLine("INSERT INTO #SQLQUERY (CMD) VALUES (N'INSERT INTO #LASTRES (NIVEL, CLAVE, VARIABLE, TOTAL) SELECT 0, CLAVE, N''' + REPLACE(@VAR, N'''', N'''''') + N''', SUM(' + QUOTENAME(@VAR) + N') FROM #RES GROUP BY CLAVE');")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine()
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine()
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("BEGIN")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine()
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    ' Runs the queued commands in ID order through dynamic EXEC, which can still
                    ' see the procedure's temporary tables.
                    SQLStoredProcedure.AppendLine("DECLARE crsACTLEVELS CURSOR LOCAL FOR SELECT CMD FROM #SQLQUERY ORDER BY ID")
                    SQLStoredProcedure.AppendLine("OPEN crsACTLEVELS")
                    SQLStoredProcedure.AppendLine("FETCH NEXT FROM crsACTLEVELS INTO @CMD")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("WHILE @@FETCH_STATUS = 0")
                    SQLStoredProcedure.AppendLine("BEGIN")
                    SQLStoredProcedure.AppendLine("EXEC(@CMD)")
                    SQLStoredProcedure.AppendLine()
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine()
                    SQLStoredProcedure.AppendLine()
                    SQLStoredProcedure.AppendLine("FETCH NEXT FROM crsACTLEVELS INTO @CMD")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("END")
                    ' Closing and deallocating here is needed: the same LOCAL cursor name is
                    ' declared again on the next variable and once more after the loop, and
                    ' DECLARE fails while the name still exists.
                    SQLStoredProcedure.AppendLine("CLOSE crsACTLEVELS")
                    SQLStoredProcedure.AppendLine("DEALLOCATE crsACTLEVELS")
                    SQLStoredProcedure.AppendLine()
                    ' The step inserts run once per variable, repeating the same NIVEL keys.
                    ' EXISTS in the final SELECT is unaffected by these repeats.
                    SQLStoredProcedure.AppendLine(SQLPasos3.ToString())
                    SQLStoredProcedure.AppendLine("END")
                    SQLStoredProcedure.AppendLine()
                    ' Emptying #SQLQUERY stops each variable's SUM command from running again on
                    ' later variables, which would add repeated NIVEL 0 rows for earlier
                    ' variables.
                    SQLStoredProcedure.AppendLine("DELETE FROM #SQLQUERY;")
                    SQLStoredProcedure.AppendLine("FETCH NEXT FROM crsVARS INTO @VAR")
                    SQLStoredProcedure.AppendLine("END")
                    SQLStoredProcedure.AppendLine("CLOSE crsVARS")
                    SQLStoredProcedure.AppendLine("DEALLOCATE crsVARS")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine()
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine()
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    ' This block runs after every variable has been processed; its step inserts
                    ' follow the cursor loop.
                    SQLStoredProcedure.AppendLine("BEGIN")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine()
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("DECLARE crsACTLEVELS CURSOR LOCAL FOR SELECT CMD FROM #SQLQUERY ORDER BY ID")
                    SQLStoredProcedure.AppendLine("OPEN crsACTLEVELS")
                    SQLStoredProcedure.AppendLine("FETCH NEXT FROM crsACTLEVELS INTO @CMD")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("WHILE @@FETCH_STATUS = 0")
                    SQLStoredProcedure.AppendLine("BEGIN")
                    SQLStoredProcedure.AppendLine("EXEC(@CMD)")
                    SQLStoredProcedure.AppendLine()
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine()
                    SQLStoredProcedure.AppendLine()
                    SQLStoredProcedure.AppendLine("FETCH NEXT FROM crsACTLEVELS INTO @CMD")
                    SQLStoredProcedure.AppendLine("")
                    SQLStoredProcedure.AppendLine("END")
                    SQLStoredProcedure.AppendLine("CLOSE crsACTLEVELS")
                    SQLStoredProcedure.AppendLine("DEALLOCATE crsACTLEVELS")
                    SQLStoredProcedure.AppendLine()
                    ' SQLPasos2 inserts the step keys one more time after the variable loop; the
                    ' repeats do not change the result.
                    SQLStoredProcedure.AppendLine(SQLPasos2.ToString())
                    SQLStoredProcedure.AppendLine("END")
                    SQLStoredProcedure.AppendLine()
                    SQLStoredProcedure.AppendLine("-- Las sumas de las combinaciones de niveles de los pasos")
                    SQLStoredProcedure.AppendLine()
                    ' Returns a sum only when its key was also produced by some step. With A = 'X'
                    ' and B = 'Y', and D1 not empty, the NIVEL 0 row 'XY' for VENTAS is kept; keys
                    ' that no step produced are dropped.
                    SQLStoredProcedure.AppendLine("SELECT R.CLAVE, R.VARIABLE, R.TOTAL FROM #LASTRES R WHERE R.NIVEL = 0 AND EXISTS (SELECT 1 FROM #LASTRES S WHERE S.NIVEL > 0 AND S.CLAVE = R.CLAVE)")
                    SQLStoredProcedure.AppendLine("ORDER BY R.CLAVE, R.VARIABLE")
                    SQLStoredProcedure.AppendLine()
                    ' Closes the block opened before the variable cursor.
                    SQLStoredProcedure.AppendLine("END")
                    SQLStoredProcedure.AppendLine()
                    ' Drops the temporary tables before the procedure ends, in the reverse order
                    ' of their use.
                    SQLStoredProcedure.AppendLine("IF OBJECT_ID('tempdb..#LASTRES') IS NOT NULL")
                    SQLStoredProcedure.AppendLine("DROP TABLE #LASTRES")
                    SQLStoredProcedure.AppendLine()
                    SQLStoredProcedure.AppendLine("IF OBJECT_ID('tempdb..#SQLQUERY') IS NOT NULL")
                    SQLStoredProcedure.AppendLine("DROP TABLE #SQLQUERY")
                    SQLStoredProcedure.AppendLine()
                    SQLStoredProcedure.AppendLine("IF OBJECT_ID('tempdb..#RES') IS NOT NULL")
                    SQLStoredProcedure.AppendLine("DROP TABLE #RES")
                    SQLStoredProcedure.AppendLine()
                    ' Closes the procedure body opened after AS. The ExecuteNonQuery call below
                    ' sends the whole text as one batch.
                    SQLStoredProcedure.AppendLine("END")

                    ' The whole script goes to the server as one batch, and CREATE or ALTER
                    ' PROCEDURE must be the first statement in its batch. Only the "--" header
                    ' lines may come before sCommand; any real statement added above it makes the
                    ' script fail. It runs on SystemConnectionString, where the existence check above
                    ' looked, so the CREATE/ALTER choice holds.
                    vRet = CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteNonQuery(SQLStoredProcedure.ToString, CONFIG.SystemConnectionString)

                Else
                    MessageBox.Show("El tablero actual no cuenta con definición de columnas para generar el SP", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return vRet
                End If
            Catch ex As Exception
                ' Errors, including a script rejected by the server, are shown and not rethrown,
                ' and vRet keeps 0 because the assignment never completed.
                MessageBox.Show("Ha ocurrido un error en el método: " & ex.TargetSite.Name & vbCrLf & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

            Return vRet
        End Function

        ''' <summary>
        ''' Construye un StoredProcedure precontruído para el
        ''' tablero recien creado, usando una lista de niveles o
        ''' columnas definidas con sus tipos.
        ''' </summary>
        ''' <param name="Levels">Los niveles de clasificación internos</param>
        ''' <returns>Regresa el resultado de la ejecución del script del SP,
        ''' o 0 (Cero) si no se generó.</returns>
        ''' <remarks></remarks>
        Public Function CreateBaseStoredProcedure(ByVal Levels As List(Of CoreFoundation.eBOOK.DataLayer.CLS_CONF_NIVEL), ByVal WSTable As String, ByVal ConfigTable As String, ByVal SPName As String) As Integer
            ' Stays 0 unless the DataTable overload runs and returns a value.
            Dim vRet = 0

            Try
                If Not Levels Is Nothing Then

                    #Region "Definicion Original (Ex-SUMMARIZER)"

                    ' Builds a table with the column names the DataTable overload filters and
                    ' sorts on (Columna, Tipo, Orden, Ocultar), so both overloads share one
                    ' generator.
                    Dim dtLevels As New DataTable("Niveles")
                    dtLevels.Columns.Add("Columna", GetType(String))
                    dtLevels.Columns.Add("Col_Descri", GetType(String))
                    dtLevels.Columns.Add("Tipo", GetType(String))
                    dtLevels.Columns.Add("Orden", GetType(Integer))
                    dtLevels.Columns.Add("Ocultar", GetType(Boolean))
                    dtLevels.Columns.Add("ShowPercentage", GetType(Boolean))

                    Dim drfConfigLevel As DataRow = Nothing
                    Dim itemConfigLevel As CoreFoundation.eBOOK.DataLayer.CLS_CONF_NIVEL = Nothing

                    For Each itemConfigLevel In Levels
                        ' Nothing items are skipped. An empty list gives an empty table, which the
                        ' other overload reports as having no columns and answers with 0.
                        If Not itemConfigLevel Is Nothing Then
                            drfConfigLevel = dtLevels.NewRow()
                            With drfConfigLevel
                                .Item("Columna") = itemConfigLevel.Columna
                                .Item("Col_Descri") = itemConfigLevel.Col_Descri
                                .Item("Tipo") = itemConfigLevel.Tipo
                                .Item("Orden") = itemConfigLevel.Orden
                                .Item("Ocultar") = itemConfigLevel.Ocultar
                                .Item("ShowPercentage") = itemConfigLevel.ShowPercentage
                            End With

                            dtLevels.Rows.Add(drfConfigLevel)
                        End If
                    Next

                    ' The other overload catches and shows its own errors, so its failures arrive
                    ' here as a 0, not as exceptions.
                    vRet = CreateBaseStoredProcedure(dtLevels, WSTable, ConfigTable, SPName)

                    #End Region
                Else
                    ' Only a Nothing list reaches this message; an empty list goes through the
                    ' other overload instead.
                    MessageBox.Show("El tablero actual no cuenta con definición de columnas para generar el SP", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return vRet
                End If


            Catch ex As Exception
                ' Catches errors from building the level table; the nested call has already
                ' handled its own.
                MessageBox.Show("Ha ocurrido un error en el método: " & ex.TargetSite.Name & vbCrLf & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

            Return vRet
        End Function

        ''' <summary>
        ''' Busca los tableros que cumplen con los criterios recibidos.
        ''' Sólo se filtra por los datos que son distintos a los de un
        ''' tablero vacío:
        ''' 1.- Bloque de Detalle.
        ''' 2.- Número de Documento.
        ''' 3.- ID del bloque de consulta.
        ''' 4.- Tipo de Negocio.
        ''' 5.- Departamento.
        ''' 6.- Estatus del tablero.
        ''' 7.- ForRep20.
        ''' 8.- ID.
        ''' 9.- MENU20.
        ''' 10.- Nombre del tablero.
        ''' 11.- Nombre de la tabla de trabajo.
        ''' 12.- Cuenta de empleados.
        ''' 13.- Procedure20.
        ''' 14.- Ruta XLS.
        ''' 15.- Vista de detalle.
        ''' 16.- XLS Formateado.
        ''' </summary>
        ''' <param name="Tablero">Criterios a evaluar</param>
        ''' <returns>Un conjunto de filas que cumplen con esos criterios,
        ''' o bien una exepción en caso de error.</returns>
        ''' <remarks></remarks>
        Public Shared Function FindBy(ByVal Tablero As CLS_EFCONF20) As List(Of CLS_EFCONF20)
            ' A fresh instance supplies the default of every field. A criterion equal to that
            ' default is treated as unset and cannot be searched for; for example, Depto20 = 0
            ' adds no condition.
            Dim BaseEFCONF20 As New CLS_EFCONF20
            ' Collects the conditions. The first one is written bare and each later one gets " AND
            ' ", decided by whether vMight is still empty.
            Dim vMight As String = String.Empty
            Dim dt As DataTable

            ' Stays Nothing when nothing matches; the method never returns an empty list.
            Dim rows As List(Of CLS_EFCONF20) = Nothing

            Try
                If Not Tablero Is Nothing Then
                    ' Example: a criteria object with Depto20 = 3 and all other fields at their
                    ' defaults produces " WHERE (DEPTO20 = 3)".
                    With Tablero

                        '// 1.- Bloque de detalle.
                        If Not (.BloqDet20 = BaseEFCONF20.BloqDet20) Then

                            ' Numeric criteria are Integers, so their text goes into the query
                            ' directly without quotes.
                            If vMight.Trim() = String.Empty Then
                                vMight = vMight & "BLOQDET20 = " & .BloqDet20
                            Else
                                vMight = vMight & " AND BLOQDET20 = " & .BloqDet20
                            End If

                        End If

                        '// 2.- Número de documento, si es distinto.
                        If (Not (.ColNumDoc20.Trim().ToUpper() = BaseEFCONF20.ColNumDoc20.Trim().ToUpper())) Then
                            ' String criteria count as set only if they differ after Trim and
                            ' ToUpper, so text made only of spaces is ignored. The value sent is
                            ' the untrimmed original passed through sqlEscape. A Nothing string
                            ' throws at Trim and is logged and rethrown.
                            If vMight.Trim() = String.Empty Then
                                vMight = vMight & "COLNUMDOC20 = '" & sqlEscape(.ColNumDoc20) & "'"
                            Else
                                vMight = vMight & " AND COLNUMDOC20 = '" & sqlEscape(.ColNumDoc20) & "'"
                            End If

                        End If

                        '// 3.- ID del bloque de Consulta (Referencia, si es distinto).
                        If Not (.Cvebloq20 = BaseEFCONF20.Cvebloq20) Then

                            If vMight.Trim() = String.Empty Then
                                vMight = vMight & "CVEBLOQ20 = " & .Cvebloq20
                            Else
                                vMight = vMight & " AND CVEBLOQ20 = " & .Cvebloq20
                            End If

                        End If

                        '// 4.- Tipo de Negocio (Si es distinto).
                        If Not (.CveTin20 = BaseEFCONF20.CveTin20) Then
                            If vMight.Trim() = String.Empty Then
                                vMight = vMight & "CVETIN20 = " & .CveTin20
                            Else
                                vMight = vMight & " AND CVETIN20 = " & .CveTin20
                            End If

                        End If

                        '// 5.- Departamento (Si es distinto).
                        If Not (.Depto20 = BaseEFCONF20.Depto20) Then

                            If vMight.Trim() = String.Empty Then
                                vMight = vMight & "DEPTO20 = " & .Depto20
                            Else
                                vMight = vMight & " AND DEPTO20 = " & .Depto20
                            End If

                        End If

                        '// 6.- Estatus del Tablero de control (Si es distinto).
                        If Not (.Estatus.Trim().ToUpper() = BaseEFCONF20.Estatus.Trim().ToUpper()) Then

                            If vMight.Trim() = String.Empty Then
                                vMight = vMight & "ESTATUS = '" & sqlEscape(.Estatus) & "'"
                            Else
                                vMight = vMight & " AND ESTATUS = '" & sqlEscape(.Estatus) & "'"
                            End If

                        End If

                        '// 7.- FORREP20 (Si es distinto).
                        If Not (.ForRep20.Trim().ToUpper() = BaseEFCONF20.ForRep20.Trim().ToUpper()) Then

                            If vMight.Trim() = String.Empty Then
                                vMight = vMight & "FORREP20 = '" & sqlEscape(.ForRep20) & "'"
                            Else
                                vMight = vMight & " AND FORREP20 = '" & sqlEscape(.ForRep20) & "'"
                            End If

                        End If

                        '// ID (Si es distinto).
                        If Not (.Id = BaseEFCONF20.Id) Then

                            If vMight.Trim() = String.Empty Then
                                vMight = vMight & "ID = " & .Id
                            Else
                                vMight = vMight & " AND ID = " & .Id
                            End If

                        End If

                        '// MENU20 (Si es distinto).
                        If Not (.Menu20 = BaseEFCONF20.Menu20) Then

                            If vMight.Trim() = String.Empty Then
                                vMight = vMight & "MENU20 = " & .Menu20
                            Else
                                vMight = vMight & " AND MENU20 = " & .Menu20
                            End If

                        End If

                        '// NOMBRE20 (Nombre del tablero)
                        If Not (.Nombre20.Trim().ToUpper() = BaseEFCONF20.Nombre20.Trim().ToUpper()) Then

                            If vMight.Trim() = String.Empty Then
                                vMight = vMight & "NOMBRE20 = '" & sqlEscape(.Nombre20) & "'"
                            Else
                                vMight = vMight & " AND NOMBRE20 = '" & sqlEscape(.Nombre20) & "'"
                            End If

                        End If

                        '// NOMREP20 (Nombre de la tabla de trabajo)
                        If Not (.NomRep20.Trim().ToUpper() = BaseEFCONF20.NomRep20.Trim().ToUpper()) Then

                            If vMight.Trim() = String.Empty Then
                                vMight = vMight & "NOMREP20 = '" & sqlEscape(.NomRep20) & "'"
                            Else
                                vMight = vMight & " AND NOMREP20 = '" & sqlEscape(.NomRep20) & "'"
                            End If

                        End If


                        '// NUMEMP20 (Cuenta de empleados)
                        If Not (.NumEmp20 = BaseEFCONF20.NumEmp20) Then

                            If vMight.Trim() = String.Empty Then
                                vMight = vMight & "NUMEMP20 = " & .NumEmp20
                            Else
                                vMight = vMight & " AND NUMEMP20 = " & .NumEmp20
                            End If

                        End If

                        '// PROCEDURE20 (Nombre del StoredProcedure, si se quiere sumarizar).
                        If Not (.Procedure20.Trim().ToUpper() = BaseEFCONF20.Procedure20.Trim().ToUpper()) Then

                            If vMight.Trim() = String.Empty Then
                                vMight = vMight & "PROCEDURE20 = '" & sqlEscape(.Procedure20) & "'"
                            Else
                                vMight = vMight & " AND PROCEDURE20 = '" & sqlEscape(.Procedure20) & "'"
                            End If

                        End If

                        '// RUTAXLS20 (Ruta XLS)
                        If Not (.RutaXls20.Trim().ToUpper() = BaseEFCONF20.RutaXls20.Trim().ToUpper()) Then

                            If vMight.Trim() = String.Empty Then
                                vMight = vMight & "RUTAXLS20 = '" & sqlEscape(.RutaXls20) & "'"
                            Else
                                vMight = vMight & " AND RUTAXLS20 = '" & sqlEscape(.RutaXls20) & "'"
                            End If

                        End If

                        '// VISTADET20 (Vista de detalle)
                        If Not (.VistaDet20 = BaseEFCONF20.VistaDet20) Then

                            If vMight.Trim() = String.Empty Then
                                vMight = vMight & "VISTADET20 = " & .VistaDet20
                            Else
                                vMight = vMight & " AND VISTADET20 = " & .VistaDet20
                            End If

                        End If

                        '// XLSFORMATEADO20 (XLS Formateado)
                        If Not (.XlsFormateado20.Trim().ToUpper() = BaseEFCONF20.XlsFormateado20.Trim().ToUpper()) Then

                            If vMight.Trim() = String.Empty Then
                                vMight = vMight & "XLSFORMATEADO20 = '" & sqlEscape(.XlsFormateado20) & "'"
                            Else
                                vMight = vMight & " AND XLSFORMATEADO20 = '" & sqlEscape(.XlsFormateado20) & "'"
                            End If

                        End If

                        ' If no field differs from the defaults, vMight stays empty and the query
                        ' has no WHERE, so every EFCONF20 row is returned.
                        If Not vMight.Trim() = String.Empty Then
                            vMight = " WHERE (" & vMight & ")"
                        End If


                        ' Only IDs are fetched. Each one is then loaded through New(Id), which
                        ' costs one more query per match and throws if that row cannot be read.
                        dt = CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable("SELECT ID FROM EFCONF20" & vMight, CONFIG.SystemConnectionString)

                        If Not dt Is Nothing Then

                            If dt.Rows.Count > 0 Then
                                rows = New List(Of CLS_EFCONF20)()

                                For Each dr As DataRow In dt.Rows
                                    ' Rows with a NULL ID are skipped rather than loaded.
                                    If Not IsDBNull(dr("ID")) Then
                                        rows.Add(New CLS_EFCONF20(dr("ID")))
                                    End If
                                Next
                            End If

                        End If


                    End With
                Else
                    ' A Nothing criteria object is rejected; it is logged and rethrown by the
                    ' Catch below.
                    Throw New Exception("El objeto no puede ser vacío")
                End If

            Catch ex As Exception
                ' The exception is logged and rethrown, not wrapped, unlike in the other methods.
                Console.WriteLine("Ocurrió un error al buscar los tableros: " & ex.Message)
                Throw ex
            End Try

            Return rows
        End Function

        ''' <summary>
        ''' Wraps the name in brackets and doubles every "]", so "a]b" becomes "[a]]b]" and stays
        ''' one identifier.
        ''' </summary>
        Private Shared Function QuoteName(ByVal name As String) As String
            Return "[" & name.Replace("]", "]]") & "]"
        End Function

        ''' <summary>
        ''' Splits on dots, trims each part and strips its surrounding brackets before quoting it
        ''' again. Both "dbo.CFG" and " [dbo].[CFG] " become "[dbo].[CFG]".
        ''' </summary>
        Private Shared Function QuoteTableName(ByVal name As String) As String
            Dim parts() As String = name.Trim().Split("."c)
            For i As Integer = 0 To parts.Length - 1
                parts(i) = QuoteName(parts(i).Trim().TrimStart("["c).TrimEnd("]"c))
            Next
            Return String.Join(".", parts)
        End Function

#End Region

    End Class

End Namespace
