' Reads and writes the ribbon layout stored in SQL Server: pages in DataRibbonPage, groups in
' DataRibbonGroup linked by PageId, and items in DataRibbonItem linked by ParentId to a page or a
' group, plus the views vi_DataRibbon and vi_ribbon. Every method builds a T-SQL string with
' String.Format, passes each outside value through SqlText, SqlNumber or SqlIdentifier or a typed
' Integer parameter first, and runs it through SqlHelper. The only shared state is
' ConnectionString, which every call reads at the moment it runs. The cleanup methods delete child
' rows before, or independently of, the rows they hang from.
Imports System.Data.SqlClient
Imports System.Text
Imports LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects
Imports LORVAVEX.PROCNASA.[GLOBAL]
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.BusinessLayer
Namespace Welravia.DataLayer
Public Class CLS_RibbonConfiguration

#Region "Fields"
    Private mAdapter As SqlDataAdapter
    Private mBuilder As SqlCommandBuilder
    Private mConnectionString As String
#End Region

    ''' <summary>
    ''' ConnectionString stays Nothing when CONFIG is missing or its connection string is empty, so
    ''' the caller must assign it before the first query.
    ''' </summary>
    Public Sub New()

        ' Set default connection string, it can be changed afterwards as needed

        If Not CONFIG Is Nothing AndAlso Not String.IsNullOrEmpty(CONFIG.WelraviaConnectionString) Then
            ConnectionString = CONFIG.WelraviaConnectionString
        End If
    End Sub

