' Maps one row of MINETRA_CONF_TRANSF_VIRTUAL onto an object and moves it to and from the database
' through SqlHelper and [GLOBAL].CONFIG.SystemConnectionString. Reads go through the private load
' overloads, which copy the first row of whatever query they get into the backing fields; the id
' constructor, getObjectFromBookId and findBy all end there. Writes are literal SQL text, either
' built from the fields (GetInsertScript and GetUpdateScript feeding Insert and Update) or from
' loose string arguments (the Oracle-named methods, which execute at once). Most runtime failures
' are written to the console and turned into -1 or Nothing rather than thrown, while the script
' builders rethrow.
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Namespace eBOOK.DataLayer
''' <summary>
''' Holds one row of MINETRA_CONF_TRANSF_VIRTUAL. The text fields from USERVIDOR to USTOREDPRO
''' start as empty strings. FileName, WorkSheet, Protocolo and Service_Name start as Nothing until a
''' row is loaded.
''' </summary>
Public Class CLS_Conf_TransfVirtual
    ''' <summary>
    ''' Row key, filled from UID by load and left unchanged there when UID is DBNull; it appears
    ''' only in the WHERE of GetUpdateScript and is never part of an INSERT.
    ''' </summary>
    Private m_uid As Integer
    Private m_Ucve_bloq As Integer
    Private m_uservidor As String = String.Empty
    Private m_uusuario As String = String.Empty
    Private m_upassword As String = String.Empty
    Private m_udatabase As String = String.Empty
    Private m_utableschema As String = String.Empty
    Private m_utable As String = String.Empty
    Private m_ukeycol As String = String.Empty
    Private m_utabequiv As String = String.Empty
    Private m_ustoredprocedure As String = String.Empty
    ''' <summary>
    ''' Like m_uid and m_Ucve_bloq, load leaves this unchanged when its column is DBNull, whereas
    ''' UseFile, Puerto and ProveedorBD are reset to 0 in that case.
    ''' </summary>
    Private m_uAvanceAct As Integer
    ''' <summary>
    ''' A load that gets this far sets it to String.Empty, not Nothing, when FILENAME is DBNull, and
    ''' the same holds for m_Workshet, m_Protocolo and m_servicename.
    ''' </summary>
    Private m_Filename As String
    Private m_UseFile As Integer
    Private m_Workshet As String
    ''' <summary>
    ''' Filled by load with Rows.Count + 1 slots, every one but the last holding the first row's
    ''' trimmed UKEYCOL; no INSERT or UPDATE here writes it.
    ''' </summary>
    Private m_uKeyColnames() As String
    Private m_Protocolo As String
    ''' <summary>
    ''' Held as an Integer here, while GetInsertScriptOracle and GetUpdateScriptOracle take the port
    ''' as a string.
    ''' </summary>
    Private m_Puerto As Integer
    Private m_servicename As String
    ''' <summary>
    ''' Stored in the PROVEEDORBD column as a plain Integer; it is separate from m_ProveedorBDV and
    ''' nothing in this class keeps the two in step.
    ''' </summary>
    Private m_ProveedorBD As Integer
    ''' <summary>
    ''' Set only by the constructors, to SQLSERVER, and by the ProveedorBDVirtual setter; no SQL
    ''' here reads or writes it, so it is not persisted.
    ''' </summary>
    Private m_ProveedorBDV As ProveedorBDV

    Public Enum ProveedorBDV
        SQLSERVER = 0
        ORACLE = 1
    End Enum

    Public Property UId() As Integer
        Get
            Return m_uid
        End Get
        Set(ByVal Value As Integer)
            m_uid = Value
        End Set
    End Property

    ''' <summary>
    ''' Written as a bare number by both script builders; load maps a DBNull USEFILE to 0.
    ''' </summary>
    Public Property UseFile() As Integer
        Get
            Return m_UseFile
        End Get
        Set(ByVal Value As Integer)
            m_UseFile = Value
        End Set
    End Property
    Public Property UCve_bloq() As Integer
        Get
            Return m_Ucve_bloq
        End Get
        Set(ByVal Value As Integer)
            m_Ucve_bloq = Value
        End Set
    End Property

    Public Property UServidor() As String
        Get
            Return m_uservidor
        End Get
        Set(ByVal Value As String)
            m_uservidor = Value
        End Set
    End Property

    Public Property UUsuario() As String
        Get
            Return m_uusuario
        End Get
        Set(ByVal Value As String)
            m_uusuario = Value
        End Set
    End Property

    Public Property UPassword() As String
        Get
            Return m_upassword
        End Get
        Set(ByVal Value As String)
            m_upassword = Value
        End Set
    End Property

    Public Property UDatabase() As String
        Get
            Return m_udatabase
        End Get
        Set(ByVal Value As String)
            m_udatabase = Value
        End Set
    End Property

    Public Property UTableSchema() As String
        Get
            Return m_utableschema
        End Get
        Set(ByVal Value As String)
            m_utableschema = Value
        End Set
    End Property

    Public Property UTable() As String
        Get
            Return m_utable
        End Get
        Set(ByVal Value As String)
            m_utable = Value
        End Set
    End Property

    Public Property UKeyCol() As String
        Get
            Return m_ukeycol
        End Get
        Set(ByVal Value As String)
            m_ukeycol = Value
        End Set
    End Property

    Public Property UTabEquiv() As String
        Get
            Return m_utabequiv
        End Get
        Set(ByVal Value As String)
            m_utabequiv = Value
        End Set
    End Property

    Public Property UStoredProcedure() As String
        Get
            Return m_ustoredprocedure
        End Get
        Set(ByVal Value As String)
            m_ustoredprocedure = Value
        End Set
    End Property

    Public Property UAvanceAct() As Integer
        Get
            Return m_uAvanceAct
        End Get
        Set(ByVal Value As Integer)
            m_uAvanceAct = Value
        End Set
    End Property
    Public Property FileName() As String
        Get
            Return m_Filename
        End Get
        Set(ByVal Value As String)
            m_Filename = Value
        End Set
    End Property
    Public Property WorkSheet() As String
        Get
            Return m_Workshet
        End Get
        Set(ByVal Value As String)
            m_Workshet = Value
        End Set
    End Property
    ''' <summary>
    ''' Hands out the array itself, so changing its elements through this property changes this
    ''' object's array.
    ''' </summary>
    Public Property KeyColNames() As String()
        Get
            Return m_uKeyColnames
        End Get
        Set(ByVal Value As String())
            m_uKeyColnames = Value
        End Set
    End Property
    Public Property Protocolo() As String
        Get
            Return m_Protocolo
        End Get
        Set(ByVal Value As String)
            m_Protocolo = Value
        End Set
    End Property
    Public Property Puerto() As Integer
        Get
            Return m_Puerto
        End Get
        Set(ByVal Value As Integer)
            m_Puerto = Value
        End Set
    End Property
    Public Property Service_Name As String
        Get
            Return m_servicename
        End Get
        Set(value As String)
            m_servicename = value
        End Set
    End Property
    Public Property ProveedorBD As Integer
        Get
            Return m_ProveedorBD
        End Get
        Set(value As Integer)
            m_ProveedorBD = value
        End Set
    End Property

    Public Property ProveedorBDVirtual As ProveedorBDV
        Get
            Return m_ProveedorBDV
        End Get
        Set(value As ProveedorBDV)
            m_ProveedorBDV = value
        End Set
    End Property
    ''' <summary>
    ''' Every other field keeps its declared initial value; constructing this way runs no query.
    ''' </summary>
    Public Sub New()
        Me.m_ProveedorBDV = ProveedorBDV.SQLSERVER
    End Sub

    ''' <summary>
    ''' Loads the row whose UID equals id. If no row matches or the query fails, the object keeps
    ''' its defaults and UId stays 0, which is the only sign that nothing was found.
    ''' </summary>
    Public Sub New(ByVal id As Integer)
        Me.m_ProveedorBDV = ProveedorBDV.SQLSERVER
        Me.load(id)
    End Sub

    ''' <summary>
    ''' Builds a literal INSERT rather than a parameterised command. Text fields pass through
    ''' SqlQuote. UID is not listed, so its value comes from the table. Any failure is
    ''' rethrown as a plain Exception that carries only the message and no inner exception.
    ''' </summary>
    Public Function GetInsertScript() As String
        Dim sql As String = String.Empty
        Try
            ' The eighteen columns listed here must stay in the same order as the eighteen Append
            ' calls below.
            Dim sb As New System.Text.StringBuilder("INSERT INTO MINETRA_CONF_TRANSF_VIRTUAL (UCVE_BLOQ ,USERVIDOR ,UUSUARIO ,UPASSWORD ,UDATABASE ,UTABSCHEMA ,UTABLE ,UKEYCOL ,UTABEQUI ,USTOREDPRO, UAVANCEACT, USEFILE, Filename,Workshet, Service_Name,Protocolo,Puerto, ProveedorBD) VALUES (")
            ' Integer fields are concatenated as bare numbers, while the text fields go through
            ' SqlQuote.
            sb.Append(m_Ucve_bloq & ",")
            sb.Append(SqlQuote(m_uservidor) & ",")
            sb.Append(SqlQuote(m_uusuario) & ",")
            sb.Append(SqlQuote(m_upassword) & ",")
            sb.Append(SqlQuote(m_udatabase) & ",")
            sb.Append(SqlQuote(m_utableschema) & ",")
            sb.Append(SqlQuote(m_utable) & ",")
            sb.Append(SqlQuote(m_ukeycol) & ",")
            sb.Append(SqlQuote(m_utabequiv) & ",")
            sb.Append(SqlQuote(m_ustoredprocedure) & ",")
            sb.Append(Me.m_UAvanceAct & ",")
            sb.Append(Me.m_UseFile & ",")
            sb.Append(SqlQuote(m_Filename) & ",")
            sb.Append(SqlQuote(m_workshet) & ",")
            sb.Append(SqlQuote(Me.m_servicename) & ",")
            sb.Append(SqlQuote(m_Protocolo) & ",")
            ' Puerto is an Integer but is handed to SqlQuote like the text fields, and ProveedorBD
            ' is converted with CStr first; GetUpdateScript does the same.
            sb.Append(SqlQuote(Me.m_Puerto) & ",")
            ' No trailing semicolon is added; Insert supplies its own separator before the SELECT.
            sb.Append(SqlQuote(CStr(Me.m_ProveedorBD)) & ")")


            sql = sb.ToString
        Catch ex As Exception
            Dim errMsg As String = "Error al Generar el Script de alta de Datos ! : " & ex.Message
            Console.WriteLine(errMsg)
            Throw New Exception(errMsg)
        End Try
        Return sql
    End Function

    ''' <summary>
    ''' Runs the INSERT and SCOPE_IDENTITY() in one batch so the value returned is the identity
    ''' created by this insert in this scope. The new id is returned but not stored in UId, so a
    ''' caller that wants to Update afterwards must set UId itself. On any failure the message goes
    ''' to the console and -1 is returned instead of an exception.
    ''' </summary>
    Public Overloads Function Insert() As Integer
        Try
            Dim id As Integer = SqlHelper.ExecuteScalar(Me.GetInsertScript & "; SELECT SCOPE_IDENTITY()", [GLOBAL].CONFIG.SystemConnectionString)

            Return id
        Catch ex As Exception
            Console.WriteLine("Error al Insertar los Datos en " & ex.TargetSite.Name & " : " & ex.Message) : Return -1
        End Try
    End Function

    ''' <summary>
    ''' Mirrors GetInsertScript column for column and adds a WHERE on m_uid, so the object must
    ''' already carry the row's UId from load or from an assignment; an object still at UId 0
    ''' targets UID 0.
    ''' </summary>
    Public Function GetUpdateScript() As String
        Try
            Dim sb As New System.Text.StringBuilder("UPDATE MINETRA_CONF_TRANSF_VIRTUAL SET ")
            sb.Append("UCVE_BLOQ=" & m_Ucve_bloq & ",")
            sb.Append("USERVIDOR=" & SqlQuote(m_uservidor) & ",")
            sb.Append("UUSUARIO=" & SqlQuote(m_uusuario) & ",")
            sb.Append("UPASSWORD=" & SqlQuote(m_upassword) & ",")
            sb.Append("UDATABASE=" & SqlQuote(m_udatabase) & ",")
            sb.Append("UTABSCHEMA=" & SqlQuote(m_utableschema) & ",")
            sb.Append("UTABLE=" & SqlQuote(m_utable) & ",")
            sb.Append("UKEYCOL=" & SqlQuote(m_ukeycol) & ",")
            sb.Append("UTABEQUI=" & SqlQuote(m_utabequiv) & ",")
            sb.Append("USTOREDPRO=" & SqlQuote(m_ustoredprocedure) & ",")
            sb.Append("UAVANCEACT=" & Me.m_UAvanceAct & ",")
            sb.Append("USEFILE=" & Me.m_UseFile & ",")
            sb.Append("FILENAME=" & SqlQuote(m_Filename) & ",")
            sb.Append("WORKSHET=" & SqlQuote(m_workshet) & ",")
            sb.Append("SERVICE_NAME=" & SqlQuote(Me.m_servicename) & ",")
            sb.Append("PROTOCOLO=" & SqlQuote(m_Protocolo) & ",")
            sb.Append("PUERTO=" & SqlQuote(m_Puerto) & ",")
            sb.Append("PROVEEDORBD=" & SqlQuote(CStr(Me.m_ProveedorBD)))
            ' The key is the only condition; for example UId 12 appends " WHERE UID=12;".
            sb.Append(" WHERE UID=" & Me.m_uid & ";")


            Return sb.ToString
        Catch ex As Exception
            Dim errMsg As String = "Error al Generar el Script de Actualización del Objeto !" + ex.Message
            Console.WriteLine(errMsg)
            Throw New Exception(errMsg)
        End Try
    End Function

    ''' <summary>
    ''' Passes the UPDATE, which contains no SELECT, to ExecuteScalar and returns its result
    ''' converted to Integer; -1 means an exception was caught and logged.
    ''' </summary>
    Public Overloads Function Update() As Integer
        Try
            Dim id As Integer = SqlHelper.ExecuteScalar(Me.GetUpdateScript, [GLOBAL].CONFIG.SystemConnectionString)
            Return id
        Catch ex As Exception
            Console.WriteLine("Error al Actualizar los cambios en " & ex.TargetSite.Name & " : " & ex.Message) : Return -1
        End Try
    End Function



    ''' <summary>
    ''' Builds the UID lookup and delegates to the two-argument overload, which does all the
    ''' reading.
    ''' </summary>
    Private Overloads Sub load(ByVal id As Integer)
        Dim sql As String = "SELECT * FROM MINETRA_CONF_TRANSF_VIRTUAL WHERE UID=" & id
        Me.load(id, sql)
    End Sub

    ''' <summary>
    ''' Copies the first row of the query's result into the fields; id is not used, the row is
    ''' chosen only by sql. Exceptions are logged and swallowed, so fields assigned before a failure
    ''' keep their new values while the rest keep their old ones.
    ''' </summary>
    Private Overloads Sub load(ByVal id As Integer, ByVal sql As String)
        Try
            Dim dt As DataTable = SqlHelper.ExecuteDatatable(sql, [GLOBAL].CONFIG.SystemConnectionString)

            ' A missing table and an empty one both leave every field untouched.
            If (Not dt Is Nothing) Then

                If (dt.Rows.Count > 0) Then

                    If (Not IsDBNull(dt.Rows(0)("UID"))) Then
                        m_uid = CType(dt.Rows(0)("UID"), Integer)
                    End If

                    If (Not IsDBNull(dt.Rows(0)("UCVE_BLOQ"))) Then
                        m_Ucve_bloq = CType(dt.Rows(0)("UCVE_BLOQ"), Integer)
                    End If

                    ' ToString turns DBNull into an empty string before Trim; a column absent from
                    ' the result makes the row indexer throw, which ends the load at that point.
                    m_uservidor = dt.Rows(0)("USERVIDOR").ToString.Trim
                    m_uusuario = dt.Rows(0)("UUSUARIO").ToString.Trim
                    m_upassword = dt.Rows(0)("UPASSWORD").ToString.Trim
                    m_udatabase = dt.Rows(0)("UDATABASE").ToString.Trim
                    m_utableschema = dt.Rows(0)("UTABSCHEMA").ToString.Trim
                    m_utable = dt.Rows(0)("UTABLE").ToString.Trim
                    m_ukeycol = dt.Rows(0)("UKEYCOL").ToString.Trim
                    m_utabequiv = dt.Rows(0)("UTABEQUI").ToString.Trim
                    m_ustoredprocedure = dt.Rows(0)("USTOREDPRO").ToString.Trim
                    If Not IsDBNull(dt.Rows(0)("UAVANCEACT")) Then m_uAvanceAct = CType(dt.Rows(0)("UAVANCEACT"), Integer)
                    If (IsDBNull(dt.Rows(0)("USEFILE"))) Then
                        m_UseFile = 0
                    Else
                        m_UseFile = CType(dt.Rows(0)("USEFILE"), Integer)
                    End If
                    If (IsDBNull(dt.Rows(0)("FILENAME"))) Then
                        m_Filename = String.Empty
                    Else
                        m_Filename = dt.Rows(0)("FILENAME").ToString.Trim
                    End If
                    If (IsDBNull(dt.Rows(0)("WORKSHET"))) Then
                        m_Workshet = String.Empty
                    Else
                        m_Workshet = dt.Rows(0)("WORKSHET").ToString.Trim
                    End If
                    ' ReDim takes an upper bound, so n rows give n + 1 slots and the loop fills
                    ' slots 0 to n - 1 from the first row only; one row yields {UKEYCOL, Nothing}.
                    ReDim m_uKeyColnames(dt.Rows.Count)
                    For i As Integer = 1 To dt.Rows.Count
                        m_uKeyColnames(i - 1) = dt.Rows(0)("UKEYCOL").ToString.Trim
                    Next
                    If (IsDBNull(dt.Rows(0)("PROTOCOLO"))) Then
                        m_Protocolo = String.Empty
                    Else
                        ' PROTOCOLO and SERVICE_NAME, unlike the other text columns, are stored
                        ' without trimming.
                        m_Protocolo = dt.Rows(0)("PROTOCOLO").ToString
                    End If
                    If (IsDBNull(dt.Rows(0)("PUERTO"))) Then
                        m_Puerto = 0
                    Else
                        m_Puerto = CType(dt.Rows(0)("PUERTO"), Integer)
                    End If
                    If (IsDBNull(dt.Rows(0)("SERVICE_NAME"))) Then
                        m_servicename = String.Empty
                    Else
                        m_servicename = dt.Rows(0)("SERVICE_NAME").ToString
                    End If
                    If (IsDBNull(dt.Rows(0)("PROVEEDORBD"))) Then
                        m_ProveedorBD = 0
                    Else
                        m_ProveedorBD = CType(dt.Rows(0)("PROVEEDORBD"), Integer)
                    End If
                End If
            End If

        Catch ex As Exception
            Console.WriteLine("Error al Cargar los datos en " & ex.TargetSite.Name & " : " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Joins configuration rows to the procedure catalog through DQ_MINETRA_CONF_PROCEDURE and
    ''' keeps only pairs with the same UCVE_BLOQ. Returns Nothing, not an empty table, when nothing
    ''' matches. Exceptions are not caught here, so they reach the caller.
    ''' </summary>
    Public Function getConf_VirtualFromProcedure(ByVal Procedure As String) As DataTable
        Dim sql As String = ""
        ' Both tables are selected with .*, so the result carries columns from each that share
        ' names such as UID and UCVE_BLOQ.
        sql &= "SELECT [MINETRA_CONF_TRANSF_VIRTUAL].* ,[MINETRA_CAT_PROCEDIMIENTO].*  "
        sql &= "From [DQ_MINETRA_CONF_PROCEDURE] inner join [MINETRA_CONF_TRANSF_VIRTUAL] "
        sql &= "ON [DQ_MINETRA_CONF_PROCEDURE].[User_ID_Conf_Virtual]=[MINETRA_CONF_TRANSF_VIRTUAL].[UID] "
        sql &= "inner join [MINETRA_CAT_PROCEDIMIENTO] "
        sql &= "ON [DQ_MINETRA_CONF_PROCEDURE].[User_ID_Procedimiento]=[MINETRA_CAT_PROCEDIMIENTO].[UID] "
        sql &= "where [DQ_MINETRA_CONF_PROCEDURE].[UCVE_BLOQ]=[MINETRA_CONF_TRANSF_VIRTUAL].[UCVE_BLOQ]  "
        ' Single quotes in Procedure are doubled so the value stays inside its literal; for
        ' example a'b becomes 'a''b'.
        sql &= "and [MINETRA_CAT_PROCEDIMIENTO].[UPROCEDIMIENTO] = '" & Replace(Procedure, "'", "''") & "'"
        Dim dt As DataTable = SqlHelper.ExecuteDatatable(sql, [GLOBAL].CONFIG.SystemConnectionString)
        If Not dt Is Nothing Then
            If (dt.Rows.Count > 0) Then
                Return dt
            End If
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Despite its name it executes the INSERT at once with ExecuteNonQuery and returns Nothing.
    ''' Its parameters share the field names and shadow them, so the object's own state is ignored
    ''' and only these nine columns are written. Puerto and ProveedorBD arrive as strings and pass
    ''' through SqlQuote. Errors are logged and rethrown as a plain Exception carrying only the
    ''' message.
    ''' </summary>
    Public Function GetInsertScriptOracle(ByVal m_uservidor As String, ByVal m_uusuario As String, ByVal m_upassword As String, ByVal m_udatabase As String, ByVal m_ustoredprocedure As String, ByVal m_Service_Name As String, ByVal m_Protocolo As String, ByVal m_Puerto As String, ByVal m_ProveedorBD As String)
        Try
            Dim sb As New System.Text.StringBuilder("INSERT INTO MINETRA_CONF_TRANSF_VIRTUAL (USERVIDOR ,UUSUARIO ,UPASSWORD ,UDATABASE ,USTOREDPRO, Service_Name, Protocolo, Puerto, ProveedorBD) VALUES (")
            sb.Append(SqlQuote(m_uservidor) & ",")
            sb.Append(SqlQuote(m_uusuario) & ",")
            sb.Append(SqlQuote(m_upassword) & ",")
            sb.Append(SqlQuote(m_udatabase) & ",")
            sb.Append(SqlQuote(m_ustoredprocedure) & ",")
            sb.Append(SqlQuote(m_Service_Name) & ",")
            sb.Append(SqlQuote(m_Protocolo) & ",")
            sb.Append(SqlQuote(m_Puerto) & ",")
            sb.Append(SqlQuote(m_ProveedorBD) & ")")
            ' Unlike Insert, no identity is read back, so a caller needing the new UID has to
            ' query for it.
            SqlHelper.ExecuteNonQuery(sb.ToString, [GLOBAL].CONFIG.SystemConnectionString)
        Catch ex As Exception
            Dim errMsg As String = "Error al Generar el Script de alta de Datos ! : " & ex.Message
            Console.WriteLine(errMsg)
            Throw New Exception(errMsg)
        End Try
    End Function

    ''' <summary>
    ''' Executes the UPDATE at once, with parameters shadowing the fields as in
    ''' GetInsertScriptOracle; UCVE_BLOQ, UTABSCHEMA, UTABLE, UKEYCOL, UTABEQUI, UAVANCEACT,
    ''' USEFILE, FILENAME and WORKSHET keep their stored values.
    ''' </summary>
    Public Function GetUpdateScriptOracle(ByVal m_uservidor As String, ByVal m_uusuario As String, ByVal m_upassword As String, ByVal m_udatabase As String, ByVal m_ustoredprocedure As String, ByVal m_Service_Name As String, ByVal m_Protocolo As String, ByVal m_Puerto As String, ByVal m_ProveedorBD As String, ByVal ID As Integer)
        Try
            Dim sb As New System.Text.StringBuilder("UPDATE MINETRA_CONF_TRANSF_VIRTUAL SET ")
            sb.Append("USERVIDOR=" & SqlQuote(m_uservidor) & ",")
            sb.Append("UUSUARIO=" & SqlQuote(m_uusuario) & ",")
            sb.Append("UPASSWORD=" & SqlQuote(m_upassword) & ",")
            sb.Append("UDATABASE=" & SqlQuote(m_udatabase) & ",")
            sb.Append("USTOREDPRO=" & SqlQuote(m_ustoredprocedure) & ",")
            sb.Append("SERVICE_NAME=" & SqlQuote(m_Service_Name) & ",")
            sb.Append("PROTOCOLO=" & SqlQuote(m_Protocolo) & ",")
            sb.Append("PUERTO=" & SqlQuote(m_Puerto) & ",")
            sb.Append("PROVEEDORBD=" & SqlQuote(m_ProveedorBD))
            ' The row changes only if its USTOREDPRO already equals the value being written; a row
            ' with UID 7 and USTOREDPRO 'p1' is left alone by a call passing 'p2' and 7, and no
            ' error is raised when nothing matches.
            sb.Append(String.Format(" WHERE USTOREDPRO = '{0}' AND UID = {1}", Replace(m_ustoredprocedure, "'", "''"), ID))
            SqlHelper.ExecuteNonQuery(sb.ToString, [GLOBAL].CONFIG.SystemConnectionString)
        Catch ex As Exception
            Dim errMsg As String = "Error al Generar el Script de Actualización del Objeto !" + ex.Message
            Console.WriteLine(errMsg)
            Throw New Exception(errMsg)
        End Try
    End Function

    Public Function Delete(ByVal ID As Integer) As Integer
        Try
            Dim resultado As Integer = SqlHelper.ExecuteScalar("DELETE FROM MINETRA_CONF_TRANSF_VIRTUAL WHERE UID=" & ID & "; SELECT @@ROWCOUNT", [GLOBAL].CONFIG.SystemConnectionString)
            Return resultado
        Catch ex As Exception
            Console.WriteLine("Error al Actualizar los cambios en " & ex.TargetSite.Name & " : " & ex.Message) : Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns a new instance even when no row has UVOLADMIN_PADRE equal to bookId, because load
    ''' swallows failures; in that case UId is still 0.
    ''' </summary>
    Public Shared Function getObjectFromBookId(ByVal bookId As Integer) As CLS_Conf_TransfVirtual
        Dim volFisico As New CLS_Conf_TransfVirtual()
        volFisico.load_byVolAdminPadre(bookId)
        Return volFisico
    End Function

    Private Overloads Sub load_byVolAdminPadre(ByVal id As Integer)
        ' Several rows may share the parent value; the query has no ORDER BY and only the first
        ' row returned is loaded.
        Dim sql As String = "SELECT * FROM MINETRA_CONF_TRANSF_VIRTUAL WHERE UVOLADMIN_PADRE=" & id
        Me.load(id, sql)
    End Sub

    ''' <summary>
    ''' Query by example: each compared property of Conf that differs from a freshly constructed
    ''' object becomes an equality condition, joined with and. A value left at its default (0, empty
    ''' or Nothing) cannot be searched for, so UCve_bloq = 0 is never a filter. FileName, WorkSheet,
    ''' UseFile, KeyColNames and ProveedorBDVirtual are not compared. Returns Nothing for a Nothing
    ''' argument, no matches or any logged exception.
    ''' </summary>
    Public Shared Function findBy(ByVal Conf As CLS_Conf_TransfVirtual) As CLS_Conf_TransfVirtual()
        Try
            Dim where As String = String.Empty
            If Not Conf Is Nothing Then

                ' Serves only as the baseline of default values; the parameterless constructor
                ' runs no query.
                Dim origen As New CLS_Conf_TransfVirtual()
                'Comparamos los campos que son distintos para después pasarlos a la consulta SQL
                If Conf.UAvanceAct <> origen.UAvanceAct Then
                    ' where is empty only before the first condition, which decides whether the
                    ' "and" prefix is needed; the same pattern repeats for every property below.
                    If (where.Trim = String.Empty) Then
                        where &= " UAvanceAct = " & Conf.UAvanceAct
                    Else
                        where &= " and UAvanceAct = " & Conf.UAvanceAct
                    End If
                End If
                If Conf.UCve_bloq <> origen.UCve_bloq Then
                    If (where.Trim = String.Empty) Then
                        where &= " UCve_bloq = " & Conf.UCve_bloq
                    Else
                        where &= " and UCve_bloq = " & Conf.UCve_bloq
                    End If
                End If
                ' Visual Basic string comparison treats Nothing and an empty string as equal, so
                ' Protocolo and Service_Name, which start as Nothing, are skipped when left empty;
                ' quotes are doubled before embedding.
                If Conf.UDatabase <> origen.UDatabase Then
                    If (where.Trim = String.Empty) Then
                        where &= " UDatabase = '" & Replace(Conf.UDatabase, "'", "''") & "'"
                    Else
                        where &= " and UDatabase = '" & Replace(Conf.UDatabase, "'", "''") & "'"
                    End If
                End If
                If Conf.UId <> origen.UId Then
                    If (where.Trim = String.Empty) Then
                        where &= " UId = " & Conf.UId
                    Else
                        where &= " and UId = " & Conf.UId
                    End If
                End If
                If Conf.UKeyCol <> origen.UKeyCol Then
                    If (where.Trim = String.Empty) Then
                        where &= " UKeyCol = '" & Replace(Conf.UKeyCol, "'", "''") & "'"
                    Else
                        where &= " and UKeyCol = '" & Replace(Conf.UKeyCol, "'", "''") & "'"
                    End If
                End If
                If Conf.UPassword <> origen.UPassword Then
                    If (where.Trim = String.Empty) Then
                        where &= " UPassword = '" & Replace(Conf.UPassword, "'", "''") & "'"
                    Else
                        where &= " and UPassword = '" & Replace(Conf.UPassword, "'", "''") & "'"
                    End If
                End If
                If Conf.UServidor <> origen.UServidor Then
                    If (where.Trim = String.Empty) Then
                        where &= " UServidor = '" & Replace(Conf.UServidor, "'", "''") & "'"
                    Else
                        where &= " and UServidor = '" & Replace(Conf.UServidor, "'", "''") & "'"
                    End If
                End If
                If Conf.UStoredProcedure <> origen.UStoredProcedure Then
                    If (where.Trim = String.Empty) Then
                        where &= " USTOREDPRO = '" & Replace(Conf.UStoredProcedure, "'", "''") & "'"
                    Else
                        where &= " and USTOREDPRO = '" & Replace(Conf.UStoredProcedure, "'", "''") & "'"
                    End If
                End If
                If Conf.UTabEquiv <> origen.UTabEquiv Then
                    If (where.Trim = String.Empty) Then
                        where &= " UTABEQUI = '" & Replace(Conf.UTabEquiv, "'", "''") & "'"
                    Else
                        where &= " and UTABEQUI = '" & Replace(Conf.UTabEquiv, "'", "''") & "'"
                    End If
                End If
                If Conf.UTable <> origen.UTable Then
                    If (where.Trim = String.Empty) Then
                        where &= " UTable = '" & Replace(Conf.UTable, "'", "''") & "'"
                    Else
                        where &= " and UTable = '" & Replace(Conf.UTable, "'", "''") & "'"
                    End If
                End If
                If Conf.UTableSchema <> origen.UTableSchema Then
                    If (where.Trim = String.Empty) Then
                        where &= " UTABSCHEMA = '" & Replace(Conf.UTableSchema, "'", "''") & "'"
                    Else
                        where &= " and UTABSCHEMA = '" & Replace(Conf.UTableSchema, "'", "''") & "'"
                    End If
                End If
                If Conf.UUsuario <> origen.UUsuario Then
                    If (where.Trim = String.Empty) Then
                        where &= " UUsuario = '" & Replace(Conf.UUsuario, "'", "''") & "'"
                    Else
                        where &= " and UUsuario = '" & Replace(Conf.UUsuario, "'", "''") & "'"
                    End If
                End If
                If Conf.Protocolo <> origen.Protocolo Then
                    If (where.Trim = String.Empty) Then
                        where &= " Protocolo = '" & Replace(Conf.Protocolo, "'", "''") & "'"
                    Else
                        where &= " and Protocolo = '" & Replace(Conf.Protocolo, "'", "''") & "'"
                    End If
                End If

                ' Puerto and ProveedorBD are embedded as bare numbers here, not through SqlQuote
                ' as in the script builders.
                If Conf.Puerto <> origen.Puerto Then
                    If (where.Trim = String.Empty) Then
                        where &= " Puerto = " & Conf.Puerto
                    Else
                        where &= " and Puerto = " & Conf.Puerto
                    End If
                End If
                If Conf.Service_Name <> origen.Service_Name Then
                    If (where.Trim = String.Empty) Then
                        where &= " Service_Name = '" & Replace(Conf.Service_Name, "'", "''") & "'"
                    Else
                        where &= " and Service_Name = '" & Replace(Conf.Service_Name, "'", "''") & "'"
                    End If
                End If
                If Conf.ProveedorBD <> origen.ProveedorBD Then
                    If (where.Trim = String.Empty) Then
                        where &= " ProveedorBD = " & Conf.ProveedorBD
                    Else
                        where &= " and ProveedorBD = " & Conf.ProveedorBD
                    End If
                End If
                ' With no conditions the WHERE is omitted and every row is selected; with only
                ' UCve_bloq 3 set the clause is " where  UCve_bloq = 3".
                If Not where.Trim = String.Empty Then
                    where = " where " & where
                End If
                ' Rows come back sorted by USTOREDPRO and the returned array keeps that order.
                Dim dt As DataTable = SqlHelper.ExecuteDatatable("SELECT * FROM MINETRA_CONF_TRANSF_VIRTUAL " & where & " ORDER BY USTOREDPRO", [GLOBAL].CONFIG.SystemConnectionString)
                If (Not dt Is Nothing) Then
                    If (dt.Rows.Count > 0) Then
                        Dim Conference_session() As CLS_Conf_TransfVirtual = New CLS_Conf_TransfVirtual() {}
                        For Each row As DataRow In dt.Rows
                            ' ReDim Preserve to the current Length adds one slot at the end;
                            ' Length 2 becomes 3 and index 2 is filled next.
                            ReDim Preserve Conference_session(Conference_session.Length)
                            ' Each match is read again by UID through the id constructor, so n
                            ' matches cost n further queries, and a reload that fails yields an
                            ' object with default values instead of an error.
                            Conference_session(Conference_session.Length - 1) = New CLS_Conf_TransfVirtual(CType(row("UID"), Integer))
                        Next
                        Return Conference_session
                    End If
                End If
            Else
                Console.WriteLine("El objeto Entrada es un valor Null")
            End If
        Catch ex As Exception
            Console.WriteLine("Error al Buscar ciertos Conference_session en " & ex.TargetSite.Name & " : " & ex.Message)
        End Try
        ' Reached for a Nothing argument, a missing or empty result, and any exception caught
        ' above.
        Return Nothing
    End Function

End Class
End Namespace
