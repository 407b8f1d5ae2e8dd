Namespace Welravia.DataLayer
    ''' <summary>
    ''' Presenta los Métodos del acceso a datos para la Tabla[CLS_TASKLIST_HDR] en SQLServer relacionada con la clase CLS_TaskListInfo.<br></br>
    ''' </summary>
    Public Class CLS_TASKLIST_HDR

        ''' <summary>
        ''' Constructor predeterminado de la clase.
        ''' </summary>
        Public Sub New()
            ' The connection string is copied from the global configuration only when that
            ' configuration object exists and its Welravia connection string is non-empty.
            ' Otherwise the field stays Nothing, and a caller must assign ConnectionString before
            ' calling any query method, because every method passes this value straight to
            ' SqlHelper.
            If LORVAVEX.PROCNASA.GLOBAL.CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty(LORVAVEX.PROCNASA.GLOBAL.CONFIG.WelraviaConnectionString) Then
                Me.m_connectionString = LORVAVEX.PROCNASA.GLOBAL.CONFIG.WelraviaConnectionString
            End If
        End Sub

        ''' <summary>
        ''' Backing store for ConnectionString. It is read on each call, so changing it after
        ''' construction sends every later query of this instance to the new database.
        ''' </summary>
        Private m_connectionString As String
        Public Property ConnectionString As String
            Get
                Return m_connectionString
            End Get
            Set(value As String)
                m_connectionString = value
            End Set
        End Property

        ''' <summary>
        ''' Inserta un nuevo TaskList en la base de datos
        ''' </summary>
        ''' <param name="TaskListInfo">ClS_TaskListInfo</param>
        ''' <returns>Identificador TaskList ó 0</returns>
        Public Function Insert(ByVal TaskListInfo As LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects.CLS_TaskListInfo) As Integer

            ' Every failure inside this block lands in the handler at the end, including the
            ' null-argument exception thrown below. The handler writes it to the console and
            ' rethrows it as a new plain Exception built from the GeneralException template and
            ' the original message.
            Try

                If TaskListInfo IsNot Nothing Then

                    ' The Insert template is filled by position: {0} Code, {1} Name, {2}
                    ' Description, {3} enabled flag, {4} CreationUser, {5} CurrentStep, {6}
                    ' silence flag. Reordering these arguments means editing the stored template
                    ' as well. Booleans go in as 1 or 0 through IIf, and text fields pass through
                    ' sqlEscape first. The returned scalar is converted implicitly to Integer, and
                    ' a Nothing result becomes 0. Example: EnabledStatus True and IsSilenceMode
                    ' False put 1 at {3} and 0 at {6}.
                    Dim TaskListId As Integer = PROCNASA.DataAccess.SqlHelper.ExecuteScalar( _
                    String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "Insert"), _
                                  PROCNASA.Funciones.sqlEscape(TaskListInfo.Code), _
                                  PROCNASA.Funciones.sqlEscape(TaskListInfo.Name), _
                                  PROCNASA.Funciones.sqlEscape(TaskListInfo.Description), _
                                  IIf(TaskListInfo.EnabledStatus, 1, 0), _
                                  PROCNASA.Funciones.sqlEscape(TaskListInfo.CreationUser), _
                                  TaskListInfo.CurrentStep, _
                                  IIf(TaskListInfo.IsSilenceMode, 1, 0)), ConnectionString)

                    Return TaskListId

                Else
                    ' A Nothing argument is rejected with the NullRowException text, and the Catch
                    ' below then wraps that text in the GeneralException message.
                    Throw New Exception(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "NullRowException"))
                End If

            Catch ex As Exception
                ' The same formatted text is logged and used for the rethrown exception, so
                ' callers receive a plain Exception whose message is the original message placed
                ' inside the GeneralException template.
                Console.WriteLine(String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "GeneralException"), ex.Message))
                Throw New Exception(String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "GeneralException"), ex.Message))
            End Try

        End Function

        ''' <summary>
        ''' Actualiza los Datos de un TaskList determinada
        ''' </summary>
        ''' <param name="TaskListInfo">CLS_TaskListInfo a Actualizar </param>
        ''' <returns>Número de Registros Afectados Por Actualización </returns>
        Public Function Update(ByVal TaskListInfo As LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects.CLS_TaskListInfo) As Integer

            Try
                If TaskListInfo IsNot Nothing Then

                    ' Placeholders {0} to {6} match Insert, and {7} carries Id, which the Update
                    ' template uses to pick the row. The result is whatever scalar that statement
                    ' returns, converted to Integer, with Nothing becoming 0.
                    Dim TaskListsAffected As Integer = PROCNASA.DataAccess.SqlHelper.ExecuteScalar( _
                    String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "Update"), _
                                  PROCNASA.Funciones.sqlEscape(TaskListInfo.Code), _
                                  PROCNASA.Funciones.sqlEscape(TaskListInfo.Name), _
                                  PROCNASA.Funciones.sqlEscape(TaskListInfo.Description), _
                                  IIf(TaskListInfo.EnabledStatus, 1, 0), _
                                  PROCNASA.Funciones.sqlEscape(TaskListInfo.CreationUser), _
                                  TaskListInfo.CurrentStep, _
                                  IIf(TaskListInfo.IsSilenceMode, 1, 0), _
                                  TaskListInfo.Id), ConnectionString)

                    ' The value is passed through unchanged, so what it counts depends on what the
                    ' stored Update statement returns as its scalar.
                    Return TaskListsAffected

                Else
                    Throw New Exception(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "NullRowException"))
                End If

            Catch ex As Exception
                Console.WriteLine(String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "GeneralException"), ex.Message))
                Throw New Exception(String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "GeneralException"), ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Elimina un TaskList de la base de datos.
        ''' </summary>
        ''' <param name="TaskListId">Identificar TaskList </param>
        ''' <returns>Numero de registros afectados</returns>
        ''' <remarks>Las dependencias son eliminadas en cascada</remarks>
        Public Function Delete(ByVal TaskListId As Integer) As Integer

            Try
                ' The id is not checked, so 0 or a negative value is formatted into {0} of the
                ' Delete template and reaches the database as it is. The scalar result is
                ' converted to Integer as in Update.
                Dim affectedTasklistRows As Integer = PROCNASA.DataAccess.SqlHelper.ExecuteScalar( _
                    String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "Delete"), _
                    TaskListId), ConnectionString)

                Return affectedTasklistRows

            Catch ex As Exception
                Console.WriteLine(String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "GeneralException"), ex.Message))
                Throw New Exception(String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "GeneralException"), ex.Message))
            End Try

        End Function


        ''' <summary>
        ''' Get TaskList
        ''' </summary>
        ''' <param name="TaskListId">Identificador TaskList </param>
        ''' <returns>Objeto CLS_TaskListInfo</returns>
        Public Function GetTaskList(ByVal TaskListId As Integer) As LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects.CLS_TaskListInfo

            ' Stays Nothing when no row matches, and that Nothing is what the caller receives for
            ' an unknown id.
            Dim TaskListDataTable As DataTable = Nothing
            Dim TaskListInfo As LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects.CLS_TaskListInfo = Nothing
            Try
                ' This lookup uses the GetTaskListFamily template with the id at {0}, not a
                ' template named after this method.
                TaskListDataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable( _
                    String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "GetTaskListFamily"), _
                    TaskListId), ConnectionString)

                ' When several rows come back, only the first is mapped. An error from the DataRow
                ' overload has already been wrapped once, so it reaches the caller wrapped twice,
                ' with the GeneralException text nested inside itself.
                If TaskListDataTable IsNot Nothing AndAlso TaskListDataTable.Rows.Count > 0 Then
                    TaskListInfo = GetTaskList(TaskListDataTable.Rows(0))
                End If
            Catch ex As Exception
                Console.WriteLine(String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "GeneralException"), ex.Message))
                Throw New Exception(String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "GeneralException"), ex.Message))
            End Try

            Return TaskListInfo

        End Function

        ''' <summary>
        ''' Obtiene un objeto CLS_TaskListInfo a partir de un datarow
        ''' </summary>
        ''' <param name="Row">Datarow del dataTable</param>
        ''' <returns>Objeto CLS_TaskListInfo </returns>
        Public Function GetTaskList(ByVal Row As DataRow) As LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects.CLS_TaskListInfo

            ' The Catch always rethrows and a Nothing row throws, so this overload either returns
            ' a filled object or throws; it never returns Nothing.
            Dim result As LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects.CLS_TaskListInfo = Nothing

            Try
                If Row IsNot Nothing Then

                    Dim TaskListValueObject As New LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects.CLS_TaskListInfo

                    With TaskListValueObject

                        ' Column names are looked up through ReadXmlStringLine by key rather than
                        ' written here. The stored names must therefore match the columns the
                        ' query templates return; if they do not, the Row indexer throws and the
                        ' error is wrapped below. Id is assigned only when the column is not
                        ' DBNull; otherwise it keeps the new object's value.
                        If Not IsDBNull(Row(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "HDR_ID"))) Then

                            .Id = Row(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "HDR_ID"))

                        End If

                        ' The text columns are read without a DBNull check. DBNull.ToString yields
                        ' an empty string, so a null Code, Name or Description becomes "" after
                        ' Trim.
                        .Code = Row(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "GENERICCODE")).ToString.Trim
                        .Name = Row(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "GENERICNAME")).ToString.Trim
                        .Description = Row(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "GENERICDESCRIPTION")).ToString.Trim

                        ' EnabledStatus is only ever set to True, and only when the column holds
                        ' 1. A null, a 0 or any other value leaves the value the new object
                        ' already has.
                        If Not IsDBNull(Row(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "ENABLED_STATUS"))) Then

                            If Row(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "ENABLED_STATUS")) = 1 Then
                                .EnabledStatus = True
                            End If

                        End If

                        ' CreationDate, CurrentStep and IsSilenceMode are assigned by implicit
                        ' conversion when not DBNull, so each column's value must convert to the
                        ' property type. For example, a SILENCEMODE_STATUS value of 1 converts to
                        ' True.
                        If Not IsDBNull(Row(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "CREATION_DATE"))) Then
                            .CreationDate = Row(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "CREATION_DATE"))
                        End If

                        ' As with the text columns above, a null CreationUser becomes an empty
                        ' string rather than Nothing.
                        .CreationUser = Row(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "CREATION_USER")).ToString.Trim

                        If Not IsDBNull(Row(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "CURRENT_STEP"))) Then
                            .CurrentStep = Row(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "CURRENT_STEP"))
                        End If

                        If Not IsDBNull(Row(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "SILENCEMODE_STATUS"))) Then
                            .IsSilenceMode = Row(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "SILENCEMODE_STATUS"))
                        End If

                    End With

                    result = TaskListValueObject

                Else
                    Throw New Exception(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "NullRowException"))
                End If

            Catch ex As Exception
                Console.WriteLine(String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "GeneralException"), ex.Message))
                Throw New Exception(String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "GeneralException"), ex.Message))
            End Try

            Return result

        End Function


        ''' <summary>
        ''' Encuentra una Lista de Tareas Dado Una Solicitud
        ''' </summary>
        ''' <param name="TaskList">Objeto CLS_TaskListInfo</param>
        ''' <returns>Lista Genérica de TaskList</returns>
        Public Function FindBy(ByVal TaskList As LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects.CLS_TaskListInfo) As List(Of LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects.CLS_TaskListInfo)

            ' Returned as Nothing, not as an empty list, when the query finds no rows.
            Dim listTaskList As List(Of LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects.CLS_TaskListInfo) = Nothing

            Dim dt As DataTable

            Dim sqlConditional As String
            Dim Tl As LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects.CLS_TaskListInfo

            Try
                If TaskList IsNot Nothing Then
                    ' Tl is a freshly constructed instance that serves as the reference for "not
                    ' set". A field of TaskList becomes a filter only when it differs from the
                    ' value a new instance holds, so a field deliberately set to that default
                    ' value cannot be searched on.
                    Tl = New LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects.CLS_TaskListInfo()
                    sqlConditional = String.Empty

                    ' String fields are compared case-insensitively, so a value that differs from
                    ' the default only in letter case adds no filter. Each field has two stored
                    ' fragments: the plain one while the conditional is still empty, and the And
                    ' variant once an earlier condition is present.
                    If String.Compare(TaskList.CreationUser, Tl.CreationUser, True) <> 0 Then
                        If sqlConditional.Trim = String.Empty Then
                            sqlConditional = sqlConditional & String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "FindByCreationUser"), PROCNASA.Funciones.sqlEscape(TaskList.CreationUser))
                        Else
                            sqlConditional = sqlConditional & String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "FindByCreationUserAnd"), PROCNASA.Funciones.sqlEscape(TaskList.CreationUser))
                        End If
                    End If

                    ' Example: suppose only Code "A1" and Name "X" differ from the defaults.
                    ' CreationUser is skipped, FindByCode is appended with "A1", Description,
                    ' CurrentStep and Id are skipped, and FindByNameAnd is appended with "X",
                    ' because the Code fragment already made the conditional non-empty.
                    If String.Compare(TaskList.Code, Tl.Code, True) <> 0 Then
                        If sqlConditional.Trim = String.Empty Then
                            sqlConditional = sqlConditional & String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "FindByCode"), PROCNASA.Funciones.sqlEscape(TaskList.Code))
                        Else
                            sqlConditional = sqlConditional & String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "FindByCodeAnd"), PROCNASA.Funciones.sqlEscape(TaskList.Code))
                        End If
                    End If

                    If String.Compare(TaskList.Description, Tl.Description, True) <> 0 Then
                        If sqlConditional.Trim = String.Empty Then
                            sqlConditional = sqlConditional & String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "FindByDescription"), PROCNASA.Funciones.sqlEscape(TaskList.Description))
                        Else
                            sqlConditional = sqlConditional & String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "FindByDescriptionAnd"), PROCNASA.Funciones.sqlEscape(TaskList.Description))
                        End If
                    End If

                    ' The numeric filters for CurrentStep and Id are appended by concatenation
                    ' rather than String.Format. Their stored fragments must therefore end exactly
                    ' where the number is to follow.
                    If TaskList.CurrentStep <> Tl.CurrentStep Then
                        If sqlConditional.Trim = String.Empty Then
                            sqlConditional = sqlConditional & LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "FindByCurrentStep") & TaskList.CurrentStep
                        Else
                            sqlConditional = sqlConditional & LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "FindByCurrentStepAnd") & TaskList.CurrentStep
                        End If
                    End If

                    If TaskList.Id <> Tl.Id Then
                        If sqlConditional.Trim = String.Empty Then
                            sqlConditional = sqlConditional & LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "FindById") & TaskList.Id
                        Else
                            sqlConditional = sqlConditional & LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "FindByIdAnd") & TaskList.Id
                        End If
                    End If

                    If String.Compare(TaskList.Name, Tl.Name, True) <> 0 Then
                        If sqlConditional.Trim = String.Empty Then
                            sqlConditional = sqlConditional & String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "FindByName"), PROCNASA.Funciones.sqlEscape(TaskList.Name))
                        Else
                            sqlConditional = sqlConditional & String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "FindByNameAnd"), PROCNASA.Funciones.sqlEscape(TaskList.Name))
                        End If
                    End If

                    ' The FindWhere prefix is added only when at least one condition was built.
                    ' When no field differs, the base FindBy query runs alone, and every row it
                    ' selects is returned.
                    If sqlConditional.Trim <> String.Empty Then
                        sqlConditional = LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "FindWhere") & sqlConditional
                    End If

                    ' The final statement is the FindBy base text, followed by the optional prefix
                    ' and the conditions in the order they were built above.
                    dt = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "FindBy") & sqlConditional, ConnectionString)

                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then

                        listTaskList = New List(Of LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects.CLS_TaskListInfo)

                        ' Each row goes through GetTaskList(DataRow), so a single row that fails
                        ' to map aborts the whole search with an exception instead of being
                        ' skipped.
                        For Each row As DataRow In dt.Rows
                            listTaskList.Add(GetTaskList(row))
                        Next

                    End If
                Else
                    ' A Nothing search object is rejected rather than treated as a request with no
                    ' filter.
                    Throw New Exception(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "NullRowException"))
                End If
            Catch ex As Exception
                Console.WriteLine(String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "GeneralException"), ex.Message))
                Throw New Exception(String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "GeneralException"), ex.Message))
            End Try

            Return listTaskList

        End Function

        ''' <summary>
        ''' Builds the same filter as FindBy, field by field and in the same order. It differs in
        ''' reading its base query from another template section and in returning objects with only
        ''' Id, Code, Name and Description filled.
        ''' </summary>
        Public Function SimpleHelp_FindBy(ByVal TaskList As LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects.CLS_TaskListInfo) As List(Of LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects.CLS_TaskListInfo)

            Dim listTaskList As List(Of LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects.CLS_TaskListInfo) = Nothing

            Dim dt As DataTable

            Dim sqlConditional As String
            Dim Tl As LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects.CLS_TaskListInfo

            Try
                If TaskList IsNot Nothing Then
                    Tl = New LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects.CLS_TaskListInfo()
                    sqlConditional = String.Empty

                    If String.Compare(TaskList.CreationUser, Tl.CreationUser, True) <> 0 Then
                        If sqlConditional.Trim = String.Empty Then
                            sqlConditional = sqlConditional & String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "FindByCreationUser"), PROCNASA.Funciones.sqlEscape(TaskList.CreationUser))
                        Else
                            sqlConditional = sqlConditional & String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "FindByCreationUserAnd"), PROCNASA.Funciones.sqlEscape(TaskList.CreationUser))
                        End If
                    End If

                    If String.Compare(TaskList.Code, Tl.Code, True) <> 0 Then
                        If sqlConditional.Trim = String.Empty Then
                            sqlConditional = sqlConditional & String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "FindByCode"), PROCNASA.Funciones.sqlEscape(TaskList.Code))
                        Else
                            sqlConditional = sqlConditional & String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "FindByCodeAnd"), PROCNASA.Funciones.sqlEscape(TaskList.Code))
                        End If
                    End If

                    If String.Compare(TaskList.Description, Tl.Description, True) <> 0 Then
                        If sqlConditional.Trim = String.Empty Then
                            sqlConditional = sqlConditional & String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "FindByDescription"), PROCNASA.Funciones.sqlEscape(TaskList.Description))
                        Else
                            sqlConditional = sqlConditional & String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "FindByDescriptionAnd"), PROCNASA.Funciones.sqlEscape(TaskList.Description))
                        End If
                    End If

                    If TaskList.CurrentStep <> Tl.CurrentStep Then
                        If sqlConditional.Trim = String.Empty Then
                            sqlConditional = sqlConditional & LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "FindByCurrentStep") & TaskList.CurrentStep
                        Else
                            sqlConditional = sqlConditional & LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "FindByCurrentStepAnd") & TaskList.CurrentStep
                        End If
                    End If

                    If TaskList.Id <> Tl.Id Then
                        If sqlConditional.Trim = String.Empty Then
                            sqlConditional = sqlConditional & LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "FindById") & TaskList.Id
                        Else
                            sqlConditional = sqlConditional & LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "FindByIdAnd") & TaskList.Id
                        End If
                    End If

                    If String.Compare(TaskList.Name, Tl.Name, True) <> 0 Then
                        If sqlConditional.Trim = String.Empty Then
                            sqlConditional = sqlConditional & String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "FindByName"), PROCNASA.Funciones.sqlEscape(TaskList.Name))
                        Else
                            sqlConditional = sqlConditional & String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "FindByNameAnd"), PROCNASA.Funciones.sqlEscape(TaskList.Name))
                        End If
                    End If

                    If sqlConditional.Trim <> String.Empty Then
                        sqlConditional = LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "FindWhere") & sqlConditional
                    End If

                    ' The base query key is looked up in the section named by GetCurrentMethod
                    ' instead of CLS_TASKLIST_HDR. The text used here is therefore stored apart
                    ' from FindBy's, while FindWhere and the condition fragments still come from
                    ' CLS_TASKLIST_HDR.
                    dt = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", LORVAVEX.PROCNASA.GLOBAL.GetCurrentMethod, "FindBy") & sqlConditional, ConnectionString)

                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then

                        listTaskList = New List(Of LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects.CLS_TaskListInfo)

                        For Each row As DataRow In dt.Rows
                            ' Id is read without the DBNull check that GetTaskList(DataRow)
                            ' applies, so HDR_ID must be non-null in every returned row. All other
                            ' properties keep the new object's values.
                            listTaskList.Add(New LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects.CLS_TaskListInfo() With { _
                                             .Id = row(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "HDR_ID")), _
                                             .Code = row(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "GENERICCODE")).ToString.Trim, _
                                             .Name = row(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "GENERICNAME")).ToString.Trim, _
                                             .Description = row(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "GENERICDESCRIPTION")).ToString.Trim})
                        Next

                    End If
                Else
                    Throw New Exception(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "NullRowException"))
                End If
            Catch ex As Exception
                ' Unlike the other handlers in this class, this one also takes its
                ' GeneralException template from the GetCurrentMethod section.
                Console.WriteLine(String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", LORVAVEX.PROCNASA.GLOBAL.GetCurrentMethod, "GeneralException"), ex.Message))
                Throw New Exception(String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", LORVAVEX.PROCNASA.GLOBAL.GetCurrentMethod, "GeneralException"), ex.Message))
            End Try

            Return listTaskList

        End Function

        ''' <summary>
        ''' Returns the matching rows as a raw DataTable, without mapping them to entity objects.
        ''' </summary>
        Public Function GetSimpleHelpTable() As DataTable
            Try
                ' The FindTaskListSimple template, read from the GetCurrentMethod section,
                ' receives the HDR_ID, GENERICCODE, GENERICNAME and GENERICDESCRIPTION column
                ' names at {0} to {3}. The columns of the returned table therefore carry the same
                ' names that GetTaskList and SimpleHelp_FindBy read. The Catch always rethrows, so
                ' no return is needed after it.
                Return PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", LORVAVEX.PROCNASA.GLOBAL.GetCurrentMethod, "FindTaskListSimple"), _
                                                                   LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "HDR_ID"), _
                                                                   LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "GENERICCODE"), _
                                                                   LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "GENERICNAME"), _
                                                                   LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "GENERICDESCRIPTION")), ConnectionString)

            Catch ex As Exception
                Console.WriteLine(String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "GeneralException"), ex.Message))
                Throw New Exception(String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "GeneralException"), ex.Message))
            End Try
        End Function

        Public Function GetTaskListName(ByVal TaskList_Id As Integer) As String
            Try
                ' The id is appended to the end of the FINDTaskListNAME text, so that stored text
                ' must end just before the id value. The scalar is converted implicitly to String,
                ' and a missing row gives Nothing.
                Return PROCNASA.DataAccess.SqlHelper.ExecuteScalar(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", LORVAVEX.PROCNASA.GLOBAL.GetCurrentMethod, "FINDTaskListNAME") & TaskList_Id, ConnectionString)
            Catch ex As Exception
                Console.WriteLine(String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "GeneralException"), ex.Message))
                Throw New Exception(String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "GeneralException"), ex.Message))
            End Try
        End Function

        Public Function GetTaskListId(ByVal TaskList_Name As String) As Integer
            Try
                ' The name passes through sqlEscape into {0} of the GetRequestData template. That
                ' template comes from the Req_track_request section, not from this class's
                ' section, so editing that entry changes this lookup too. A Nothing scalar
                ' converts to 0.
                Return PROCNASA.DataAccess.SqlHelper.ExecuteScalar(String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "Req_track_request", "GetRequestData"), PROCNASA.Funciones.sqlEscape(TaskList_Name)), ConnectionString)
            Catch ex As Exception
                ' Unlike the other methods, this failure is rethrown without first being written
                ' to the console.
                Throw New Exception(String.Format(LORVAVEX.PROCNASA.GLOBAL.ReadXmlStringLine("Welravia", "CLS_TASKLIST_HDR", "GeneralException"), ex.Message))
            End Try


        End Function
    End Class
End Namespace