#Region "Properties"
    Public Property ConnectionString() As String
        Get
            Return mConnectionString
        End Get
        Set(value As String)
            mConnectionString = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Doubles each single quote so the text can sit between quotes in a T-SQL literal, e.g. O'Neil
    ''' becomes O''Neil; Nothing gives an empty string, so a null value is written as '' rather than
    ''' NULL.
    ''' </summary>
    Private Shared Function SqlText(ByVal Value As Object) As String
        If Value Is Nothing Then
            Return String.Empty
        End If
        Return Value.ToString().Replace("'", "''")
    End Function

    ''' <summary>
    ''' Round-trips through Int64 with the invariant culture, so the result is always plain digits
    ''' with an optional minus sign; non-numeric or out-of-range input throws, Nothing gives 0, and
    ''' a fractional value is rounded (2.5 gives 2).
    ''' </summary>
    Private Shared Function SqlNumber(ByVal Value As Object) As String
        Return Convert.ToInt64(Value, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Strips one outer bracket pair and unescapes ]] before re-bracketing, so "Order" and
    ''' "[Order]" both give [Order] and a ] inside the name is doubled, e.g. a]b gives [a]]b].
    ''' </summary>
    Private Shared Function SqlIdentifier(ByVal Value As Object) As String
        Dim Name As String = If(Value Is Nothing, String.Empty, Value.ToString().Trim())
        If Name.Length >= 2 AndAlso Name.StartsWith("[") AndAlso Name.EndsWith("]") Then
            Name = Name.Substring(1, Name.Length - 2).Replace("]]", "]")
        End If
        Return "[" & Name.Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Builds four rows from literals alone, no table is read, and UNION ALL keeps them in the
    ''' written order with the "-" row third.
    ''' </summary>
    Public Function GetSimpleTable() As DataTable

        Dim Query As String = <![CDATA[SELECT 'Option 1'
            UNION ALL
            SELECT 'Option 2'
            UNION ALL
            SELECT '-'
            UNION ALL
            SELECT 'Option 3']]>.Value

        GetSimpleTable = SqlHelper.ExecuteDatatable(Query, ConnectionString)

    End Function

    ''' <summary>
    ''' Returns a single row holding the literal NINGUNO; the leading blank line only adds
    ''' whitespace to the batch.
    ''' </summary>
    Public Function GetUnassignedOptionMenu() As DataTable

        Dim builder As New Text.StringBuilder("")

        builder.AppendLine()
        builder.AppendLine("SELECT 'NINGUNO'")
        Dim Query As String = builder.ToString()

        GetUnassignedOptionMenu = SqlHelper.ExecuteDatatable(Query, ConnectionString)
    End Function

    Function PageAlreadyExists(PageName As String) As Boolean
        Dim builder As New System.Text.StringBuilder

        ' Because AND binds tighter than OR, a row counts when it has ItemType 0 and its
        ' Descripcion or ProgramCode equals PageName, or when it has ItemType 0, a matching
        ' Descripcion and a non-null ID.
        builder.AppendLine(String.Format("SELECT COUNT(*) FROM [dbo].[vi_DataRibbon] WHERE ([{0}] = '{1}' OR [{2}] = '{3}') AND [{4}] = {5}", "Descripcion", SqlText(PageName), "ProgramCode", SqlText(PageName), "ItemType", 0))
        builder.AppendLine(String.Format("OR ([{0}] = '{1}' AND [{2}] = {3}", "Descripcion", SqlText(PageName), "ItemType", 0))
        builder.AppendLine("AND [ID] IS NOT NULL")
        builder.AppendLine(")")


        Dim Result As Object = SqlHelper.ExecuteScalar(builder.ToString(), ConnectionString)
        If Not Result Is Nothing Then
            If IsNumeric(Result) Then
                Return CInt(Result) > 0
            End If
        End If
        ' A null or non-numeric scalar falls through here, and Nothing converts to False for a
        ' Boolean return.
        Return Nothing

    End Function

    Public Function GetOptionMenu() As DataTable

        ' No WHERE or ORDER BY, so every row of vi_DataRibbon comes back in whatever order the
        ' server returns.
        Dim builder As New Text.StringBuilder("SELECT ID AS MenuOptionId, Descripcion AS Descripcion FROM vi_DataRibbon ")
        builder.AppendLine()

        Dim Query As String = builder.ToString()

        GetOptionMenu = SqlHelper.ExecuteDatatable(Query, ConnectionString)

    End Function

    ''' <summary>Actualiza la información en la tabla de detalle</summary>
    ''' <param name="RibbonConfigurationInfo">Objeto Entity con la información en la tabla de detalle</param>
    ''' <returns>Integer con el id registrado, en caso contrario  cero</returns>
    Function UpdateChild(ByVal RibbonConfigurationInfo As CLS_RibbonConfigurationInfo) As Integer

        ' Rewrites every editable column, MenuOptionId included, of the row whose ID matches;
        ' numeric fields are placed unquoted, so their text form must be a valid SQL number.
        Try
            If Not RibbonConfigurationInfo Is Nothing Then
                With RibbonConfigurationInfo
                    Dim builder As New Text.StringBuilder("UPDATE [dbo].[DataRibbonItem] SET ")
                    builder.AppendLine()
                    builder.AppendLine(String.Format("[{0}] = {1},", "ParentId", .ParentId))
                    builder.AppendLine(String.Format("[{0}] = '{1}',", "Descripcion", SqlText(.Descripcion)))
                    builder.AppendLine(String.Format("[{0}] = {1},", "Order", .Order))
                    builder.AppendLine(String.Format("[{0}] = {1},", "ItemType", .ItemType))
                    builder.AppendLine(String.Format("[{0}] = '{1}',", "ProgramCode", SqlText(.ProgramCode)))
                    builder.AppendLine(String.Format("[{0}] = {1}", "MenuOptionId", .MenuOptionId))
                    builder.AppendLine(String.Format("WHERE [{0}] = {1}", "ID", .Id))

                    ' The scalar result is ignored and the passed Id is returned whether or not
                    ' any row matched.
                    SqlHelper.ExecuteScalar(builder.ToString(), ConnectionString)
                    Return RibbonConfigurationInfo.Id
                End With
            Else
                ' Nothing in an Integer function yields 0, the value the summary promises for no
                ' update.
                Return Nothing
            End If
        Catch ex As Exception
            ' The caller receives only the original message, prefixed with the table name, as a
            ' new plain Exception.
            Throw New Exception(String.Format("Error al actualizar [dbo].[DataRibbonItem]: '{0}'", ex.Message))
        End Try

    End Function

    ''' <summary>Inserta Item</summary>
    ''' <param name="RibbonConfigurationInfo">Objeto Entity con la información </param>
    ''' <returns>Integer con el id registrado, en caso contrario  cero</returns>
    Function InsertChild(ByVal RibbonConfigurationInfo As CLS_RibbonConfigurationInfo) As Integer
        Dim Result As Integer = 0

        If Not RibbonConfigurationInfo Is Nothing Then
            With RibbonConfigurationInfo
                ' SCOPE_IDENTITY runs in the same batch as the INSERT, so the scalar is this
                ' insert's new ID, e.g. 57, converted to Integer on assignment to Result.
                Dim Query As String = "INSERT INTO [dbo].[DataRibbonItem] " +
                                    String.Format("([ParentId],[Descripcion],MenuOptionId,[Order],ItemType,[ProgramCode]) " +
                                                  "VALUES ({0}, '{1}', {2},{3},{4},'{5}') SELECT SCOPE_IDENTITY()", .ParentId, SqlText(.Descripcion), .MenuOptionId, .Order, .ItemType, SqlText(.ProgramCode))

                Result = SqlHelper.ExecuteScalar(Query, ConnectionString)
            End With

        End If
        ' Stays 0 when no entity was passed and no query ran.
        Return Result
    End Function

    ''' <summary>Actualiza la información en la tabla de detalle</summary>
    ''' <param name="RibbonConfigurationInfo">Objeto Entity con la información en la tabla de detalle</param>
    ''' <returns>Integer con el id registrado, en caso contrario  cero</returns>
    Function UpdateParent(ByVal RibbonConfigurationInfo As CLS_RibbonConfigurationInfo) As Integer

        Try
            ' Same statement as UpdateChild but MenuOptionId is not in the SET list, so its stored
            ' value is kept.
            If Not RibbonConfigurationInfo Is Nothing Then
                With RibbonConfigurationInfo
                    Dim builder As New Text.StringBuilder("UPDATE [dbo].[DataRibbonItem] SET ")
                    builder.AppendLine()
                    builder.AppendLine(String.Format("[{0}] = {1},", "ParentId", .ParentId))
                    builder.AppendLine(String.Format("[{0}] = '{1}',", "Descripcion", SqlText(.Descripcion)))
                    builder.AppendLine(String.Format("[{0}] = {1},", "Order", .Order))
                    builder.AppendLine(String.Format("[{0}] = {1},", "ItemType", .ItemType))
                    builder.AppendLine(String.Format("[{0}] = '{1}'", "ProgramCode", SqlText(.ProgramCode)))
                    builder.AppendLine(String.Format("WHERE [{0}] = {1}", "ID", .Id))

                    SqlHelper.ExecuteScalar(builder.ToString(), ConnectionString)
                    Return RibbonConfigurationInfo.Id
                End With
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("Error al actualizar [dbo].[DataRibbonItem]: '{0}'", ex.Message))
        End Try

    End Function
    Function InsertParent(ByVal RibbonConfigurationInfo As CLS_RibbonConfigurationInfo) As Integer
        Dim Result As Integer = 0

        If Not RibbonConfigurationInfo Is Nothing Then
            With RibbonConfigurationInfo
                ' MenuOptionId is left out of the column list, so the new row gets that column's
                ' default or NULL.
                Dim Query As String = "INSERT INTO [dbo].[DataRibbonItem] " +
                                        String.Format("([ParentId],[Descripcion],[Order],ItemType,[ProgramCode]) VALUES({0}, '{1}', {2},{3},'{4}') SELECT SCOPE_IDENTITY()",
                                                    .ParentId, SqlText(.Descripcion), .Order, .ItemType, SqlText(.ProgramCode))

                Result = SqlHelper.ExecuteScalar(Query, ConnectionString)
            End With

        End If
        Return Result

    End Function


    ''' <summary>
    ''' The placeholders are numbered out of order on purpose: {0} takes the program code and {1}
    ''' the option number, matching the argument order of String.Format below.
    ''' </summary>
    Function GetOptionMenu(ByVal Opcion, ProgramCode) As Integer
        Dim Query As String = "SELECT ID FROM [dbo].[vi_DataRibbon] WHERE CAST(MenuOption AS INT) = {1} AND [ProgramCode] = '{0}'"
        Query = String.Format(Query, SqlText(ProgramCode), SqlNumber(Opcion))

        ' If the helper returns Nothing for no matching row, CInt gives 0; only the first ID is
        ' used when several rows match.
        Dim Respuesta As Integer = CInt(SqlHelper.ExecuteScalar(Query, ConnectionString))

        Return Respuesta

    End Function

    ''' <summary>Obtiene la lista de nodos configurados</summary>
    Function GetPageConfiguration(ByVal PageName As String, Optional ByVal ProgramCode As String = Nothing)
        ' Returns Nothing for a blank PageName and a DataTable otherwise; the function has no
        ' declared type, so callers receive Object.
        Dim Result As Object = Nothing

        If Not String.IsNullOrWhiteSpace(PageName) Then
            Dim FiltroPrograma As String = String.Empty
            ' Without a program code, a page is chosen by description alone.
            If Not String.IsNullOrWhiteSpace(ProgramCode) Then
                FiltroPrograma = String.Format("AND [ProgramCode] = '{0}'", SqlText(ProgramCode))
            End If

            Dim Query As String = String.Empty

            Query &= String.Format("DECLARE @PageId INT {0} ", vbCrLf)

            ' If several pages match, @PageId keeps the value from the last row assigned; if none
            ' match it stays NULL, and both selects below then return no rows because ParentId =
            ' NULL is never true.
            Query &= String.Format("SELECT @PageId = id FROM DataRibbonPage WHERE Descripcion = '{0}' {1} {2} ", SqlText(PageName), FiltroPrograma, vbCrLf)

            Query &= String.Format("SELECT [ID], [ParentId], [Descripcion], [MenuOptionId], [Order], [ItemType], [ProgramCode] FROM dbo.[DataRibbonItem] WHERE ParentId = @PageId {0} ", vbCrLf)

            ' Adds the items of every group on the page to those placed directly under it; UNION
            ' also drops duplicate rows.
            Query &= String.Format("UNION SELECT [ID], [ParentId], [Descripcion], [MenuOptionId], [Order], [ItemType], [ProgramCode] FROM dbo.[DataRibbonItem] WHERE ParentId IN(SELECT id FROM DataRibbonGroup WHERE PageId = @PageId) {0} ", vbCrLf)

            ' Sorts the whole union by Order, so items of different groups interleave by their
            ' Order values.
            Query &= String.Format("ORDER BY [Order] {0} ", vbCrLf)

            Query &= ";"

            Result = SqlHelper.ExecuteDatatable(Query, ConnectionString)
        End If

        Return Result

    End Function

    Function RibbonGetElementId(ByVal ProgramCode As String, ByVal ItemType As Integer, ByVal Description As String, ParentId As Integer) As Object
        Dim QueryParams As Object() = Nothing
        ' Indexes 0 to 3 give the four slots for the four placeholders in the query below.
        ReDim QueryParams(3)
        QueryParams(0) = SqlText(ProgramCode)
        QueryParams(1) = ItemType
        QueryParams(2) = SqlText(Description)
        QueryParams(3) = ParentId

        Dim Query As String = <![CDATA[SELECT [ID] FROM dbo.[DataRibbonItem] 
WHERE [ProgramCode] = '{0}' AND ItemType = {1} AND [Descripcion] = '{2}' AND [ParentId] = {3}]]>.Value

        ' Returns the first matching ID as Object; callers must handle whatever the helper returns
        ' when nothing matches.
        RibbonGetElementId = SqlHelper.ExecuteScalar(String.Format(Query, QueryParams), ConnectionString)

    End Function

    Function RibbonGetFieldValue(Id, FieldName) As Object

        Dim Query As String = <![CDATA[SELECT {0} FROM dbo.[DataRibbonItem] 
WHERE Id = {1}]]>.Value

        ' The column name is bracketed and the Id forced to digits, e.g. FieldName "Order" and Id
        ' 5 give SELECT [Order] FROM dbo.[DataRibbonItem] WHERE Id = 5.
        RibbonGetFieldValue = SqlHelper.ExecuteScalar(String.Format(Query, SqlIdentifier(FieldName), SqlNumber(Id)), ConnectionString)

    End Function

    Function RibbonUpdateOrder(Id, Order) As Object

        Dim Query As String = <![CDATA[UPDATE dbo.[DataRibbonItem] SET [Order] = {0}
WHERE Id = {1}]]>.Value

        ' Returns the helper's ExecuteNonQuery result unchanged.
        RibbonUpdateOrder = SqlHelper.ExecuteNonQuery(String.Format(Query, SqlNumber(Order), SqlNumber(Id)), ConnectionString)

    End Function

    ''' <summary>Devuelve el elemento del ribbon con el identificador indicado</summary>
    ''' <param name="Id">Identificador del Objeto a encontrar</param>
    Function RibbonGetElementById(ByVal Id As Integer) As CLS_RibbonConfigurationInfo

        Try
            ' Id is an Integer, so it is formatted directly without SqlNumber.
            Dim Table As DataTable = SqlHelper.ExecuteDatatable(String.Format(<![CDATA[SELECT * FROM dbo.[DataRibbonItem] WHERE [ID] = {0}]]>.Value, Id), ConnectionString)
            If Not Table Is Nothing Then
                If Table.Rows.Count > 0 Then
                    ' Only the first row is converted; with no row the method returns Nothing.
                    Return GetEntityObject(Table.Rows.Item(0))
                End If
            End If
            Return Nothing
        Catch ex As Exception
            Throw New Exception(String.Format("Error al consultar [dbo].[RibbonGetElementById]: '{0}'", ex.Message))
        End Try

    End Function

    ''' <summary>Devuelve la informaión encontrada en el registro del objeto enviado</summary>
    ''' <param name="Row">Objeto Data Row con la información encontrada</param>
    ''' <returns>Objeto Generic con la información encontrada</returns>
    Function GetEntityObject(ByVal Row As DataRow) As CLS_RibbonConfigurationInfo

        ' Each of the seven columns must exist in the row, or Row.Item throws and the error is
        ' wrapped below; DBNull becomes Nothing, which is then converted to each property's own
        ' type.
        Try
            If Not Row Is Nothing Then

                Dim Item As New CLS_RibbonConfigurationInfo
                Item.Id = IIf(Row.Item("ID") Is DBNull.Value, Nothing, Row.Item("ID"))
                Item.Descripcion = IIf(Row.Item("Descripcion") Is DBNull.Value, Nothing, Row.Item("Descripcion"))
                Item.ItemType = IIf(Row.Item("ItemType") Is DBNull.Value, Nothing, Row.Item("ItemType"))
                Item.Order = IIf(Row.Item("Order") Is DBNull.Value, Nothing, Row.Item("Order"))
                Item.MenuOptionId = IIf(Row.Item("MenuOptionId") Is DBNull.Value, Nothing, Row.Item("MenuOptionId"))
                Item.ParentId = IIf(Row.Item("ParentId") Is DBNull.Value, Nothing, Row.Item("ParentId"))
                Item.ProgramCode = IIf(Row.Item("ProgramCode") Is DBNull.Value, Nothing, Row.Item("ProgramCode"))

                Return Item
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("Error al obtener Entity:'{0}'", ex.Message))
        End Try

    End Function

    Sub RibbonRemoveEmptyGroups(ByVal PageId As Integer)

        Dim Query As String = String.Empty

        ' Deletes only groups of this page that no item uses as its parent.
        Query &= "DELETE FROM [dbo].[DataRibbonGroup] " &
                    String.Format(<![CDATA[ WHERE [PageId] = {0} ]]>.Value, PageId)


        ' NULL parents are filtered out because NOT IN against a list containing NULL matches no
        ' row, which would stop every delete.
        Query &= <![CDATA[ AND [ID] NOT IN (SELECT [ParentID] FROM [dbo].[DataRibbonItem] WHERE [ParentId] IS NOT NULL)]]>.Value

        Dim Result As Integer

        Result = SqlHelper.ExecuteNonQuery(Query, ConnectionString)

    End Sub

    Sub RibbonRemoveMissingItems(ByVal GroupId As Integer, ByVal CurrentOptionsList As List(Of String))
        Dim opciones As String = String.Empty
        ' Builds a quoted list such as 'A','B''' from {A, B'}; the first entry leaves opciones
        ' non-empty, so commas go only between entries.
        If Not CurrentOptionsList Is Nothing Then
            If CurrentOptionsList.Count > 0 Then
                For Each Opcion As String In CurrentOptionsList
                    If Not String.IsNullOrWhiteSpace(opciones) Then
                        opciones &= ","
                    End If
                    opciones &= String.Format("'{0}'", SqlText(Opcion))
                Next
            End If
        End If

        ' With no options the list becomes '' so IN ('') stays valid SQL and matches only empty
        ' program codes.
        If String.IsNullOrWhiteSpace(opciones) Then
            opciones = "''"
        End If

        Dim Query As String = String.Empty
        Query = String.Format(<![CDATA[DELETE FROM [dbo].[DataRibbonItem] WHERE [ParentId] = {0} {1}]]>.Value, GroupId, vbCrLf)
        ' Only items under this group whose Descripcion is NONE and whose ProgramCode is in the
        ' list are deleted.
        Query &= String.Format(<![CDATA[AND [ID] IN (SELECT [ID] FROM [dbo].DataRibbonItem WHERE Descripcion = 'NONE') {0}]]>.Value, vbCrLf)

        Query &= String.Format("AND [ProgramCode] IN ({0}) {1}", opciones, vbCrLf)

        Query &= ";"

        SqlHelper.ExecuteNonQuery(Query, ConnectionString)

    End Sub

    Sub RibbonFixGroupProgramCode(ByVal PageId As Integer, ByVal ProgramCode As String)

        Dim Query As String

        ' Sets the same ProgramCode on every group of the page.
        Query = "UPDATE dbo.[DataRibbonGroup] SET [ProgramCode] = '{0}' WHERE [PageId] = {1}"
        Query = String.Format(Query, SqlText(ProgramCode), PageId)

        SqlHelper.ExecuteNonQuery(Query, ConnectionString)

    End Sub

    Function FindProgramCodeItem(ItemId As Integer) As String
        Try

            If ItemId > 0 Then
                ' Walks from the item to its parent group and then to that group's page; an item
                ' whose ParentId points straight to a page finds no group, so the query yields no
                ' value.
                FindProgramCodeItem = SqlHelper.ExecuteScalar(String.Format(<![CDATA[SELECT ProgramCode FROM dbo.[DataRibbonPage] WHERE id IN (SELECT pageid FROM dbo.[DataRibbonGroup] WHERE id IN (SELECT parentId FROM dbo.[DataRibbonItem] WHERE ID = {0}))]]>.Value, ItemId), ConnectionString)
                Exit Function
            Else
                ' Zero or negative ids return Nothing without querying.
                Return Nothing
            End If

        Catch ex As Exception
            Throw New Exception(String.Format("Error al obtener el código de programa del item: {0}", ex.Message))
        End Try
    End Function

    Sub RibbonRemoveItems(CurrentOptionsList As List(Of Integer))

        Try
            If Not CurrentOptionsList Is Nothing AndAlso CurrentOptionsList.Count > 0 Then
                Dim opciones As String = String.Empty

                ' Integers join without quotes, e.g. {3, 7} gives IN (3,7); a Nothing or empty
                ' list skips the delete entirely.
                opciones = String.Join(",", CurrentOptionsList.ToArray)

                Dim Query As String = String.Empty
                Query = String.Format(<![CDATA[DELETE FROM [dbo].[DataRibbonItem] WHERE [ID]  IN ({0})]]>.Value, opciones)

                ' The query text is written to the file before it runs, so a failed write is
                ' wrapped below and the delete does not happen.
                CLS_FileAccess.WriteTextFile("C:\Temp\estudio.txt", Query)

                SqlHelper.ExecuteNonQuery(Query, ConnectionString)

            End If
        Catch ex As Exception
            Throw New Exception(String.Format("Error al intentar remover item del ribbon: {0}", ex.Message))
        End Try
    End Sub

    Sub RibbonRemoveItems(Parent As String, CurrentOptionsList As List(Of Integer))

        Try
            If Not CurrentOptionsList Is Nothing AndAlso CurrentOptionsList.Count > 0 Then
                Dim opciones As String = String.Empty

                ' Ids are joined as in the single-argument overload; only the program code needs
                ' SqlText.
                opciones = String.Join(",", CurrentOptionsList.ToArray)

                Dim Query As String = String.Empty
                ' An id from the list is deleted only if its MenuOptionId also appears among the
                ' options vi_ribbon lists for the ProgramCode in Parent.
                Query = String.Format(<![CDATA[DELETE FROM [dbo].[DataRibbonItem] WHERE ID 
IN (SELECT Id FROM dbo.DataRibbonItem WHERE MenuOptionId IN (SELECT opt FROM (SELECT MenuOption as opt,  Descripcion FROM vi_ribbon WHERE ProgramCode = '{0}') t ) AND Id IN ({1}))]]>.Value, SqlText(Parent), opciones)

                ' As in the other overload, the file write comes first and a failure there
                ' prevents the delete.
                CLS_FileAccess.WriteTextFile("C:\Temp\estudio.txt", Query)

                SqlHelper.ExecuteNonQuery(Query, ConnectionString)

            End If
        Catch ex As Exception
            Throw New Exception(String.Format("Error al intentar remover item del ribbon: {0}", ex.Message))
        End Try
    End Sub

    Sub RibbonRemoveEmtyPagesAndGroups()
        Dim Query As String

        Try
            ' Items go first: once their groups are deleted, this subquery could no longer find
            ' them and they would stay behind.
            Query = "DELETE FROM dbo.DataRibbonItem WHERE ParentId IN (SELECT Id FROM dbo.DataRibbonGroup WHERE PageId NOT IN (SELECT Id FROM dbo.DataRibbonPage))"
            SqlHelper.ExecuteNonQuery(Query, ConnectionString)

            ' Removes every group whose PageId matches no page; a group with a NULL PageId is
            ' kept, since NOT IN is not true for NULL.
            Query = "DELETE FROM dbo.DataRibbonGroup WHERE PageId NOT IN (SELECT Id FROM dbo.DataRibbonPage)"
            SqlHelper.ExecuteNonQuery(Query, ConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("Error al remover ribbons invalidos: '{0}'", ex.Message))
        End Try
    End Sub

End Class
End Namespace
