Imports System.ComponentModel
Imports LORVAVEX.PROCNASA

Namespace eBOOK.DataLayer
''' <summary>
''' Holds one detail record for a workspace: the workspace id, the ids of the book and view to
''' detail, and the column holding the document number. The WS_Id constructor loads these fields
''' through fillSelf and getWSMaxDetailEnc. insert and update write them to WSMaxDetail_Sist through
''' the system connection string.
''' </summary>
Public Class CLS_WSMAXDETAIL

#Region "Nombres de detalles"

    ''' <summary>
    ''' Same name as the table that insert writes into.
    ''' </summary>
    Public Const BookName As String = "WSMaxDetail_Sist"

#End Region

#Region "Variables Internas de la Clase (Métodos Get y Set)"

    ''' <summary>
    ''' Row identity. fillSelf fills it and update uses it in every WHERE clause. insert does not
    ''' store the new id here; it only returns it.
    ''' </summary>
    Private m_id As Integer
    Private m_WS_id As Integer
    Private m_DetailBook_Id As Integer
    Private m_DetailView_Id As Integer
    ''' <summary>
    ''' Starts empty, so an instance that was never loaded writes an empty NumDoc_Column string.
    ''' </summary>
    Private m_NumDoc_Column As String = String.Empty

#End Region

    ''' Creates an instance of an CoreFoundation Class
    Public Sub New()
    End Sub

    ''' Creates an instance of an CoreFoundation Class
    ''' <param name="WS_Id" >Workspace Id</param>
    Public Sub New(ByVal WS_Id As Integer)
        ' Loads the fields from the first row matching the workspace. If no row matches or the
        ' query fails, the fields keep their defaults (0 and empty) and the problem is only
        ' written to the console.
        fillSelf(WS_Id)
    End Sub

#Region "Atributos públicos"

    ''' <summary>
    ''' Browsable(False) hides the property from property grids. ReadOnly(True) is only a designer
    ''' hint; the setter below still assigns freely.
    ''' </summary>
    <Category("Datos")> _
    <Browsable(False)> _
    <[ReadOnly](True)> _
    <Bindable(False)> _
    <DesignOnly(False)> _
    <Description("Indicates the id of the Detail object.")> _
    Property Id() As Integer
        Get
            Return m_id
        End Get
        Set(ByVal value As Integer)
            m_id = value
        End Set
    End Property

    <Category("Datos")> _
    <Browsable(False)> _
    <[ReadOnly](True)> _
    <Bindable(False)> _
    <DesignOnly(False)> _
    <Description("Indicates the id of the Workspace.")> _
    Property WS_Id() As Integer
        Get
            Return m_WS_id
        End Get
        Set(ByVal value As Integer)
            m_WS_id = value
        End Set
    End Property

    <Category("Datos")> _
    <Browsable(False)> _
    <[ReadOnly](True)> _
    <Bindable(False)> _
    <DesignOnly(False)> _
    <Description("Indicates the id of the book to be detailed.")> _
    Property DetailBookId() As Integer
        Get
            Return m_DetailBook_Id
        End Get
        Set(ByVal value As Integer)
            m_DetailBook_Id = value
        End Set
    End Property

    <Category("Datos")> _
    <Browsable(False)> _
    <[ReadOnly](False)> _
    <Bindable(False)> _
    <DesignOnly(False)> _
    <DefaultValue("Nombre")> _
    <Description("Indicates the book view id to be detailed.")> _
    Property DetailViewId() As Integer
        Get
            Return m_DetailView_Id
        End Get
        Set(ByVal value As Integer)
            m_DetailView_Id = value
        End Set
    End Property

    <Category("Datos")> _
    <Browsable(False)> _
    <[ReadOnly](False)> _
    <Bindable(False)> _
    <DesignOnly(False)> _
    <DefaultValue("Descripción")> _
    <Description("Indicates the column name that contains the document number of the detailed book.")> _
    Property NumDocColumn() As String
        Get
            Return m_NumDoc_Column
        End Get
        Set(ByVal value As String)
            m_NumDoc_Column = value
        End Set
    End Property

#End Region

#Region "CRUD"

    ''' <summary>
    ''' Adds a row from the current field values and returns the new identity. It returns 0 when the
    ''' configuration is missing, the user lookup fails or any exception occurs; errors reach only
    ''' the console, never the caller.
    ''' </summary>
    Public Function insert() As Integer
        Dim lsSql As String
        Dim lDS As DataTable
        Dim lResult As Integer
        Dim lstrCodUsuario As String = String.Empty
        Dim lstrSequenceName As String = String.Empty
        Dim lstrInicialesUsuario As String = String.Empty

        Try
            If Not [GLOBAL].CONFIG Is Nothing AndAlso Not [GLOBAL].CONFIG.SystemConnectionString.Trim = String.Empty Then
                'Obtener el codigo del usuario
                lsSql = " Select Codigo , Usuario_ID  From Gen_Usuarios Usuarios Where Usuarios.Su_Login = N'" & Replace([GLOBAL].gUsuario.Login, "'", "''") & "'"

                lDS = DataAccess.SqlHelper.ExecuteDatatable(lsSql, [GLOBAL].CONFIG.SystemConnectionString)

                If Not lDS Is Nothing AndAlso lDS.Rows.Count > 0 Then

                    lstrCodUsuario = lDS.Rows(0)("Codigo").ToString.Trim
                    lstrSequenceName = lDS.Rows(0)("Usuario_ID").ToString.Trim

                    ' The initials come from the in-memory user, not from Gen_Usuarios. They stay
                    ' empty when the login is blank, and an empty string is then inserted.
                    If Not [GLOBAL].gUsuario Is Nothing Then
                        If [GLOBAL].gUsuario.Login.Trim <> String.Empty Then
                            lstrInicialesUsuario = [GLOBAL].gUsuario.Iniciales
                        End If
                    End If

                    ' Nothing is written unless both Codigo and Usuario_ID are non-empty after
                    ' trimming.
                    If lstrCodUsuario.Trim <> String.Empty AndAlso lstrSequenceName.Trim <> String.Empty Then
                        lsSql = "insert into [WSMaxDetail_Sist] "
                        lsSql &= " ([UserCreate_id],[Iniciales],[WS_id],[DetailBook_id],[DetailView_id],[NumDoc_Column]) values (N'" & Replace(lstrCodUsuario, "'", "''") & "',N'" & Replace(lstrInicialesUsuario, "'", "''") & "'," & m_WS_id & "," & m_DetailBook_Id & "," & m_DetailView_Id & ",N'" & LORVAVEX.PROCNASA.Funciones.sqlEscape(m_NumDoc_Column) & "'"
                        lsSql &= ")"
                        ' Running SCOPE_IDENTITY in the same batch returns the id generated by
                        ' this insert. ExecuteScalar hands it back and it is converted to Integer
                        ' when assigned to lResult.
                        lsSql &= " SELECT SCOPE_IDENTITY()"

                        lResult = DataAccess.SqlHelper.ExecuteScalar(lsSql, [GLOBAL].CONFIG.SystemConnectionString)
                    Else
                        Console.WriteLine("Usuario Invalido")
                    End If
                Else
                    Console.WriteLine("Usuario Invalido")
                End If

            Else
                Console.WriteLine("Inconsistencia en la conexion")
            End If

        Catch ex As Exception
            Console.WriteLine("Error en el método '" & ex.TargetSite.Name & "': " & ex.Message)
        End Try

        Return lResult
    End Function

    Public Function update() As Integer
        Dim lsSql As String
        Dim lDS As DataTable
        Dim lstrCodUsuario As String
        Dim lResult As Integer
        Dim lstrInicialesUsuario As String
        Dim lstrSequenceName As String = Nothing

        Try
            If Not [GLOBAL].CONFIG Is Nothing AndAlso Not [GLOBAL].CONFIG.SystemConnectionString.Trim = String.Empty Then
                'Obtener el codigo del usuario
                lsSql = " Select Codigo , Usuario_ID  From Gen_Usuarios Usuarios Where Usuarios.Su_Login = N'" & Replace([GLOBAL].gUsuario.Login, "'", "''") & "'"

                lDS = DataAccess.SqlHelper.ExecuteDatatable(lsSql, [GLOBAL].CONFIG.SystemConnectionString)

                If Not lDS Is Nothing AndAlso lDS.Rows.Count > 0 Then

                    lstrCodUsuario = lDS.Rows(0)("Codigo").ToString.Trim
                    ' Here Usuario_ID goes into lstrInicialesUsuario, which is only checked for
                    ' being non-empty. The in-memory initials go into lstrSequenceName, which is
                    ' written to Confirm.
                    lstrInicialesUsuario = lDS.Rows(0)("Usuario_ID").ToString.Trim

                    If Not [GLOBAL].gUsuario Is Nothing Then
                        If [GLOBAL].gUsuario.Login.Trim <> String.Empty Then
                            lstrSequenceName = [GLOBAL].gUsuario.Iniciales
                        End If
                    End If

                    If lstrCodUsuario.Trim <> String.Empty AndAlso lstrInicialesUsuario.Trim <> String.Empty Then

                        ' First statement: stamps the reviewer code and review date.
                        lsSql = " Update [WSMaxDetail_sist] set Reviewed_by = N'" & Replace(lstrCodUsuario, "'", "''") & "',Date_Reviewed = GetDate() where [Id] = " & m_id & ";"

                        ' Second statement stamps the confirmer, the Confirm text and the
                        ' confirmation date. Third statement writes the field values and
                        ' DateUpdate. All three run in this order inside one batch.
                        lsSql &= " Update [WSMaxDetail_sist] set Confirmed_By = N'" & Replace(lstrCodUsuario, "'", "''") & "',Confirm = N'" & Replace(lstrSequenceName, "'", "''") & "',Date_Confirmed = GetDate() where [Id] = " & m_id & "; Update [WSMaxDetail_sist] set [WS_id]= " & m_WS_id & ",[DetailBook_id] = " & m_DetailBook_Id & ",[DetailView_id] = " & m_DetailView_Id & ",[NumDoc_Column] = N'" & LORVAVEX.PROCNASA.Funciones.sqlEscape(m_NumDoc_Column) & "',[DateUpdate] = GetDate() Where (Id=" & Math.Abs(m_id) & ")"
                        ' Must stay last, so the returned count reflects the field-value UPDATE.
                        lsSql &= " SELECT @@ROWCOUNT"
                        lResult = DataAccess.SqlHelper.ExecuteScalar(lsSql, [GLOBAL].CONFIG.SystemConnectionString)
                    Else
                        Console.WriteLine("Usuario Invalido")
                    End If
                Else
                    Console.WriteLine("Usuario Invalido")
                End If

            Else
                Console.WriteLine("Inconsistencia en la conexion")
            End If

        Catch ex As Exception
            Console.WriteLine("Error en el método '" & ex.TargetSite.Name & "': " & ex.Message)
        End Try

        Return lResult
    End Function


