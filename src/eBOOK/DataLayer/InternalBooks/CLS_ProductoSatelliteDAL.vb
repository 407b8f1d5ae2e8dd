' Reads and writes rows of the "ProductoSatelite" book through two separate databases, mapping
' each row to a CLS_ProductoSatelliteInfo. The methods in the first region run against the system
' connection string and the header table name that the constructor looks up. The methods in the
' MINETRA region instead target the table named by BookName on the corporate connection, scoped by
' licence and project. Every entity read goes through GetEntityObject(Row), so column names and
' date handling are defined in one place. Any failure is rethrown as a new Exception carrying the
' inner message.
Imports System.Text
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess

Namespace eBOOK.DataLayer.InternalBooks
Public Class CLS_ProductoSatelliteDAL

    ''' <summary>
    ''' Book key used two ways: it is passed to the header-name lookup and to
    ''' InsertinBook/UpdateinBook, and it is used directly as the table name in all
    ''' corporate-database SQL.
    ''' </summary>
    Public Const BookName As String = "ProductoSatelite"

    Public Property ConnectionString As String
    ''' <summary>
    ''' Both ConnectionString and TableName are filled only when a global config exists and names a
    ''' DbSystem. Otherwise they keep Nothing and an empty string, and every first-region query is
    ''' built with an empty table name.
    ''' </summary>
    Public Sub New()
        If Not [GLOBAL].CONFIG Is Nothing Then
            If Not String.IsNullOrEmpty([GLOBAL].CONFIG.DbSystem) Then

                ConnectionString = [GLOBAL].CONFIG.SystemConnectionString

                Dim objMaestraDAL As New CLS_MAESTRA
                TableName = objMaestraDAL.GetHeaderTableName(BookName)
            End If
        End If

    End Sub

#Region "Propiedades del modulo"

    ''' <summary>
    ''' Header table resolved once per instance in the constructor; read by the first-region SELECT
    ''' and DELETE statements, including GetEntityObjectRow.
    ''' </summary>
    Private Property TableName As String = String.Empty

#End Region

