' Reads and writes schedule configuration records and maps them to CLS_ScheduleConfigInfo objects.
' Each query first asks CLS_MAESTRA for the header table of the book named by BookName, then
' appends "Inst" to reach the table that holds the records. Rows come back as DataTables and pass
' through GetScheduleConfig(DataRow), which the Id and Code lookups and FindBy share. Writes go
' through InsertinBook and UpdateinBook as lists of field, value and field type, built in the same
' order in both. The connection string comes from the global configuration when the object is
' built and can be replaced through ConnectionString before any call. CreateView builds a database
' view from another book's table and stores its name on the object passed in.
Imports System.Windows.Forms
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks

Namespace eBook.DataLayer.InternalBooks
    ''' <summary>
    ''' The connection string is the only instance state, so one instance can serve any number of
    ''' calls; each query method builds its own CLS_MAESTRA and its own SQL text.
    ''' </summary>
    Public Class CLS_ScheduleConfigDAL
        'DATA ACCESS OBJECT PARA LA ENTIDAD: CLS_ScheduleConfigInfo DE LA CLASE ENTIDADES
        Public Const BookName As String = "iScheduleConfig"

        ''' <summary>
        ''' Takes the connection from the global configuration only when that configuration exists
        ''' and carries a non-empty string. Otherwise _ConnectionString keeps its String.Empty
        ''' initializer, and the caller has to set ConnectionString before querying.
        ''' </summary>
        Sub New()
            If LORVAVEX.PROCNASA.GLOBAL.CONFIG IsNot Nothing Then
                If Not String.IsNullOrEmpty(LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString) Then _ConnectionString = LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString
            End If
        End Sub



        ''' <summary>
        ''' Backing value for ConnectionString. It is handed to CLS_MAESTRA, to every SqlHelper
        ''' query, and to InsertinBook and UpdateinBook, except in GetSchedulesConfig, which reads
        ''' the global setting directly.
        ''' </summary>
        Private _ConnectionString As String = String.Empty
        Public Property ConnectionString() As String
            Get
                Return _ConnectionString
            End Get

            Set(ByVal value As String)
                _ConnectionString = value
            End Set
        End Property

        ''' <summary>
        ''' Maps one row of the Inst table onto a new entity. Every column named here is read by
        ''' name, so the row must contain it. Nullable columns are skipped on DBNull, so the entity
        ''' keeps its own default. Code, Description and Name go through ToString.Trim, which turns
        ''' DBNull into an empty string and drops surrounding spaces.
        ''' </summary>
        Public Function GetScheduleConfig(ByVal Row As DataRow) As CLS_ScheduleConfigInfo
            If Row IsNot Nothing Then
                Dim ScheduleConfigInfo As CLS_ScheduleConfigInfo = New CLS_ScheduleConfigInfo
                With ScheduleConfigInfo

                    If Not IsDBNull(Row("BookId")) Then .BookId = Row("BookId")

                    .Code = Row("Code").ToString.Trim

                    .Description = Row("Description").ToString.Trim

                    If Not IsDBNull(Row("Help1Id")) Then .Help1Id = Row("Help1Id")

                    If Not IsDBNull(Row("Help2Id")) Then .Help2Id = Row("Help2Id")

                    If Not IsDBNull(Row("Help3Id")) Then .Help3Id = Row("Help3Id")

                    If Not IsDBNull(Row("Id")) Then .Id = Row("Id")

                    .Name = Row("Name").ToString.Trim

                    ' IsPublic is stored as a number. Only the value 1 sets True; 0 or any other
                    ' value leaves the entity's default in place.
                    If Not IsDBNull(Row("IsPublic")) Then
                        If Row("IsPublic") = 1 Then .IsPublic = True
                    End If

                    If Not IsDBNull(Row("ViewName")) Then .ViewName = Row("ViewName")

                    If Not IsDBNull(Row("SeguimientoAlTerminar")) Then .SeguimientoAlTerminar = Row("SeguimientoAlTerminar")

                    If Not IsDBNull(Row("Notificar")) Then .Notificar = Row("Notificar")

                    If Not IsDBNull(Row("CampoFiltroHelp2")) Then .CampoFiltroHelp2 = Row("CampoFiltroHelp2")

                    If Not IsDBNull(Row("ValorFiltroHelp2")) Then .ValorFiltroHelp2 = Row("ValorFiltroHelp2")

                    If Not IsDBNull(Row("FiltroCadenaHelp2")) Then .FiltroCadenaHelp2 = Row("FiltroCadenaHelp2")

                    If Not IsDBNull(Row("ReportId1")) Then .ReportId1 = Row("ReportId1")

                    If Not IsDBNull(Row("ReportId2")) Then .ReportId2 = Row("ReportId2")

                    If Not IsDBNull(Row("ReportId3")) Then .ReportId3 = Row("ReportId3")

                    If Not IsDBNull(Row("MailTemplateId1")) Then .MailTemplateId1 = Row("MailTemplateId1")

                    If Not IsDBNull(Row("MailTemplateId2")) Then .MailTemplateId2 = Row("MailTemplateId2")

                    If Not IsDBNull(Row("MailTemplateId3")) Then .MailTemplateId3 = Row("MailTemplateId3")

                    ' EsAvanzada is copied as it comes. Update and Insert write it back typed as
                    ' Texto, and FindBy compares it as a string.
                    If Not IsDBNull(Row("EsAvanzada")) Then
                        .EsAvanzada = Row("EsAvanzada")
                    End If

                End With
                Return ScheduleConfigInfo
            Else
                ' A missing row is treated as a caller error rather than mapped to Nothing, unlike
                ' the Id and Code lookups, which return Nothing when nothing matches.
                Throw New Exception("No se ha definido el row para ser mapeado en el GetScheduleConfig.")
            End If
        End Function

        ''' <summary>
        ''' Loads the record whose Id matches, or returns Nothing when the query gives no table or
        ''' no rows; if several rows match, only the first is mapped. The integer is formatted
        ''' straight into the SQL, e.g. Id 42 gives "... Where Id=42".
        ''' </summary>
        Public Function GetScheduleConfig(ByVal Id As Integer) As CLS_ScheduleConfigInfo
            Dim ScheduleConfig As CLS_ScheduleConfigInfo = Nothing

            Dim tableName As String = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}.GetHeaderTableName(BookName)

            Dim DT As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0}Inst Where {1}={2}", tableName, "Id", Id), ConnectionString)
            If DT IsNot Nothing Then
                If DT.Rows.Count > 0 Then ScheduleConfig = GetScheduleConfig(DT.Rows(0))
            End If

            Return ScheduleConfig
        End Function

        ''' <summary>
        ''' Same lookup by Code. Nothing is treated as an empty string, and each single quote is
        ''' doubled before the value goes between quotes, so a code AB'C becomes 'AB''C'.
        ''' </summary>
        Public Function GetScheduleConfig(ByVal Code As String) As CLS_ScheduleConfigInfo
            Dim ScheduleConfig As CLS_ScheduleConfigInfo = Nothing

            Dim tableName As String = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}.GetHeaderTableName(BookName)

            Dim DT As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0}Inst Where {1}='{2}'", tableName, "Code", If(Code, String.Empty).Replace("'", "''")), ConnectionString)
            If DT IsNot Nothing Then
                If DT.Rows.Count > 0 Then ScheduleConfig = GetScheduleConfig(DT.Rows(0))
            End If

            Return ScheduleConfig
        End Function

        ''' <summary>
        ''' Checks required fields in a fixed order and stops at the first one missing, so only one
        ''' problem is reported per call. That problem is shown to the user in a message box. The
        ''' function then returns False, the Boolean default, because the Catch block has no Return;
        ''' True means every check passed.
        ''' </summary>
        Public Function ConfigurationIsValid(ByVal ConfigurationInfo As CLS_ScheduleConfigInfo) As Boolean
            Try
                If ConfigurationInfo Is Nothing Then Throw New Exception("No se ha especificado la configuración.")
                If String.IsNullOrEmpty(ConfigurationInfo.BookId) Then Throw New Exception("No se ha especificado el libro.")
                If String.IsNullOrEmpty(ConfigurationInfo.Code) Then Throw New Exception("No se ha especificado el código.")
                If String.IsNullOrEmpty(ConfigurationInfo.Description) Then Throw New Exception("No se ha especificado la descripción.")
                If String.IsNullOrEmpty(ConfigurationInfo.Help1Id) Then Throw New Exception("No se ha especificado la lista de ayudas 1.")
                If String.IsNullOrEmpty(ConfigurationInfo.Help2Id) Then Throw New Exception("No se ha especificado la lista de ayudas 2.")
                If String.IsNullOrEmpty(ConfigurationInfo.Help3Id) Then Throw New Exception("No se ha especificado la lista de ayudas 3.")
                If String.IsNullOrEmpty(ConfigurationInfo.Id) Then Throw New Exception("No se ha especificado el id.")
                If String.IsNullOrEmpty(ConfigurationInfo.Name) Then Throw New Exception("No se ha especificado.")
                If String.IsNullOrEmpty(ConfigurationInfo.ViewName) Then Throw New Exception("No se ha especificado el nombre de la vista.")
                Return True
            Catch ex As Exception
                MessageBox.Show("La configuración no es válida: " & ex.Message, PROCNASA.GLOBAL.Riesgo, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Try
        End Function

        Public Function Delete(ByVal ConfigurationID As Integer) As Integer
            Dim tableName As String = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}.GetHeaderTableName(BookName)
            If Not String.IsNullOrEmpty(tableName) Then
                Return PROCNASA.DataAccess.SqlHelper.ExecuteScalar(String.Format("DELETE FROM {0}Inst Where {1}={2}; SELECT @@ROWCOUNT", tableName, "Id", ConfigurationID), ConnectionString)

            End If
        End Function


        ''' <summary>
        ''' Writes every editable column of the record identified by ScheduleConfigInfo.Id through
        ''' UpdateinBook and returns its result. This field list matches the one in Insert entry for
        ''' entry. A new column has to be added to both, and to GetScheduleConfig(DataRow) so it is
        ''' read back.
        ''' </summary>
        Public Function Update(ByVal ScheduleConfigInfo As CLS_ScheduleConfigInfo) As Integer

            Dim Values As New List(Of LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues)

            With ScheduleConfigInfo
                Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("BookId", .BookId, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numero))
                Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Code", .Code, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Clave))
                Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Description", .Description, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Texto))
                Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Help1Id", .Help1Id, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numero))
                Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Help2Id", .Help2Id, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numero))
                Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Help3Id", .Help3Id, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numero))
                Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Name", .Name, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Texto))
                ' Boolean flags are sent as the strings "1" or "0" (True gives "1"). IsPublic is
                ' typed as Numero, while SeguimientoAlTerminar and Notificar below use SiNo.
                Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("IsPublic", CStr(IIf(.IsPublic = True, 1, 0)), LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numero))
                Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("ViewName", .ViewName, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Texto))
                Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("SeguimientoAlTerminar", CStr(IIf(.SeguimientoAlTerminar = True, 1, 0)), LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.SiNo))
                Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Notificar", CStr(IIf(.Notificar = True, 1, 0)), LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.SiNo))
                Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("CampoFiltroHelp2", .CampoFiltroHelp2, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Texto))
                Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("ValorFiltroHelp2", .ValorFiltroHelp2, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Texto))
                Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("FiltroCadenaHelp2", .FiltroCadenaHelp2, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Texto))
                Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("ReportId1", .ReportId1, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numero))
                Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("ReportId2", .ReportId2, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numero))
                Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("ReportId3", .ReportId3, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numero))
                Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("MailTemplateId1", .MailTemplateId1, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numero))
                Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("MailTemplateId2", .MailTemplateId2, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numero))
                Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("MailTemplateId3", .MailTemplateId3, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numero))
                Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("EsAvanzada", .EsAvanzada, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Texto))
            End With

            ' Id is not in the field list; it is passed on its own to pick the record to update.
            Return LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(BookName, Values, Nothing, ScheduleConfigInfo.Id, _ConnectionString)
        End Function


        ''' <summary>
        ''' Creates a record only when no record with the same Code exists, and returns the new id
        ''' from InsertinBook. GetId yields 0 for an unknown code, and that 0 is what lets the
        ''' insert go ahead.
        ''' </summary>
        Public Function Insert(ByVal ScheduleConfigInfo As CLS_ScheduleConfigInfo) As Integer
            Dim Id As Integer
            Dim Values As List(Of LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues)
            Try
                If GetId(ScheduleConfigInfo.Code) <= 0 Then
                    Values = New List(Of LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues)
                    With ScheduleConfigInfo
                        Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("BookId", .BookId, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numero))
                        Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Code", .Code, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Clave))
                        Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Description", .Description, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Texto))
                        Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Help1Id", .Help1Id, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numero))
                        Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Help2Id", .Help2Id, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numero))
                        Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Help3Id", .Help3Id, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numero))
                        Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Name", .Name, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Texto))
                        Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("IsPublic", CStr(IIf(.IsPublic = True, 1, 0)), LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numero))
                        Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("ViewName", .ViewName, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Texto))
                        Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("SeguimientoAlTerminar", CStr(IIf(.SeguimientoAlTerminar = True, 1, 0)), LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.SiNo))
                        Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Notificar", CStr(IIf(.Notificar = True, 1, 0)), LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.SiNo))
                        Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("CampoFiltroHelp2", .CampoFiltroHelp2, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Texto))
                        Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("ValorFiltroHelp2", .ValorFiltroHelp2, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Texto))
                        Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("FiltroCadenaHelp2", .FiltroCadenaHelp2, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Texto))
                        Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("ReportId1", .ReportId1, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numero))
                        Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("ReportId2", .ReportId2, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numero))
                        Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("ReportId3", .ReportId3, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numero))
                        Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("MailTemplateId1", .MailTemplateId1, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numero))
                        Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("MailTemplateId2", .MailTemplateId2, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numero))
                        Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("MailTemplateId3", .MailTemplateId3, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numero))
                        Values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("EsAvanzada", .EsAvanzada, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Texto))
                    End With

                    Id = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(BookName, Values, Nothing, _ConnectionString)
                Else
                    Throw New Exception("Ya existe una configuración con el código: ")
                End If
            Catch ex As Exception
                ' Any failure, including the duplicate check and a missing table reported by
                ' GetId, is written to the console and thrown again to the caller. Id is therefore
                ' returned only after a successful insert.
                Console.WriteLine(String.Format("Ocurrió un error: {0}", ex.Message))
                Throw ex
            End Try
            Return Id
        End Function


        ''' <summary>
        ''' Query-by-example: compares each searchable field with a freshly constructed
        ''' CLS_ScheduleConfigInfo and adds an equality condition only for fields that differ from
        ''' those defaults. A field left at its default never filters, and no field can be searched
        ''' for its default value. IsPublic, the flags, the Help2 filter fields, reports and mail
        ''' templates are never filtered.
        ''' </summary>
        Public Function FindBy(ByVal ScheduleConfigInfo As CLS_ScheduleConfigInfo) As List(Of CLS_ScheduleConfigInfo)
            If ScheduleConfigInfo Is Nothing Then
                Throw New Exception("No se ha definido el objeto para ejecutar la sentencia select.")
            Else
                ' 1=1 lets every condition start with AND. For an object whose only changed field
                ' is Code = ABC, Sql becomes " Where 1=1  AND Code='ABC'", and the query reads
                ' "Select * From <table>Inst Where 1=1  AND Code='ABC' Order By Code".
                Dim Sql As String = " Where 1=1 "
                With ScheduleConfigInfo
                    Dim ScheduleConfigInfoClean As New CLS_ScheduleConfigInfo
                    If .BookId <> ScheduleConfigInfoClean.BookId Then Sql &= String.Format(" AND {0}={1}", "BookId", .BookId)
                    ' String fields are compared with the default case-insensitively, and their
                    ' values pass through sqlEscape before being quoted; numeric fields are
                    ' formatted unquoted.
                    If String.Compare(.Code, ScheduleConfigInfoClean.Code, True) <> 0 Then Sql &= String.Format(" AND {0}='{1}'", "Code", PROCNASA.Funciones.sqlEscape(.Code))
                    If String.Compare(.Description, ScheduleConfigInfoClean.Description, True) <> 0 Then Sql &= String.Format(" AND {0}='{1}'", "Description", PROCNASA.Funciones.sqlEscape(.Description))
                    If .Help1Id <> ScheduleConfigInfoClean.Help1Id Then Sql &= String.Format(" AND {0}={1}", "Help1Id", .Help1Id)
                    If .Help2Id <> ScheduleConfigInfoClean.Help2Id Then Sql &= String.Format(" AND {0}={1}", "Help2Id", .Help2Id)
                    If .Help3Id <> ScheduleConfigInfoClean.Help3Id Then Sql &= String.Format(" AND {0}={1}", "Help3Id", .Help3Id)
                    If .Id <> ScheduleConfigInfoClean.Id Then Sql &= String.Format(" AND {0}={1}", "Id", .Id)
                    If String.Compare(.Name, ScheduleConfigInfoClean.Name, True) <> 0 Then Sql &= String.Format(" AND {0}='{1}'", "Name", PROCNASA.Funciones.sqlEscape(.Name))
                    If String.Compare(.ViewName, ScheduleConfigInfoClean.ViewName, True) <> 0 Then Sql &= String.Format(" AND {0}='{1}'", "ViewName", PROCNASA.Funciones.sqlEscape(.ViewName))
                    If String.Compare(.EsAvanzada, ScheduleConfigInfoClean.EsAvanzada, True) <> 0 Then Sql &= String.Format(" AND {0}='{1}'", "EsAvanzada", PROCNASA.Funciones.sqlEscape(.EsAvanzada))
                End With

                Dim tableName As String = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}.GetHeaderTableName(BookName)
                ' An unknown book raises an error here before any query runs, whereas the Id and
                ' Code lookups do not check the table name.
                If String.IsNullOrEmpty(tableName) Then Throw New Exception(String.Format("No se ha definido la tabla del libro: {0} en la base de datos", "iScheduleConfig"))
                Dim DT As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("Select * From {0}Inst{1} Order By {2}", tableName, Sql, "Code"), ConnectionString)

                Dim ScheduleConfigs As New List(Of CLS_ScheduleConfigInfo)
                ' Returns an empty list, never Nothing, when the query gives no table or no rows.
                ' Mapped rows keep the Order By Code order.
                If Not DT Is Nothing Then
                    If DT.Rows.Count > 0 Then
                        For Each Row As DataRow In DT.Rows
                            ScheduleConfigs.Add(GetScheduleConfig(Row))
                        Next Row
                    End If
                End If

                Return ScheduleConfigs
            End If
        End Function


        ''' <summary>
        ''' Consulta el id de una configuración a través del código de la misma.
        ''' </summary>
        ''' <param name="ScheduleCode">Código único de la configuración.</param>
        ''' <returns></returns>
        Public Function GetId(ByVal ScheduleCode As String) As Integer
            ' Escapes the code as GetScheduleConfig(String) does and returns the Id from the
            ' scalar result. When the scalar comes back as Nothing, Return Nothing in an Integer
            ' function gives 0, which Insert reads as an unused code. A missing header table
            ' raises an exception instead.
            Dim tableName As String = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}.GetHeaderTableName(BookName)
            If Not String.IsNullOrEmpty(tableName) Then
                Dim Value As Object = PROCNASA.DataAccess.SqlHelper.ExecuteScalar(String.Format("select Id from {0}Inst where {1}='{2}'", tableName, "Code", If(ScheduleCode, String.Empty).Replace("'", "''")), ConnectionString)
                If Value IsNot Nothing Then Return CInt(Value)
            Else
                Throw New Exception(String.Format("No se ha definido la tabla para el libro: {0}", BookName))
            End If
            Return Nothing
        End Function


        ''' <summary>
        ''' Obtiene una tabla con la información necesaria para llenar los controles de ayuda simple de un libro.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>Realiza una consulta sobre la tabla principal del libro.
        ''' Como valor (Campo Value) retorna el Id del registro.
        ''' Como descripción (Campo Text) retorna el Nombre del catálogo (Name).
        ''' </remarks>
        Public Function GetSimpleHelpTable() As DataTable
            Dim MaestraTable As String = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}.GetHeaderTableName(BookName)
            ' Besides the Value and Text columns named in the remarks, the result also carries
            ' Code. There is no Order By, so rows come in whatever order the database returns.
            Dim DT As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT {0} AS Value, {1} AS Code, {2} AS Text FROM {3}Inst", "Id", "Code", "Name", MaestraTable), ConnectionString)
            Return DT
        End Function


        ''' <summary>
        ''' Builds a view joining a book's header table to scheduledetailinst. The header table
        ''' belongs to the book in ScheduleConfigInfo.BookId, not to this one, and its name is used
        ''' as returned, with no Inst suffix. Code must name a column of scheduledetailinst, but the
        ''' join reads that column from the header table: header.&lt;column&gt; =
        ''' scheduledetailinst.idr.
        ''' </summary>
        Public Function CreateView(ByVal ScheduleConfigInfo As CLS_ScheduleConfigInfo) As Integer
            Dim affectedrows As Integer = 0
            Try
                Dim MaestraTable As String = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}.GetHeaderTableName(ScheduleConfigInfo.BookId)
                ' WHERE 1=0 returns no rows, only the column schema, which is enough to check that
                ' Code names a column.
                Dim detailColumns As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable("SELECT * FROM scheduledetailinst WHERE 1=0", ConnectionString)
                If detailColumns Is Nothing OrElse String.IsNullOrEmpty(ScheduleConfigInfo.Code) OrElse Not detailColumns.Columns.Contains(ScheduleConfigInfo.Code) Then
                    Throw New Exception(String.Format("El campo {0} no existe en scheduledetailinst.", ScheduleConfigInfo.Code))
                End If
                ' Taking ColumnName from the schema puts the column's own spelling into the SQL,
                ' because DataColumnCollection lookups ignore case: a Code of cliente matched
                ' against a column Cliente writes Cliente.
                Dim columnName As String = detailColumns.Columns(ScheduleConfigInfo.Code).ColumnName
                Dim sql As New Text.StringBuilder
                sql.Append(String.Format("SELECT {0}.* ", MaestraTable))
                sql.Append(String.Format("FROM  {0}, scheduledetailinst where {0}.{1}=scheduledetailinst.idr", MaestraTable, columnName))

                ' For Code ABC the view is named iView_scheduledetail_ABC. Dropping it first lets
                ' the method be called again to rebuild the view.
                Dim viewName As String = String.Format("iView_scheduledetail_{0}", ScheduleConfigInfo.Code)
                PROCNASA.DataAccess.SqlHelper.DropView(viewName)
                PROCNASA.DataAccess.SqlHelper.CreateView(viewName, sql.ToString)
                ' Only the object in memory receives the view name. It reaches the database when
                ' the caller later saves the object through Update or Insert.
                ScheduleConfigInfo.ViewName = viewName

            Catch ex As Exception
                ' Any error, including an unknown column, is rethrown as a plain Exception with
                ' the original message embedded.
                Throw New Exception(String.Format("No se pudo crear la vista scheduledetail. [{0}]", ex.Message))
            End Try
            ' affectedrows is never changed, so a successful call returns 0; failure is signalled
            ' only through the exception.
            Return affectedrows
        End Function

        ''' <summary>
        ''' Returns every row of the Inst table as a raw DataTable, without mapping. It builds
        ''' CLS_MAESTRA without a connection string and queries through the global
        ''' SystemConnectionString, so a value set through ConnectionString has no effect here. Any
        ''' error, including a missing global configuration, comes back wrapped in a new exception.
        ''' </summary>
        Public Function GetSchedulesConfig() As DataTable
            Try
                Dim MaestraTable As String = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA().GetHeaderTableName(BookName)
                Dim queryTable As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0}INST", MaestraTable), PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                Return queryTable
            Catch ex As Exception
                Throw New Exception(String.Format("No se pudo consultar la tabla de Schedules. {0}", ex.Message))
            End Try
        End Function

    End Class

End Namespace
