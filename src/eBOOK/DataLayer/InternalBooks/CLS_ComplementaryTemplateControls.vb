' Reads and writes complementary template controls and their field-to-prompt relations by sending
' SQL text through DataAccess.SqlHelper. Every operation starts from the BookName key. The read
' methods pass it to CLS_MAESTRA to get the header and detail table names, while Insert and Update
' read the MAESTRA row directly and take those names from its LoggedOn and Creator reserved
' fields. GetEntityObject(Id) loads one header row, maps it with the DataRow overload and attaches
' relations from GetControlRelations; FindBy reuses the same row mapping for many rows.
' ConnectionString must be set, by the constructor from global config or by the caller, before any
' call.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.PROCNASA

Namespace eBook.DataLayer.InternalBooks


''' <summary>
''' Data access for a control placed on a template page, with its position, size, source and tab
''' order, plus a list of relations stored in a separate detail table keyed by CompControlId.
''' Instances hold no state besides ConnectionString, so one instance can serve repeated calls.
''' </summary>
Public Class CLS_ComplementaryTemplateControls


    ''' <summary>
    ''' The connection string is copied only when the global config exists and its
    ''' SystemConnectionString is non-empty. Otherwise ConnectionString stays Nothing, and Insert
    ''' and Update throw their empty-connection exception until a caller assigns it.
    ''' </summary>
    Public Sub New()
        If Not [GLOBAL].CONFIG Is Nothing Then
            If Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then Me.ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
        End If
    End Sub

    ''' <summary>
    ''' Passed to every SqlHelper call and to each CLS_MAESTRA instance created for table-name
    ''' lookups.
    ''' </summary>
    Public Property ConnectionString As String

    ''' <summary>
    ''' Name of the book's MAESTRA entry. Insert and Update match it against the Nombre column, and
    ''' the read methods pass it to CLS_MAESTRA to resolve the header and detail table names.
    ''' </summary>
    Public Const BookName As String = "CompControls_Sist"

    ''' <summary>
    ''' Returns Nothing when the header table name can't be resolved, when the query yields no
    ''' table, or when no row has this Id, since the function then ends without a Return. Any
    ''' exception is written to the console and rethrown.
    ''' </summary>
    Public Function GetEntityObject(Id As Integer) As EntityObjects.InternalBooks.CLS_ComplementaryTemplateControlInfo
        Try
            Dim TableName As String = (New DataLayer.CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}).GetHeaderTableName(BookName)
            If String.IsNullOrEmpty(TableName) Then Return Nothing
            ' The Id is an Integer, so it is written as a bare number. The resolved table name is
            ' trimmed here, unlike in GetControlRelations.
            Dim dt As DataTable = DataAccess.SqlHelper.ExecuteDatatable("Select * From " & TableName.Trim & " Where Id = " & Id, Me.ConnectionString)
            If dt Is Nothing Then Return Nothing
            If dt.Rows.Count > 0 Then
                Dim ComplementaryControlInfo As New EntityObjects.InternalBooks.CLS_ComplementaryTemplateControlInfo()
                ' Only the first row is mapped, so if several rows share the Id the rest are
                ' ignored.
                ComplementaryControlInfo = GetEntityObject(dt.Rows(0))
                ' Relations come from a second query against the detail table and may be Nothing
                ' when the control has none.
                ComplementaryControlInfo.Relations = GetControlRelations(Id)
                Return ComplementaryControlInfo
            End If
        Catch ex As Exception
            Console.WriteLine("Problema al obtener objeto EntityObject, se presento la siguiente excepción: " & ex.Message)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Maps one header row to an entity. Columns checked with IsDBNull keep the entity's
    ''' constructor value when the database holds NULL, while Nombre and Titulo are read through
    ''' ToString, so NULL becomes an empty string. Every listed column must exist in the row, or the
    ''' DataRow indexer throws ArgumentException. A Nothing row raises an exception rather than
    ''' returning Nothing.
    ''' </summary>
    Public Function GetEntityObject(Row As DataRow) As EntityObjects.InternalBooks.CLS_ComplementaryTemplateControlInfo


        If Not Row Is Nothing Then
            Dim ComplementaryControlInfo As New EntityObjects.InternalBooks.CLS_ComplementaryTemplateControlInfo()


            With ComplementaryControlInfo
                If Not IsDBNull(Row("Id")) Then .Id = CInt(Row("Id"))
                ' Column names differ from property names (TipoControl to ControlType, Titulo to
                ' Caption, Altura to Height, Ancho to Width, InternalBookId to TemplateId).
                ' Insert, Update and FindBy use the same pairs, so a rename must be made in all
                ' four methods.
                If Not IsDBNull(Row("TipoControl")) Then .ControlType = CInt(Row("TipoControl"))
                .Name = Row("Nombre").ToString.Trim
                .Caption = Row("Titulo").ToString.Trim
                ' CShort narrows to a 16-bit value: a stored coordinate of 120 maps to 120, while
                ' 40000 throws OverflowException. The same holds for PageIndex, Altura and Ancho.
                If Not IsDBNull(Row("CoordX")) Then .CoordX = CShort(Row("CoordX"))
                If Not IsDBNull(Row("CoordY")) Then .CoordY = CShort(Row("CoordY"))
                If Not IsDBNull(Row("InternalBookId")) Then .TemplateId = CInt(Row("InternalBookId"))
                If Not IsDBNull(Row("PageIndex")) Then .PageIndex = CShort(Row("PageIndex"))
                If Not IsDBNull(Row("Altura")) Then .Height = CShort(Row("Altura"))
                If Not IsDBNull(Row("Ancho")) Then .Width = CShort(Row("Ancho"))
                If Not IsDBNull(Row("SourceType")) Then .SourceType = CInt(Row("SourceType"))
                If Not IsDBNull(Row("SourceId")) Then .SourceId = CInt(Row("SourceId"))
                If Not IsDBNull(Row("TabIndex")) Then .TabIndex = CInt(Row("TabIndex"))
            End With

            Return ComplementaryControlInfo

        Else
            Throw New Exception("El objeto DataRow no puede ser nulo")
        End If

    End Function

    ''' <summary>
    ''' Loads the relations of one control from the detail table by CompControlId. Returns Nothing,
    ''' not an empty list, when the table name is empty or Nothing, the query returns no table, or
    ''' no rows match. It returns an empty list when rows exist but the filter below drops every
    ''' one. Unlike GetEntityObject, this method has no exception handling of its own.
    ''' </summary>
    Public Function GetControlRelations(Id As Integer) As List(Of EntityObjects.InternalBooks.CLS_ComplementaryTemplateControlRelationInfo)
        Dim ControlRelations As List(Of EntityObjects.InternalBooks.CLS_ComplementaryTemplateControlRelationInfo) = Nothing
        Dim TableName As String = (New DataLayer.CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}).GetDetailTableName(BookName)
        Select Case TableName
            ' In Visual Basic a Nothing string compares equal to String.Empty, so a Nothing table
            ' name also skips the query.
            Case Is <> String.Empty
                Dim dt As DataTable = DataAccess.SqlHelper.ExecuteDatatable("Select * From " & TableName & " Where CompControlId = " & Id, Me.ConnectionString)
                If Not dt Is Nothing Then
                    If dt.Rows.Count > 0 Then
                        ControlRelations = New List(Of EntityObjects.InternalBooks.CLS_ComplementaryTemplateControlRelationInfo)
                        For Each r As DataRow In dt.Rows
                            ' A row is kept only when both BookSourceField and TargetPrompt are
                            ' non-blank after trimming. NULL values become empty strings through
                            ' ToString and are dropped as well.
                            If r("BookSourceField").ToString.Trim <> String.Empty AndAlso r("TargetPrompt").ToString.Trim <> String.Empty Then
                                ControlRelations.Add(New EntityObjects.InternalBooks.CLS_ComplementaryTemplateControlRelationInfo(r("BookSourceField").ToString.Trim, r("TargetPrompt").ToString.Trim))
                            End If
                        Next
                    End If
                End If
        End Select
        Return ControlRelations
    End Function


    ''' <summary>
    ''' Inserts the control and its relations in one SQL batch and returns the new header Id. A
    ''' missing connection string, a missing MAESTRA row, or a blank header or detail table name
    ''' each throw an exception. Every exception is written to the console and rethrown.
    ''' </summary>
    Public Function Insert(ComplementaryControlInfo As EntityObjects.InternalBooks.CLS_ComplementaryTemplateControlInfo) As Integer

        Try
            If Not String.IsNullOrEmpty(Me.ConnectionString) Then
                Dim Querystring As String
                ' Unlike the read methods, Insert reads the MAESTRA row itself and uses its
                ' reserved fields as table names.
                Querystring = "Select * From MAESTRA Where Nombre = '" & BookName & "'"
                Dim dt As DataTable = DataAccess.SqlHelper.ExecuteDatatable(Querystring, Me.ConnectionString)
                If Not dt Is Nothing Then
                    If dt.Rows.Count > 0 Then
                        Dim LoggedOn, Creator As String
                        Dim Initials As String = String.Empty
                        ' These values are used below as table names, not as data: LoggedOn names
                        ' the header table and Creator names the detail table.
                        LoggedOn = dt.Rows(0)(ReservedField.LoggedOn).ToString.Trim
                        Creator = dt.Rows(0)(ReservedField.Creator).ToString.Trim

                        ' When the logged user  login the Login
                        If [GLOBAL].gUsuario Is Nothing = False Then
                            ' The initials are stamped into the LoggedOn column of every inserted
                            ' row. With no user, or a user whose Login is blank, an empty string
                            ' is written.
                            If [GLOBAL].gUsuario.Login.Trim <> String.Empty Then Initials = [GLOBAL].gUsuario.Iniciales
                        End If
                        If LoggedOn.Trim <> String.Empty AndAlso Creator.Trim <> String.Empty Then
                            With ComplementaryControlInfo
                                Querystring = "DECLARE @LastInsertedId INT; "
                                ' Header insert. Numeric properties are written through CInt and
                                ' ToString, text goes through sqlEscape inside single quotes, and
                                ' CreatedOn is set by the server with GETDATE(). @@IDENTITY is
                                ' read straight after this statement and before any relation
                                ' insert, so @LastInsertedId holds the header row's identity.
                                Querystring = Querystring & " Insert INTO " & LoggedOn & " (CreatedOn,LoggedOn,Nombre,Titulo,TipoControl,CoordX,CoordY,InternalBookId,PageIndex,Altura,Ancho,SourceType,SourceId,TabIndex)  Values (GETDATE(),'" _
                             & Initials & "','" & LORVAVEX.PROCNASA.Funciones.sqlEscape(.Name) & "','" & LORVAVEX.PROCNASA.Funciones.sqlEscape(.Caption) & "'," & CInt(.ControlType) & "," & CInt( _
                             .CoordX).ToString() & "," & CInt(.CoordY).ToString() & "," & .TemplateId & "," & CInt(.PageIndex).ToString() & "," _
                              & CInt(.Height).ToString() & "," & CInt(.Width).ToString() & "," & CInt(.SourceType).ToString() & "," & .SourceId & "," & .TabIndex & "); SET @LastInsertedId = @@IDENTITY; "
                                ' With Relations Nothing or empty, only the header row is
                                ' inserted. Nothing entries inside the list are skipped.
                                If Not .Relations Is Nothing Then
                                    If .Relations.Count > 0 Then
                                        For Each Relation As EntityObjects.InternalBooks.CLS_ComplementaryTemplateControlRelationInfo In .Relations
                                            If Not Relation Is Nothing Then
                                                With Relation
                                                    ' Each relation row points to its parent through
                                                    ' @LastInsertedId, so the header and detail inserts
                                                    ' need no round trip between them.
                                                    Querystring = Querystring & " Insert INTO " & Creator & " (CompControlId,CreatedOn,LoggedOn,BookSourceField,TargetPrompt)  Values (@LastInsertedId,GETDATE(),'" _
                                                    & Initials & "','" & LORVAVEX.PROCNASA.Funciones.sqlEscape(.BookSourceField) _
                                                    & "','" & LORVAVEX.PROCNASA.Funciones.sqlEscape(.TargetPrompt) & "'); "
                                                End With
                                            End If
                                        Next
                                    End If
                                End If

                                Querystring = Querystring & ";"
                                ' The final SELECT makes the new Id the batch's scalar result,
                                ' which ExecuteScalar returns. For example, if the header row gets
                                ' identity 57, the method returns 57 and every relation row in the
                                ' batch has CompControlId 57.
                                Querystring = Querystring & "SELECT @LastInsertedId"

                                ' When SqlHelper.CHKConnections is Nothing the whole batch is
                                ' wrapped in BEGIN ... END; otherwise it is sent unchanged.
                                If DataAccess.SqlHelper.CHKConnections Is Nothing Then Querystring = "BEGIN " & Querystring & " END;"
                                Dim newId As Integer = DataAccess.SqlHelper.ExecuteScalar(Querystring, Me.ConnectionString)
                                Return newId
                            End With
                        Else
                            Console.WriteLine("No se ha podido obtener los valores del encabezado...")
                            Throw New Exception("El valor del tab destino debe ser diferente de vacio y el valor del srctab no puede empezar con un = ")
                        End If
                    Else
                        Console.WriteLine("No se ha podido obtener los valores del encabezado...")
                        Throw New Exception("El valor del tab destino debe ser diferente de vacio y el valor del srctab no puede empezar con un = ")
                    End If
                Else
                    Console.WriteLine("No se ha podido obtener los valores del encabezado...")
                    Throw New Exception("El valor del tab destino debe ser diferente de vacio y el valor del srctab no puede empezar con un = ")
                End If
            Else
                Console.WriteLine("La cadena de conexión no puede ser una cadena vacia.")
                Throw New Exception("La cadena de conexión no puede ser una cadena vacia")
            End If
        Catch ex As Exception
            Console.WriteLine("Problema al insertar objeto EntityObject, se presento la siguiente excepción: " & ex.Message)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Rewrites every header column of the control identified by Id and replaces its relations in
    ''' one batch: the old detail rows are deleted and the current Relations list is inserted. Table
    ''' names and exceptions follow Insert. The return value is the number of header rows the Update
    ''' changed, so 0 means no control had that Id; the relation delete and inserts still run in
    ''' that case.
    ''' </summary>
    Public Function Update(ComplementaryControlInfo As EntityObjects.InternalBooks.CLS_ComplementaryTemplateControlInfo) As Integer
        Try
            If Not String.IsNullOrEmpty(Me.ConnectionString) Then
                Dim Querystring As String
                Querystring = "Select * From MAESTRA Where Nombre = '" & BookName & "'"
                Dim dt As DataTable = DataAccess.SqlHelper.ExecuteDatatable(Querystring, Me.ConnectionString)
                If Not dt Is Nothing Then
                    If dt.Rows.Count > 0 Then
                        Dim LoggedOn, Creator As String
                        Dim Initials As String = String.Empty
                        LoggedOn = dt.Rows(0)(ReservedField.LoggedOn).ToString.Trim
                        Creator = dt.Rows(0)(ReservedField.Creator).ToString.Trim

                        ' When the logged user  login the Login
                        If [GLOBAL].gUsuario Is Nothing = False Then
                            If [GLOBAL].gUsuario.Login.Trim <> String.Empty Then Initials = [GLOBAL].gUsuario.Iniciales
                        End If
                        If LoggedOn.Trim <> String.Empty AndAlso Creator.Trim <> String.Empty Then
                            With ComplementaryControlInfo
                                ' A negative Id is matched by its absolute value. Math.Abs throws
                                ' OverflowException for Integer.MinValue.
                                Querystring = "DECLARE @Rowsaffected INT; "
                                ' @@ROWCOUNT is copied into @Rowsaffected right after the Update,
                                ' because the Delete and Insert statements that follow would
                                ' overwrite it.
                                Querystring = Querystring & " Update " & LoggedOn & " Set LoggedOn='" & Initials & "',Nombre= '" & LORVAVEX.PROCNASA.Funciones.sqlEscape(.Name) _
                                & "',Titulo='" & LORVAVEX.PROCNASA.Funciones.sqlEscape(.Caption) & "',TipoControl=" & CInt(.ControlType).ToString & ",CoordX=" & CInt(.CoordX).ToString() _
                                & ",CoordY=" & CInt(.CoordY).ToString() & ", InternalBookId=" & .TemplateId & ",PageIndex=" & CInt(.PageIndex).ToString() &
                                ",Altura=" & CInt(.Height).ToString() & ",Ancho=" & CInt(.Width).ToString() & ",SourceType=" & CInt(.SourceType).ToString() & ",TabIndex=" & .TabIndex & ",SourceId = " & .SourceId & " Where Id = " & CInt(Math.Abs(.Id)).ToString() & "; SET @Rowsaffected = @@ROWCOUNT;"
                                ' Delete the old relations
                                Querystring = Querystring & " Delete From " & Creator & " Where CompControlId = " & Math.Abs(.Id) & "; "
                                ' A Nothing or empty Relations list leaves the control with no
                                ' relations, because the Delete above has already run.
                                If Not .Relations Is Nothing Then
                                    If .Relations.Count > 0 Then
                                        For Each Relation As EntityObjects.InternalBooks.CLS_ComplementaryTemplateControlRelationInfo In .Relations
                                            If Not Relation Is Nothing Then
                                                With Relation
                                                    ' Relation rows are written with the signed Id,
                                                    ' while the delete above uses the absolute value.
                                                    Querystring = Querystring & " Insert INTO " & Creator & " (CompControlId,CreatedOn,LoggedOn,BookSourceField,TargetPrompt)  Values (" _
                                                                 & ComplementaryControlInfo.Id & ",GETDATE(),'" & Initials & "','" & LORVAVEX.PROCNASA.Funciones.sqlEscape(.BookSourceField) _
                                                                 & "','" & LORVAVEX.PROCNASA.Funciones.sqlEscape(.TargetPrompt) & "'); "
                                                End With
                                            End If
                                        Next
                                    End If
                                End If
                                ' The batch ends with the number of control rows the Update changed.
                                Querystring = Querystring & " SELECT @Rowsaffected"
                                If DataAccess.SqlHelper.CHKConnections Is Nothing Then Querystring = "BEGIN " & Querystring & " END;"
                                Dim Rowsaffected As Object = DataAccess.SqlHelper.ExecuteScalar(Querystring, Me.ConnectionString)
                                ' CInt converts the scalar. For example, an existing Id yields 1
                                ' and an unknown Id yields 0.
                                Return CInt(Rowsaffected)
                            End With
                        Else
                            Console.WriteLine("No se ha podido obtener los valores del encabezado...")
                            Throw New Exception("El valor del tab destino debe ser diferente de vacio y el valor del srctab no puede empezar con un = ")
                        End If
                    Else
                        Console.WriteLine("No se ha podido obtener los valores del encabezado...")
                        Throw New Exception("El valor del tab destino debe ser diferente de vacio y el valor del srctab no puede empezar con un = ")
                    End If
                Else
                    Console.WriteLine("No se ha podido obtener los valores del encabezado...")
                    Throw New Exception("El valor del tab destino debe ser diferente de vacio y el valor del srctab no puede empezar con un = ")
                End If
            Else
                Console.WriteLine("La cadena de conexión no puede ser una cadena vacia.")
                Throw New Exception("La cadena de conexión no puede ser una cadena vacia")
            End If
        Catch ex As Exception
            Console.WriteLine("Error actualizando el control referenciado: " & ex.TargetSite.Name & ". Mensaje: " & ex.Message)
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Searches the header table by example. Each property of Control that differs from a freshly
    ''' constructed entity adds an equality condition, and the conditions are joined with AND, so a
    ''' property left at its constructor value cannot be searched for. Results are ordered by the
    ''' three ReservedField output-text columns. Returns Nothing when the table name is empty or no
    ''' rows match, and throws when Control is Nothing.
    ''' </summary>
    Public Function FindBy(Control As EntityObjects.InternalBooks.CLS_ComplementaryTemplateControlInfo) As List(Of EntityObjects.InternalBooks.CLS_ComplementaryTemplateControlInfo)
        Dim PredicateTextString As String = String.Empty
        Try
            Dim TableName As String = (New DataLayer.CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}).GetHeaderTableName(BookName)

            If Not String.IsNullOrEmpty(TableName) Then
                    If Not Control Is Nothing Then
                        ' Target is only a baseline holding the constructor's values; it is never
                        ' queried.
                        Dim Target As New EntityObjects.InternalBooks.CLS_ComplementaryTemplateControlInfo()
                        With Control

                            ' Each block appends " X = value" while the predicate is still empty
                            ' and " AND X = value" after that. For example, a Control whose only
                            ' changed values are CoordX 10 and PageIndex 2 builds " CoordX = 10
                            ' AND  PageIndex = 2".
                            If .ControlType <> Target.ControlType Then
                                If PredicateTextString.Trim = String.Empty Then
                                    PredicateTextString = PredicateTextString & " TipoControl = " & CInt(.ControlType)
                                Else
                                    PredicateTextString = PredicateTextString & " AND TipoControl = " & CInt(.ControlType)
                                End If
                            End If
                            If .CoordX <> Target.CoordX Then
                                If PredicateTextString.Trim = String.Empty Then
                                    PredicateTextString = PredicateTextString & " CoordX = " & CInt(.CoordX)
                                Else
                                    PredicateTextString = PredicateTextString & " AND CoordX = " & CInt(.CoordX)
                                End If
                            End If
                            If .CoordY <> Target.CoordY Then
                                If PredicateTextString.Trim = String.Empty Then
                                    PredicateTextString = PredicateTextString & " CoordY = " & CInt(.CoordY)
                                Else
                                    PredicateTextString = PredicateTextString & " AND CoordY = " & CInt(.CoordY)
                                End If
                            End If
                            If Not .Id = Target.Id Then
                                If PredicateTextString.Trim = String.Empty Then
                                    PredicateTextString = PredicateTextString & " Id = " & .Id
                                Else
                                    PredicateTextString = PredicateTextString & " AND Id = " & .Id
                                End If
                            End If
                            ' The comparison ignores case, so a Name that differs from the
                            ' baseline only in letter case adds no condition. The value written is
                            ' trimmed and escaped.
                            If String.Compare(.Name, Target.Name, True) <> 0 Then
                                If PredicateTextString.Trim = String.Empty Then
                                    PredicateTextString = PredicateTextString & " Nombre = '" & LORVAVEX.PROCNASA.Funciones.sqlEscape(.Name.Trim) & "'"
                                Else
                                    PredicateTextString = PredicateTextString & " AND Nombre = '" & LORVAVEX.PROCNASA.Funciones.sqlEscape(.Name.Trim) & "'"
                                End If
                            End If


                            ' Unlike Name, Caption is written without trimming, so trailing spaces
                            ' become part of the match.
                            If String.Compare(.Caption, Target.Caption, True) <> 0 Then
                                If PredicateTextString.Trim = String.Empty Then
                                    PredicateTextString = PredicateTextString & " Titulo = '" & LORVAVEX.PROCNASA.Funciones.sqlEscape(.Caption) & "'"
                                Else
                                    PredicateTextString = PredicateTextString & " AND Titulo = '" & LORVAVEX.PROCNASA.Funciones.sqlEscape(.Caption) & "'"
                                End If
                            End If

                            If .PageIndex <> Target.PageIndex Then
                                If PredicateTextString.Trim = String.Empty Then
                                    PredicateTextString = PredicateTextString & " PageIndex = " & CInt(.PageIndex)
                                Else
                                    PredicateTextString = PredicateTextString & " AND  PageIndex = " & CInt(.PageIndex)
                                End If
                            End If
                            If .TemplateId <> Target.TemplateId Then
                                If PredicateTextString.Trim = String.Empty Then
                                    PredicateTextString = PredicateTextString & " InternalBookId = " & CInt(.TemplateId)
                                Else
                                    PredicateTextString = PredicateTextString & " AND  InternalBookId = " & CInt(.TemplateId)
                                End If
                            End If
                            If .Height <> Target.Height Then
                                If PredicateTextString.Trim = String.Empty Then
                                    PredicateTextString = PredicateTextString & " Altura = " & CInt(.Height)
                                Else
                                    PredicateTextString = PredicateTextString & " AND Altura = " & CInt(.Height)
                                End If
                            End If
                            If .Width <> Target.Width Then
                                If PredicateTextString.Trim = String.Empty Then
                                    PredicateTextString = PredicateTextString & " Ancho = " & CInt(.Width)
                                Else
                                    PredicateTextString = PredicateTextString & " AND Ancho = " & CInt(.Width)
                                End If
                            End If
                            If CInt(.SourceType) <> CInt(Target.SourceType) Then
                                If PredicateTextString.Trim = String.Empty Then
                                    PredicateTextString = PredicateTextString & " SourceType = " & CInt(.SourceType)
                                Else
                                    PredicateTextString = PredicateTextString & " AND SourceType = " & CInt(.SourceType)
                                End If
                            End If

                            If CInt(.SourceId) <> CInt(Target.SourceId) Then
                                If PredicateTextString.Trim = String.Empty Then
                                    PredicateTextString = PredicateTextString & " SourceId = " & CInt(.SourceId)
                                Else
                                    PredicateTextString = PredicateTextString & " AND SourceId = " & CInt(.SourceId)
                                End If
                            End If
                            If CInt(.TabIndex) <> CInt(Target.TabIndex) Then
                                If PredicateTextString.Trim = String.Empty Then
                                    PredicateTextString = PredicateTextString & " TabIndex = " & CInt(.TabIndex)
                                Else
                                    PredicateTextString = PredicateTextString & " AND TabIndex = " & CInt(.TabIndex)
                                End If
                            End If

                        End With

                        ' With no condition the query returns every row of the table, only sorted.
                        If Not PredicateTextString.Trim = String.Empty Then
                            PredicateTextString = " Where " & PredicateTextString &
                                " Order By " & ReservedField.ShortOutputText & ", " & ReservedField.SecondaryShortOutputText & ", " & ReservedField.ThirdShortOutputText
                        Else
                            PredicateTextString = " Order By " & ReservedField.ShortOutputText & ", " & ReservedField.SecondaryShortOutputText & ", " & ReservedField.ThirdShortOutputText
                        End If
                        ' With the example above, the query is SELECT * FROM, then the table name,
                        ' then " Where  CoordX = 10 AND  PageIndex = 2 Order By" followed by the
                        ' three sort columns.
                        Dim ds As DataTable = DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0}{1}", TableName, PredicateTextString), Me.ConnectionString)

                        If Not ds Is Nothing Then
                            If ds.Rows.Count > 0 Then
                                Dim ControlList As New List(Of EntityObjects.InternalBooks.CLS_ComplementaryTemplateControlInfo)
                                For Each ListItem As DataRow In ds.Rows
                                    ' Rows with a NULL Id are skipped, so the list may be shorter
                                    ' than the row count. If every row is skipped, an empty list
                                    ' is returned rather than Nothing.
                                    If Not IsDBNull(ListItem("Id")) Then ControlList.Add(GetEntityObject(ListItem))
                                Next
                                Return ControlList
                            End If
                        End If
                    Else
                        Throw New Exception("El objeto target no puede ser nulo")
                    End If
            End If
        Catch ex As Exception
            ' The console message names the method where the exception arose, through TargetSite,
            ' before the exception is rethrown.
            Console.WriteLine("Error actualizando el control referenciado: " & ex.TargetSite.Name & ". Mensaje: " & ex.Message)
            Throw ex
        End Try
    End Function

End Class
End Namespace