#Region "Funciones Publicas"

    ''' <summary>
    ''' Shared row-to-entity mapper used by every single-row and list read. A Nothing row yields a
    ''' new, empty entity rather than Nothing.
    ''' </summary>
    Public Function GetEntityObject(Row As DataRow) As CLS_ProductoSatelliteInfo
        Try
            Dim objATMInfo As New CLS_ProductoSatelliteInfo

            If Not Row Is Nothing Then
                With objATMInfo
                    ' ID is only assigned when not DBNull; the text columns rely on
                    ' DBNull.ToString giving an empty string, so NULL text becomes "".
                    If Not IsDBNull(Row.Item("ID")) Then .Id = CInt(Row.Item("ID"))
                    .Name = Row.Item("LShortName").ToString.Trim
                    .Version = Row.Item("Version").ToString.Trim
                    .Description = Row.Item("Description").ToString.Trim
                    .URL = Row.Item("URL").ToString.Trim
                    .ExeFile = Row.Item("EXEFile").ToString.Trim
                    .Icon = Row.Item("Icono").ToString.Trim

                    ' Only the joined corporate query selects these columns, so plain table reads
                    ' skip the dates and leave them at their defaults.
                    If Row.Table.Columns.Contains("ExpirationDate") AndAlso Row.Table.Columns.Contains("InstallationDate") Then
                        ' A LEFT JOIN with no ProductosProyecto match gives DBNull, whose ToString
                        ' is empty, so the property is set to Nothing instead of failing in CDate.
                        .ExpirationDate = If(String.IsNullOrEmpty(Row.Item("ExpirationDate").ToString), Nothing, CDate(Row.Item("ExpirationDate").ToString.Trim))
                        .InstallationDate = If(String.IsNullOrEmpty(Row.Item("InstallationDate").ToString), Nothing, CDate(Row.Item("InstallationDate").ToString.Trim))
                    End If
                End With
            End If

            Return objATMInfo
        Catch ex As Exception
            Throw New Exception($"No se pudo obtener producto/submodulo. [{ex.Message}]")
        End Try
    End Function

    ''' <summary>
    ''' Builds the WHERE clause from the integer Id directly and maps only the first row; returns
    ''' Nothing when no row matches.
    ''' </summary>
    Public Function GetEntityObject(Id As Integer) As CLS_ProductoSatelliteInfo
        Try
            Dim dt As DataTable

            dt = SqlHelper.ExecuteDatatable($"SELECT * FROM {TableName} WHERE ID={Id};", ConnectionString)

            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                Dim infoProduct = Me.GetEntityObject(dt.Rows(0))
                Return infoProduct
            End If

            Return Nothing
        Catch ex As Exception
            Throw New Exception($"No se pudo obtener producto/submodulo. [{ex.Message}]")
        End Try
    End Function

    ''' <summary>
    ''' The name is escaped by SqlText, so "Alpha's" is sent as 'Alpha''s'. If several rows share
    ''' the name, only the first returned is used.
    ''' </summary>
    Public Function GetEntityObjectByName(Name As String) As CLS_ProductoSatelliteInfo
        Try
            Dim dt As DataTable

            dt = SqlHelper.ExecuteDatatable($"SELECT * FROM {TableName} WHERE {"LShortName"}='{SqlText(Name)}';", ConnectionString)

            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                Dim infoProduct = Me.GetEntityObject(dt.Rows(0))
                Return infoProduct
            End If

            Return Nothing
        Catch ex As Exception
            Throw New Exception($"No se pudo obtener producto/submodulo. [{ex.Message}]")
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing, not an empty list, when the table has no rows, so callers must check for
    ''' Nothing before iterating.
    ''' </summary>
    Public Function GetProductos() As List(Of CLS_ProductoSatelliteInfo)
        Try
            Dim dt As DataTable
            Dim _list As List(Of CLS_ProductoSatelliteInfo)

            dt = SqlHelper.ExecuteDatatable($"SELECT * FROM {TableName};", ConnectionString)

            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                _list = New List(Of CLS_ProductoSatelliteInfo)

                For Each rowProduct As DataRow In dt.Rows
                    _list.Add(Me.GetEntityObject(rowProduct))
                Next

                Return _list
            End If

            Return Nothing
        Catch ex As Exception
            Throw New Exception($"No se pudo obtener los productos. [{ex.Message}]")
        End Try
    End Function

    ''' <summary>
    ''' Same query as GetProductos, but hands back the raw DataTable; an empty table is also turned
    ''' into Nothing.
    ''' </summary>
    Public Function GetProductosAsTable() As DataTable
        Try
            Dim dt As DataTable

            dt = SqlHelper.ExecuteDatatable($"SELECT * FROM {TableName};", ConnectionString)

            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                Return dt
            End If

            Return Nothing
        Catch ex As Exception
            Throw New Exception($"No se pudo obtener los productos. [{ex.Message}]")
        End Try
    End Function

    ''' <summary>
    ''' Only the six text columns are sent; ID and both dates are not written here. Returns 0 when
    ''' SateliteInfo is Nothing, otherwise whatever InsertinBook returns.
    ''' </summary>
    Public Function Insert(SateliteInfo As CLS_ProductoSatelliteInfo) As Integer
        Try
            Dim result As Integer

            If Not SateliteInfo Is Nothing Then
                With SateliteInfo
                    Dim fieldValues As New List(Of CLS_FieldValues)
                    fieldValues.Add(New CLS_FieldValues("LShortName", .Name, FieldType.Texto))
                    fieldValues.Add(New CLS_FieldValues("Version", .Version, FieldType.Texto))
                    fieldValues.Add(New CLS_FieldValues("Description", .Description, FieldType.Texto))
                    fieldValues.Add(New CLS_FieldValues("URL", .URL, FieldType.Texto))
                    fieldValues.Add(New CLS_FieldValues("EXEFile", .ExeFile, FieldType.Texto))
                    fieldValues.Add(New CLS_FieldValues("Icono", .Icon, FieldType.Texto))

                    result = InsertinBook(BookName, fieldValues, Nothing, ConnectionString)
                End With
            End If

            Return result
        Catch ex As Exception
            Throw New Exception($"No se pudo insertar el producto. [{ex.Message}]")
        End Try
    End Function

    ''' <summary>
    ''' Writes the same six text columns as Insert, keyed by .Id; returns 0 for a Nothing argument.
    ''' </summary>
    Public Function Update(SateliteInfo As CLS_ProductoSatelliteInfo) As Integer
        Try
            Dim result As Integer

            If Not SateliteInfo Is Nothing Then
                With SateliteInfo
                    Dim fieldValues As New List(Of CLS_FieldValues)
                    fieldValues.Add(New CLS_FieldValues("LShortName", .Name, FieldType.Texto))
                    fieldValues.Add(New CLS_FieldValues("Version", .Version, FieldType.Texto))
                    fieldValues.Add(New CLS_FieldValues("Description", .Description, FieldType.Texto))
                    fieldValues.Add(New CLS_FieldValues("URL", .URL, FieldType.Texto))
                    fieldValues.Add(New CLS_FieldValues("EXEFile", .ExeFile, FieldType.Texto))
                    fieldValues.Add(New CLS_FieldValues("Icono", .Icon, FieldType.Texto))

                    result = UpdateinBook(BookName, fieldValues, Nothing, .Id, ConnectionString)
                End With
            End If

            Return result
        Catch ex As Exception
            Throw New Exception($"No se pudo actualizar la informacion del producto. [{ex.Message}]")
        End Try
    End Function

    ''' <summary>
    ''' Partial update that touches only the name and version, leaving description, URL, executable
    ''' and icon as stored.
    ''' </summary>
    Public Function UpdateVersion(SateliteInfo As CLS_ProductoSatelliteInfo) As Integer
        Try
            Dim result As Integer

            If Not SateliteInfo Is Nothing Then
                With SateliteInfo
                    Dim fieldValues As New List(Of CLS_FieldValues)
                    fieldValues.Add(New CLS_FieldValues("LShortName", .Name, FieldType.Texto))
                    fieldValues.Add(New CLS_FieldValues("Version", .Version, FieldType.Texto))

                    result = UpdateinBook(BookName, fieldValues, Nothing, .Id, ConnectionString)
                End With
            End If

            Return result
        Catch ex As Exception
            Throw New Exception($"No se pudo actualizar la informacion del producto. [{ex.Message}]")
        End Try
    End Function

    Public Function Delete(Id As Integer) As Integer
        Try
            Dim result As Integer

            result = SqlHelper.ExecuteScalar($"DELETE FROM {TableName} WHERE ID={Id}; SELECT @@ROWCOUNT", ConnectionString)

            Return result
        Catch ex As Exception
            Throw New Exception($"No se pudo eliminar el producto. [{ex.Message}]")
        End Try
    End Function

    ''' <summary>
    ''' Looks up TableName but runs on the corporate connection rather than ConnectionString, and
    ''' returns the raw first row, or Nothing, without mapping it.
    ''' </summary>
    Public Function GetEntityObjectRow(Id As Integer) As DataRow
        Try
            Dim dt As DataTable

            dt = SqlHelper.ExecuteDatatable($"SELECT * FROM {TableName} WHERE ID={Id};", [GLOBAL].CONFIG_CORP.DbMinetraConnectionString)

            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                Return dt.Rows(0)
            End If

            Return Nothing
        Catch ex As Exception
            Throw New Exception($"No se pudo obtener producto/submodulo. [{ex.Message}]")
        End Try
    End Function

#End Region

#Region "MINETRA DB - CADI TRACK"

    ''' <summary>
    ''' Overload that adds licence and installation scope and returns the entity with its
    ''' per-installation dates.
    ''' </summary>
    Public Function GetEntityObjectByName(Name As String, ProjectId As String) As CLS_ProductoSatelliteInfo
        Try
            Dim dt As DataTable
            Dim _sql As New StringBuilder

            ' The explicit column list includes ExpirationDate and InstallationDate, which makes
            ' GetEntityObject read the dates for this result.
            _sql.AppendFormat("SELECT A.ID , A.LShortName , A.Version , A.Description , A.URL , A.EXEFile , A.Icono, B.ExpirationDate, B.InstallationDate FROM (SELECT * FROM {0}", BookName)
            _sql.AppendFormat(" WHERE {0}='{1}') A", "LShortName", SqlText(Name))
            ' The installation filter sits inside the join condition, so a product with no
            ' installation row is still returned, with NULL dates.
            _sql.AppendFormat(" LEFT JOIN ProductosProyecto B ON ( A.ID = B.id_ProductoSatelite AND B.id_Instalacion='{0}' )", SqlText(ProjectId))
            ' The outer filter uses the licence serial from global config, not a parameter, so
            ' results depend on the current configuration.
            _sql.AppendFormat(" WHERE A.LicencingDirectory='{0}';", SqlText([GLOBAL].CONFIG.LicenseSerial))

            dt = SqlHelper.ExecuteDatatable(_sql.ToString, [GLOBAL].CONFIG_CORP.DbMinetraConnectionString)

            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                Dim infoProduct = Me.GetEntityObject(dt.Rows(0))
                Return infoProduct
            End If

            Return Nothing
        Catch ex As Exception
            Throw New Exception($"No se pudo obtener producto/submodulo. [{ex.Message}]")
        End Try
    End Function

    ''' <summary>
    ''' Computes the next ID itself, inserts the row, and returns that computed ID.
    ''' </summary>
    Public Function InsertInDbMinetra(SateliteInfo As CLS_ProductoSatelliteInfo, ProjectId As String, License As String) As Integer
        Try
            Dim _sql As New StringBuilder
            ' The maximum is taken only below 900000 and only within this licence and the
            ' configured project code, so each licence/project pair gets its own numbering.
            _sql.AppendFormat("SELECT MAX(ID) FROM {0} WHERE ID<900000 AND LicencingDirectory='{1}' AND id_Proyecto='{2}';", BookName, SqlText(License), SqlText([GLOBAL].CONFIG.ProjectCode))
            Dim IdMax = SqlHelper.ExecuteScalar(_sql.ToString, [GLOBAL].CONFIG_CORP.DbMinetraConnectionString)

            ' MAX over no rows returns NULL, which arrives as DBNull, so the first row gets 1; a
            ' current maximum of 41 gives 42.
            Dim IdNew = If(IsDBNull(IdMax), 1, IdMax + 1)

            _sql.Clear()
            _sql.AppendFormat("INSERT INTO {0} (", BookName)
            _sql.Append(" ID,LicencingDirectory,id_Proyecto")
            _sql.AppendFormat(",{0}", "LShortName")
            _sql.AppendFormat(",{0}", "Version")
            _sql.AppendFormat(",{0}", "Description")
            _sql.AppendFormat(",{0}", "URL")
            _sql.AppendFormat(",{0}", "EXEFile")
            _sql.AppendFormat(",{0}", "Icono")
            ' Each date column is added only when the value is not Nothing, and the VALUES part
            ' below repeats the same tests, so column and value counts stay aligned.
            If Not SateliteInfo.ExpirationDate = Nothing Then
                _sql.AppendFormat(",{0}", "ExpirationDate")
            End If
            If Not SateliteInfo.InstallationDate = Nothing Then
                _sql.AppendFormat(",{0}", "InstallationDate")
            End If

            _sql.Append(") VALUES (")
            ' Values must follow the column order above: ID, licence, project, then the six text
            ' fields, then the optional dates.
            _sql.AppendFormat(" '{0}' ", IdNew)

            _sql.AppendFormat(",'{0}'", SqlText(License))

            _sql.AppendFormat(",'{0}'", SqlText(ProjectId))
            _sql.AppendFormat(",'{0}'", SqlText(SateliteInfo.Name))
            _sql.AppendFormat(",'{0}'", SqlText(SateliteInfo.Version))
            _sql.AppendFormat(",'{0}'", SqlText(SateliteInfo.Description))
            _sql.AppendFormat(",'{0}'", SqlText(SateliteInfo.URL))
            _sql.AppendFormat(",'{0}'", SqlText(SateliteInfo.ExeFile))
            _sql.AppendFormat(",'{0}'", SqlText(SateliteInfo.Icon))
            If Not SateliteInfo.ExpirationDate = Nothing Then
                _sql.AppendFormat(",'{0}'", SateliteInfo.ExpirationDate.ToString("MM/dd/yyyy"))
            End If
            If Not SateliteInfo.InstallationDate = Nothing Then
                _sql.AppendFormat(",'{0}'", SateliteInfo.InstallationDate.ToString("MM/dd/yyyy"))
            End If

            _sql.Append(")"c)

            ' The scalar result is ignored; the return value is the locally computed IdNew.
            SqlHelper.ExecuteScalar(_sql.ToString, [GLOBAL].CONFIG_CORP.DbMinetraConnectionString)

            Dim result As Integer = IdNew

            Return result
        Catch ex As Exception
            Throw New Exception($"No se pudo insertar el producto. [{ex.Message}]")
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the text fields, the optional dates and DateModified for one ID inside the given
    ''' licence and project.
    ''' </summary>
    Public Function UpdateInDbMinetra(SateliteInfo As CLS_ProductoSatelliteInfo, ProjectId As String, License As String) As Integer
        Try
            Dim _sql As New StringBuilder

            _sql.AppendFormat("UPDATE {0} SET ", BookName)

            _sql.AppendFormat(" {0} = '{1}' ,", "LShortName", SqlText(SateliteInfo.Name))
            _sql.AppendFormat(" {0} = '{1}' ,", "Version", SqlText(SateliteInfo.Version))
            _sql.AppendFormat(" {0} = '{1}' ,", "Description", SqlText(SateliteInfo.Description))
            _sql.AppendFormat(" {0} = '{1}' ,", "URL", SqlText(SateliteInfo.URL))
            _sql.AppendFormat(" {0} = '{1}' ,", "EXEFile", SqlText(SateliteInfo.ExeFile))
            _sql.AppendFormat(" {0} = '{1}' ,", "Icono", SqlText(SateliteInfo.Icon))
            If Not SateliteInfo.ExpirationDate = Nothing Then
                _sql.AppendFormat(" {0} = '{1}' ,", "ExpirationDate", SateliteInfo.ExpirationDate.ToString("MM/dd/yyyy"))
            End If
            If Not SateliteInfo.InstallationDate = Nothing Then
                _sql.AppendFormat(" {0} = '{1}' ,", "InstallationDate", SateliteInfo.InstallationDate.ToString("MM/dd/yyyy"))
            End If

            _sql.AppendFormat(" DateModified='{0}',", Date.Now.ToString("MM/dd/yyyy"))

            ' Kept as the last SET item because it carries no trailing comma. The new licence
            ' comes from SateliteInfo.License, while the WHERE clause matches the License
            ' argument, so a row can be moved to another licence.
            _sql.AppendFormat(" {0}='{1}'", "LicencingDirectory", SqlText(SateliteInfo.License))

            ' All three conditions must match, so an ID under a different licence or project is
            ' left untouched.
            _sql.AppendFormat(" WHERE ID={0} AND LicencingDirectory='{1}' AND id_Proyecto='{2}';", SateliteInfo.Id, SqlText(License), SqlText(ProjectId))

            Dim result As Integer = SqlHelper.ExecuteScalar(_sql.ToString, [GLOBAL].CONFIG_CORP.DbMinetraConnectionString)

            Return result
        Catch ex As Exception
            Throw New Exception($"No se pudo actualizar la informacion del producto. [{ex.Message}]")
        End Try
    End Function

    ''' <summary>
    ''' Deletes by ID alone, with no licence or project filter. The SQL has no SELECT, so the result
    ''' is whatever ExecuteScalar yields for a bare DELETE.
    ''' </summary>
    Public Function DeleteInDbMinetra(Id As Integer) As Integer
        Try
            Dim _sql As New StringBuilder
            _sql.AppendFormat("DELETE FROM {0} WHERE ID={1};", BookName, Id)
            Dim result As Integer = SqlHelper.ExecuteScalar(_sql.ToString, [GLOBAL].CONFIG_CORP.DbMinetraConnectionString)
            Return result
        Catch ex As Exception
            Throw New Exception($"No se pudo eliminar el producto. [{ex.Message}]")
        End Try
    End Function

    ''' <summary>
    ''' Reads every row of the corporate table, across all licences and projects; an empty table
    ''' gives Nothing.
    ''' </summary>
    Public Function GetProductosTable() As DataTable
        Try
            Dim dt As DataTable

            dt = SqlHelper.ExecuteDatatable($"SELECT * FROM {BookName};", [GLOBAL].CONFIG_CORP.DbMinetraConnectionString)

            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                Return dt
            End If

            Return Nothing
        Catch ex As Exception
            Throw New Exception($"No se pudo obtener los productos. [{ex.Message}]")
        End Try
    End Function

    ''' <summary>
    ''' Status is late-bound, so it must expose InstallationDate, Codigo, Tabla, RecordId, Action
    ''' and Observacion. A missing member fails at run time and is rewrapped.
    ''' </summary>
    Public Function SaveBitacora(Status As Object) As Integer
        Try
            Dim Result As Integer
            Dim _sql As New StringBuilder("INSERT INTO " & BookBitacora.Bitacora & " (")
            _sql.Append("CreationDate, InstallationDate, DateModified, UserId")
            ' LShortName, NameTable, RecordId, Action, Comments ) VALUES (...)
            _sql.Append(", LShortName, NameTable, RecordId, Action, Comments) VALUES (")
            _sql.AppendFormat("'{0}'", Date.Now.ToString("MM/dd/yyyy"))

            ' CDate requires Status.InstallationDate to convert to a date; CreationDate and
            ' DateModified both get today's date.
            _sql.AppendFormat(", '{0}'", CDate(Status.InstallationDate).ToString("MM/dd/yyyy"))
            _sql.AppendFormat(", '{0}'", Date.Now.ToString("MM/dd/yyyy"))
            ' With no current user, UserId is stored as an empty string rather than NULL.
            _sql.AppendFormat(", '{0}'", If(gUsuario Is Nothing, String.Empty, SqlText(gUsuario.Iniciales)))

            _sql.AppendFormat(", '{0}'", SqlText(Status.Codigo))
            _sql.AppendFormat(", '{0}'", SqlText(Status.Tabla))
            _sql.AppendFormat(", '{0}'", SqlText(Status.RecordId))
            _sql.AppendFormat(", '{0}'", SqlText(Status.Action))
            ' Comments
            _sql.AppendFormat(", '{0}'", SqlText(Status.Observacion))

            _sql.Append(")")
            Result = SqlHelper.ExecuteNonQuery(_sql.ToString, [GLOBAL].CONFIG_CORP.DbMinetraConnectionString)
            Return Result
        Catch ex As Exception
            Throw New Exception($"No se pudo guardar la bitacora. [{ex.Message}]")
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Escapes a value for use inside a single-quoted SQL literal: Nothing becomes an empty string,
    ''' so a Nothing field is stored as '' and not NULL.
    ''' </summary>
    Private Shared Function SqlText(Value As Object) As String
        If Value Is Nothing Then Return String.Empty
        ' Doubling each quote keeps the value inside its literal, so "it's" becomes "it''s".
        Return Value.ToString.Replace("'", "''")
    End Function

End Class
End Namespace