#End Region

#Region "Métodos privados de acceso a datos"

    ''' <summary>
    ''' Copies the first row of the workspace query into the fields. Only that row is used, even if
    ''' several rows match.
    ''' </summary>
    Private Sub fillSelf(ByVal WS_Id As Integer)
        Dim ds As DataTable

        Try
            ds = getWSMaxDetailEnc(WS_Id)

            If Not ds Is Nothing AndAlso ds.Rows.Count > 0 Then
                ' A DBNull column leaves its integer field unchanged. Non-null values are
                ' converted implicitly from Object to Integer.
                If Not IsDBNull(ds.Rows(0)("Id")) Then Me.m_id = ds.Rows(0)("Id")
                If Not IsDBNull(ds.Rows(0)("WS_id")) Then Me.m_WS_id = ds.Rows(0)("WS_id")
                If Not IsDBNull(ds.Rows(0)("DetailBook_id")) Then Me.m_DetailBook_Id = ds.Rows(0)("DetailBook_id")
                If Not IsDBNull(ds.Rows(0)("DetailView_id")) Then Me.m_DetailView_Id = ds.Rows(0)("DetailView_id")
                ' No DBNull check is needed here, because DBNull.ToString yields an empty string.
                Me.m_NumDoc_Column = ds.Rows(0)("NumDoc_Column").ToString.Trim
            Else
                Console.WriteLine("Detail not found")
            End If

        Catch ex As Exception
            Console.WriteLine("Error en el método '" & ex.TargetSite.Name & "': " & ex.Message)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Obtiene el id del Libro de catalogacion
    ''' </summary>
    Public Shared Function getInternalBookId() As Integer
        ' Returns the id of the Gen_Maestro row whose N is 'Z'. It returns 0 when the
        ' configuration or connection string is missing, or when the query throws.
        Dim liInternalBookId As Integer

        Try
            If Not [GLOBAL].CONFIG Is Nothing AndAlso [GLOBAL].CONFIG.SystemConnectionString <> String.Empty Then
                liInternalBookId = DataAccess.SqlHelper.ExecuteScalar("select id from [Gen_Maestro] where N = 'Z'", [GLOBAL].CONFIG.SystemConnectionString)
            Else
                Console.WriteLine("Invalid Configuration")
            End If

        Catch ex As Exception
            Console.WriteLine("Error en el método '" & ex.TargetSite.Name & "': " & ex.Message)
        End Try

        ' Assigning to the function name sets the return value.
        getInternalBookId = liInternalBookId

    End Function

    ''' <summary>Obtiene el nombre de la tabla de encabezado
    ''' </summary>
    Public Shared Function getEncTableName() As String
        ' Returns the Table_name of the first BookTables row with table_Scope 'E'. It returns an
        ' empty string when there is no such row, the configuration is missing or the query
        ' throws.
        Dim lDS As DataTable
        Dim lstrTableName As String = String.Empty

        Try
            If Not [GLOBAL].CONFIG Is Nothing AndAlso Not [GLOBAL].CONFIG.SystemConnectionString = String.Empty Then
                lDS = DataAccess.SqlHelper.ExecuteDatatable("Select Table_name From BookTables Where table_Scope = 'E'", [GLOBAL].CONFIG.SystemConnectionString)

                If Not lDS Is Nothing AndAlso lDS.Rows.Count > 0 Then
                    lstrTableName = lDS.Rows(0)("Table_name").ToString.Trim
                Else
                    lstrTableName = String.Empty
                End If
            Else
                Console.WriteLine("Configuracion Invalida")
            End If

        Catch ex As Exception
            Console.WriteLine("Error en el método '" & ex.TargetSite.Name & "': " & ex.Message)
        End Try

        Return lstrTableName
    End Function


    ''' <summary>
    ''' Selects every row of the table named by getEncTableName for the given workspace. The caller
    ''' must handle Nothing: an empty table name gives an invalid SELECT, and a missing CONFIG
    ''' throws. Both are caught, leaving ltDs Nothing.
    ''' </summary>
    Public Shared Function getWSMaxDetailEnc(ByVal Ws_id As Integer) As DataTable
        Dim ltDs As DataTable = Nothing
        Dim lsTableName As String

        Try
            lsTableName = getEncTableName()

            ltDs = DataAccess.SqlHelper.ExecuteDatatable("SELECT * FROM " & lsTableName & " where [WS_Id] = " & Ws_id & " ", [GLOBAL].CONFIG.SystemConnectionString)

        Catch ex As Exception
            Console.WriteLine("Error en el método '" & ex.TargetSite.Name & "': " & ex.Message)
        End Try

        Return ltDs
    End Function

End Class

End Namespace
