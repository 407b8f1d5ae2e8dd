Imports LORVAVEX.PROCNASA
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects

Namespace eBook.DataLayer
''' <summary>
''' CLS_HELP reads the table described by a CLS_TabEstInfo. It takes a table name, up to six column
''' names (Field1 to Field6) and an Id from that info, joins them into SELECT text and runs it
''' through DataAccess.SqlHelper. Some methods use the inherited ConnectionString and others use
''' [GLOBAL].CONFIG.SystemConnectionString, so the two may reach different databases.
''' </summary>
Public Class CLS_HELP
    Inherits CLS_TAB_EST

#Region "PARAMETROS DE BUSQUEDA UNICO REGISTRO"
    ''' <summary>
    ''' Passes the integer id straight to the inherited GetTab_Est and returns what it builds.
    ''' </summary>
    Public Function GetHelp(ByVal Id As Integer) As CLS_TabEstInfo
        Return GetTab_Est(Id)
    End Function

    ''' <summary>
    ''' Passes the name to the inherited GetTab_Est_ and returns its integer result unchanged.
    ''' </summary>
    Public Function GetHelpId(ByVal HelpName As String) As Integer
        Return GetTab_Est_(HelpName)
    End Function

    ''' <summary>
    ''' Returns True when sOption occurs as a value of the Field1 column in Help.TableName, narrowed
    ''' by the template filter linked to Help, if there is one. A Nothing Help throws before any
    ''' query runs.
    ''' </summary>
    Public Function ChkifExistsinHelp(ByVal Help As CLS_TabEstInfo, ByVal sOption As String) As Boolean
        If Help Is Nothing Then Throw New Exception("Ninguna opción de Estructura Contable ha sido seleccionada")
        With Help
            Dim sFilter As String = String.Empty
            ' A FilterId of zero or below leaves sFilter empty, so only the Field1 match decides
            ' the result.
            If Help IsNot Nothing AndAlso Help.FilterId > 0 Then
                ' The filter text comes from the CLS_TemplateFilters built from FilterId. It is
                ' appended raw after " AND ", so it must be a complete boolean SQL condition.
                Dim obj As New InternalBooks.CLS_TemplateFilters(Help.FilterId)
                If obj IsNot Nothing Then
                    sFilter = obj.FilterSelection
                End If
            End If
            ' For example, Field1 "CODE", TableName "T", sOption "A1" and filter "X=1" give Select
            ' CASE WHEN (EXISTS(SELECT CODE FROM T WHERE CODE='A1' AND X=1)) THEN 1 ELSE 0 END.
            ' Only sOption passes through Funciones.sqlEscape; the column, table and filter text
            ' go in as stored.
            Dim exists As Integer = DataAccess.SqlHelper.ExecuteScalar(String.Concat("Select CASE WHEN (EXISTS(SELECT " & .Field1 & " FROM " & .TableName & " WHERE " & .Field1 & "='" & Funciones.sqlEscape(sOption) & "'" &
                                                      IIf(sFilter.Trim <> String.Empty, " AND " & sFilter, String.Empty),
                                                      ")) THEN 1 ELSE 0 END"), [GLOBAL].CONFIG.SystemConnectionString)
            ' The scalar is 1 or 0 by the CASE expression, and only 1 maps to True.
            If exists = 1 Then
                Return True
            Else
                Return False
            End If
        End With
    End Function

    ''' <summary>
    ''' Returns the rows of HelpInfo.TableName whose ID_TAB_EST equals HelpInfo.Id, ordered by
    ''' Field1 ascending. They hold the configured columns plus ID_TAB_EST. A non-empty sFilter is
    ''' placed right after the table name, so it must carry its own WHERE keyword, for example
    ''' "WHERE B=2".
    ''' </summary>
    Public Function GetHelpTable(ByVal HelpInfo As CLS_TabEstInfo, ByVal sFilter As String) As Data.DataTable
        Dim sAttachedFields As String
        Dim dt_File As Data.DataTable = Nothing
        Try
            If HelpInfo IsNot Nothing Then
                With HelpInfo
                    sAttachedFields = String.Empty
                    ' Each non-empty FieldN is added in order 1 to 6, with a comma only before the
                    ' second and later names, so skipped fields leave no gaps. For example, Field1
                    ' "A", an empty Field2 and Field3 "C" give "A,C".
                    If Not String.IsNullOrEmpty(.Field1) Then
                        sAttachedFields = String.Concat(sAttachedFields, IIf(sAttachedFields.Trim = String.Empty, .Field1, "," & .Field1))
                    End If
                    If Not String.IsNullOrEmpty(.Field2) Then
                        sAttachedFields = String.Concat(sAttachedFields, IIf(sAttachedFields.Trim = String.Empty, .Field2, "," & .Field2))
                    End If
                    If Not String.IsNullOrEmpty(.Field3) Then
                        sAttachedFields = String.Concat(sAttachedFields, IIf(sAttachedFields.Trim = String.Empty, .Field3, "," & .Field3))
                    End If
                    If Not String.IsNullOrEmpty(.Field4) Then
                        sAttachedFields = String.Concat(sAttachedFields, IIf(sAttachedFields.Trim = String.Empty, .Field4, "," & .Field4))
                    End If
                    If Not String.IsNullOrEmpty(.Field5) Then
                        sAttachedFields = String.Concat(sAttachedFields, IIf(sAttachedFields.Trim = String.Empty, .Field5, "," & .Field5))
                    End If
                    If Not String.IsNullOrEmpty(.Field6) Then
                        sAttachedFields = String.Concat(sAttachedFields, IIf(sAttachedFields.Trim = String.Empty, .Field6, "," & .Field6))
                    End If
                    ' The test is a case-insensitive substring search, so ID_TAB_EST is prepended
                    ' only when no part of the list already contains that text. For example, "A,C"
                    ' becomes "ID_TAB_EST,A,C". This guarantees the key column is in the result.
                    If InStr(sAttachedFields.Trim.ToUpper, "ID_TAB_EST") <= 0 Then
                        sAttachedFields = String.Format("ID_TAB_EST,{0}", sAttachedFields)
                    End If
                    If sAttachedFields.Trim <> String.Empty Then
                        ' A caller filter gets " AND " appended; with no filter, " WHERE " opens
                        ' the clause. Either way, the text that follows is the ID_TAB_EST
                        ' condition.
                        If sFilter IsNot Nothing AndAlso sFilter.Trim <> String.Empty Then
                            sFilter = sFilter & " AND "
                        Else
                            sFilter = " WHERE "
                        End If
                        ' For example, columns "ID_TAB_EST,A,C", TableName "T", no filter, Field1
                        ' "A" and Id 5 give Select ID_TAB_EST,A,C From T  WHERE ID_TAB_EST = 5
                        ' ORDER BY A ASC. Only the column list is upper-cased; the table name and
                        ' the sort column keep their case.
                        dt_File = DataAccess.SqlHelper.ExecuteDatatable(String.Format("Select {0} From {1} {2}ID_TAB_EST = {4} ORDER BY {3} ASC", sAttachedFields.Trim.ToUpper, .TableName, sFilter, .Field1, .Id), ConnectionString)
                    Else
                        Exit Function
                    End If
                End With
            Else
                ' This throw happens inside the Try, so the caller receives it rewrapped with the
                ' "GetHelpTable => " prefix.
                Throw New System.Exception("No se pudo establecer conexión con la Estructura Contable seleccionada.")
            End If
        Catch ex As Exception
            ' Every failure, including the Nothing case above, is written to the console and
            ' rethrown as a plain Exception. Only the message text carries over; the new exception
            ' has no inner exception, and the original type is lost.
            Dim rethrow As String = String.Format("GetHelpTable => {0}", ex.Message)
            Console.WriteLine(rethrow)
            Throw New System.Exception(rethrow)
        End Try
        Return dt_File
    End Function

    ''' <summary>
    ''' Counts the non-null Field1 values in rows whose ID_TAB_EST equals HelpInfo.Id, using the
    ''' same sFilter rule as GetHelpTable. When Field1 is empty no Return runs, so the function
    ''' yields the Integer default of 0.
    ''' </summary>
    Public Function GetHelpTableLength(ByVal HelpInfo As CLS_TabEstInfo, ByVal sFilter As String) As Integer
        If HelpInfo IsNot Nothing Then
            With HelpInfo
                Dim sAttachedFields As String
                If Not String.IsNullOrEmpty(.Field1) Then
                    sAttachedFields = String.Empty
                    ' Field1 is wrapped in square brackets here, unlike in the other methods, so a
                    ' column name containing spaces still parses in this count.
                    sAttachedFields = String.Concat(sAttachedFields, IIf(sAttachedFields.Trim = String.Empty, "count([" & .Field1 & "]) as RecordCount", "count([" & .Field1 & "]) as RecordCount"))
                    If sAttachedFields.Trim <> String.Empty Then
                        If sFilter IsNot Nothing AndAlso sFilter.Trim <> String.Empty Then
                            sFilter = sFilter & " AND "
                        Else
                            sFilter = " WHERE "
                        End If
                        Dim Result As Integer = 0
                        ' For example, Field1 "A", TableName "T", sFilter "WHERE B=2" and Id 5
                        ' give Select count([A]) as RecordCount From T WHERE B=2 AND ID_TAB_EST =
                        ' 5.
                        Result = DataAccess.SqlHelper.ExecuteScalar(String.Concat("Select ", sAttachedFields, " From ", .TableName, " ", sFilter, "ID_TAB_EST = ", .Id), ConnectionString)
                        Return Result
                    End If
                End If
            End With
        Else
            Throw New System.Exception("No se pudo establecer conexión con la Estructura Contable seleccionada.")
        End If
    End Function

    ''' <summary>
    ''' Returns every row of TableName with only the configured FieldN columns. It adds no
    ''' ID_TAB_EST column and no Id condition or ordering, so callers can read column names and
    ''' types from it. An empty column list makes Exit Function return Nothing.
    ''' </summary>
    Public Function GetHelpTableSchema(ByVal HelpInfo As CLS_TabEstInfo) As Data.DataTable
        Dim sAttachedFields As String
        Dim dt_File As Data.DataTable = Nothing
        If HelpInfo IsNot Nothing Then
            With HelpInfo
                sAttachedFields = String.Empty
                If Not String.IsNullOrEmpty(.Field1) Then
                    sAttachedFields = String.Concat(sAttachedFields, IIf(sAttachedFields.Trim = String.Empty, .Field1, "," & .Field1))
                End If
                If Not String.IsNullOrEmpty(.Field2) Then
                    sAttachedFields = String.Concat(sAttachedFields, IIf(sAttachedFields.Trim = String.Empty, .Field2, "," & .Field2))
                End If
                If Not String.IsNullOrEmpty(.Field3) Then
                    sAttachedFields = String.Concat(sAttachedFields, IIf(sAttachedFields.Trim = String.Empty, .Field3, "," & .Field3))
                End If
                If Not String.IsNullOrEmpty(.Field4) Then
                    sAttachedFields = String.Concat(sAttachedFields, IIf(sAttachedFields.Trim = String.Empty, .Field4, "," & .Field4))
                End If
                If Not String.IsNullOrEmpty(.Field5) Then
                    sAttachedFields = String.Concat(sAttachedFields, IIf(sAttachedFields.Trim = String.Empty, .Field5, "," & .Field5))
                End If
                If Not String.IsNullOrEmpty(.Field6) Then
                    sAttachedFields = String.Concat(sAttachedFields, IIf(sAttachedFields.Trim = String.Empty, .Field6, "," & .Field6))
                End If
                If sAttachedFields.Trim <> String.Empty Then
                    Dim sFilter As String = ""
                    ' sFilter is empty, so the statement ends with the table name and a trailing
                    ' space.
                    dt_File = DataAccess.SqlHelper.ExecuteDatatable(String.Concat("Select ", sAttachedFields, " From ", .TableName, " ", sFilter), ConnectionString)
                Else
                    Exit Function
                End If
            End With
        Else
            Throw New System.Exception("Ninguna opción de Estructura Contable ha sido seleccionada")
        End If
        Return dt_File
    End Function

    ''' <summary>
    ''' Builds the same column list as GetHelpTableSchema and runs the assembled text against
    ''' SystemConnectionString. A Nothing HelpInfo throws, and an empty column list returns Nothing.
    ''' </summary>
    Public Function GetTop10HelpTable_ORIGINALv1(ByVal HelpInfo As CLS_TabEstInfo) As Data.DataTable
        Dim sAttachedFields As String
        Dim dt_File As Data.DataTable = Nothing
        If HelpInfo IsNot Nothing Then
            With HelpInfo
                sAttachedFields = String.Empty
                If Not String.IsNullOrEmpty(.Field1) Then
                    sAttachedFields = String.Concat(sAttachedFields, IIf(sAttachedFields.Trim = String.Empty, .Field1, "," & .Field1))
                End If
                If Not String.IsNullOrEmpty(.Field2) Then
                    sAttachedFields = String.Concat(sAttachedFields, IIf(sAttachedFields.Trim = String.Empty, .Field2, "," & .Field2))
                End If
                If Not String.IsNullOrEmpty(.Field3) Then
                    sAttachedFields = String.Concat(sAttachedFields, IIf(sAttachedFields.Trim = String.Empty, .Field3, "," & .Field3))
                End If
                If Not String.IsNullOrEmpty(.Field4) Then
                    sAttachedFields = String.Concat(sAttachedFields, IIf(sAttachedFields.Trim = String.Empty, .Field4, "," & .Field4))
                End If
                If Not String.IsNullOrEmpty(.Field5) Then
                    sAttachedFields = String.Concat(sAttachedFields, IIf(sAttachedFields.Trim = String.Empty, .Field5, "," & .Field5))
                End If
                If Not String.IsNullOrEmpty(.Field6) Then
                    sAttachedFields = String.Concat(sAttachedFields, IIf(sAttachedFields.Trim = String.Empty, .Field6, "," & .Field6))
                End If
                If sAttachedFields.Trim <> String.Empty Then
                    Dim sFilter As String = "ORDER BY ASC"
                    dt_File = DataAccess.SqlHelper.ExecuteDatatable(String.Concat("SELECT ", sAttachedFields, " From ", .TableName, " ", sFilter,
                                                                                  " FROM " & .TableName & " ORDER BY " & .Field1), [GLOBAL].CONFIG.SystemConnectionString)
                Else
                    Exit Function
                End If
            End With
        Else
            Throw New System.Exception("No se pudo establecer conexión con la Estructura Contable seleccionada.")
        End If
        Return dt_File
    End Function

    ''' <summary>
    ''' The column list and both error paths match GetHelpTableSchema. The query text joins the
    ''' column list, the table name, the literal sFilter and ORDER BY Field1, and runs against
    ''' SystemConnectionString.
    ''' </summary>
    Public Function GetTop10HelpTable(ByVal HelpInfo As CLS_TabEstInfo) As Data.DataTable
        Dim sAttachedFields As String
        Dim dt_File As Data.DataTable = Nothing
        If HelpInfo IsNot Nothing Then
            With HelpInfo
                sAttachedFields = String.Empty
                If Not String.IsNullOrEmpty(.Field1) Then
                    sAttachedFields = String.Concat(sAttachedFields, IIf(sAttachedFields.Trim = String.Empty, .Field1, "," & .Field1))
                End If
                If Not String.IsNullOrEmpty(.Field2) Then
                    sAttachedFields = String.Concat(sAttachedFields, IIf(sAttachedFields.Trim = String.Empty, .Field2, "," & .Field2))
                End If
                If Not String.IsNullOrEmpty(.Field3) Then
                    sAttachedFields = String.Concat(sAttachedFields, IIf(sAttachedFields.Trim = String.Empty, .Field3, "," & .Field3))
                End If
                If Not String.IsNullOrEmpty(.Field4) Then
                    sAttachedFields = String.Concat(sAttachedFields, IIf(sAttachedFields.Trim = String.Empty, .Field4, "," & .Field4))
                End If
                If Not String.IsNullOrEmpty(.Field5) Then
                    sAttachedFields = String.Concat(sAttachedFields, IIf(sAttachedFields.Trim = String.Empty, .Field5, "," & .Field5))
                End If
                If Not String.IsNullOrEmpty(.Field6) Then
                    sAttachedFields = String.Concat(sAttachedFields, IIf(sAttachedFields.Trim = String.Empty, .Field6, "," & .Field6))
                End If
                If sAttachedFields.Trim <> String.Empty Then
                    Dim sFilter As String = "ORDER BY ASC"
                    dt_File = DataAccess.SqlHelper.ExecuteDatatable(String.Concat("SELECT * FROM (SELECT ", sAttachedFields, " From ", .TableName, " ", sFilter,
                                                                                  " ORDER BY " & .Field1), [GLOBAL].CONFIG.SystemConnectionString)
                Else
                    Exit Function
                End If
            End With
        Else
            Throw New System.Exception("No se pudo establecer conexión con la Estructura Contable seleccionada.")
        End If
        Return dt_File
    End Function

    ''' <summary>
    ''' Lists the MINETRA_TAB_EST rows with no template filter (ID_FILTRO_PLANT is null), sorted by
    ''' NAME. The blank AppendLine calls only add line breaks, which SQL ignores.
    ''' </summary>
    Public Function GetBookRelations() As System.Data.DataTable
        Dim sQuery As New System.Text.StringBuilder("SELECT * FROM MINETRA_TAB_EST ")
        sQuery.AppendLine()
        sQuery.AppendLine("")
        sQuery.AppendLine("WHERE ID_FILTRO_PLANT IS NULL")
        sQuery.AppendLine("")
        sQuery.AppendLine("ORDER BY NAME ASC")
        Return DataAccess.SqlHelper.ExecuteDatatable(sQuery.ToString, [GLOBAL].CONFIG.SystemConnectionString)
    End Function

    ''' <summary>
    ''' MasterBookId is an Integer formatted straight into the text. The UNION removes duplicate
    ''' rows between its two SELECTs.
    ''' </summary>
    Public Function GetBookRelations(ByVal MasterBookId As Integer) As System.Data.DataTable
        Dim sQuery As New System.Text.StringBuilder("SELECT * FROM MINETRA_TAB_EST ")
        sQuery.AppendLine(String.Format("WHERE EXISTS (SELECT * FROM MINETRA_TAB_EST c WHERE c.ID_TAB_DICT = (SELECT ID_TAB_DICT FROM MINETRA_TAB_EST WHERE ID_TAB_EST = {0}))", MasterBookId))
        sQuery.AppendLine("")
        sQuery.AppendLine(String.Format("OR ID_TAB_EST = {0}", MasterBookId))
        sQuery.AppendLine("UNION SELECT *")
        ' AND binds tighter than OR here. The ID_FILTRO_PLANT IS NULL test therefore limits only
        ' the rows linked through MINETRA_TAB_BOOKS.ID_TABLA; their parents, found through
        ' ID_PARENT, are included whatever their own ID_FILTRO_PLANT holds.
        sQuery.AppendLine(String.Format("FROM MINETRA_TAB_EST WHERE ID_TAB_EST IN (SELECT ID_TAB_EST FROM MINETRA_TAB_BOOKS WHERE ID_TABLA = {0}) AND ID_FILTRO_PLANT IS NULL  OR ID_TAB_EST IN  (SELECT ID_PARENT FROM MINETRA_TAB_EST WHERE ID_TAB_EST IN (SELECT ID_TAB_EST FROM MINETRA_TAB_BOOKS WHERE ID_TABLA = {0}) AND ID_FILTRO_PLANT IS NULL)", MasterBookId))
        Return DataAccess.SqlHelper.ExecuteDatatable(sQuery.ToString, [GLOBAL].CONFIG.SystemConnectionString)
    End Function

    ''' <summary>
    ''' Hides the base FindBy. Each property of Help is compared with a freshly built
    ''' CLS_TabEstInfo, and only properties that differ from those defaults become conditions. Text
    ''' comparisons ignore case, and text conditions are prefix LIKE matches. For example,
    ''' Description "Caja" and Id 7 give WHERE (1=1) AND NAME LIKE 'Caja%' AND ID_TAB_EST=7 ORDER BY
    ''' NAME ASC. A value equal to its default cannot be searched for.
    ''' </summary>
    Public Shadows Function FindBy(ByVal Help As CLS_TabEstInfo) As List(Of CLS_TabEstInfo)
        Dim sWhere As String
        Dim oDefHelp As CLS_TabEstInfo
        Dim dt_File As Data.DataTable
        If Help IsNot Nothing Then
            oDefHelp = New CLS_TabEstInfo
            ' (1=1) lets every later condition begin with " AND " whether or not an earlier one
            ' was added.
            sWhere = "WHERE (1=1)"
            With Help
                If .MultipleBookId <> oDefHelp.MultipleBookId Then
                    sWhere = sWhere & " AND ID_MULTITABLA=" & .MultipleBookId
                End If
                If String.Compare(.Field1, oDefHelp.Field1, True) <> 0 Then
                    sWhere = sWhere & " AND Field1 LIKE '" & ModFunciones.sqlEscape(.Field1) & "%'"
                End If
                If String.Compare(.Code, oDefHelp.Code, True) <> 0 Then
                    sWhere = sWhere & " AND ABBREV LIKE '" & ModFunciones.sqlEscape(.Code) & "%'"
                End If
                If String.Compare(.Description, oDefHelp.Description, True) <> 0 Then
                    sWhere = sWhere & " AND NAME LIKE '" & ModFunciones.sqlEscape(.Description) & "%'"
                End If
                If String.Compare(.Header1, oDefHelp.Header1, True) <> 0 Then
                    sWhere = sWhere & " AND HEADER1 LIKE '" & ModFunciones.sqlEscape(.Header1) & "%'"
                End If
                If .Status <> oDefHelp.Status Then
                    ' Status True matches ACTIVO values starting with "Y"; any other non-default
                    ' Status matches "N".
                    sWhere = sWhere & (" AND ACTIVO LIKE '" & IIf(.Status = CLS_TabEstInfo.eStatus.True, "Y", "N") & "%'")
                End If
                If .Id <> oDefHelp.Id Then
                    sWhere = sWhere & " AND ID_TAB_EST=" & .Id
                End If
                If String.Compare(.TableName, oDefHelp.TableName, True) <> 0 Then
                    sWhere = sWhere & " AND TABLE_NAME LIKE '" & ModFunciones.sqlEscape(.TableName) & "%'"
                End If
            End With
            sWhere = " " & sWhere & " ORDER BY NAME ASC"

            ' This query runs on the inherited ConnectionString. Each row becomes an object
            ' through the inherited GetTab_Est(DataRow), and a Nothing or empty table yields an
            ' empty list rather than Nothing.
            dt_File = DataAccess.SqlHelper.ExecuteDatatable("SELECT * FROM MINETRA_TAB_EST" & sWhere, ConnectionString)
            Dim List As New List(Of CLS_TabEstInfo)
            If dt_File IsNot Nothing AndAlso dt_File.Rows.Count > 0 Then
                For Each dr As DataRow In dt_File.Rows
                    List.Add(GetTab_Est(dr))
                Next
            End If
            Return List
        Else
            Throw New System.Exception("Ninguna opción de estructura contable ha sido seleccionada, verifique por favor.")
        End If
    End Function

    Public Function GetSimpleHelpTable() As Data.DataTable
        ' Returns only the id and name of every structure, sorted by NAME descending, unlike the
        ' ascending order used elsewhere in this class.
        Return DataAccess.SqlHelper.ExecuteDatatable("SELECT ID_TAB_EST, NAME FROM MINETRA_TAB_EST ORDER BY NAME DESC", [GLOBAL].CONFIG.SystemConnectionString)
    End Function
#End Region

    ''' <summary>
    ''' Selects every column of HelpInfo.TableName with no Id condition, adding the literal sFilter
    ''' and ORDER BY Field1, against SystemConnectionString. A Nothing HelpInfo throws.
    ''' </summary>
    Public Function GetAllHelpTable(ByVal HelpInfo As CLS_TabEstInfo) As Data.DataTable
        Dim dt_File As Data.DataTable = Nothing
        If HelpInfo IsNot Nothing Then
            With HelpInfo
                Dim sFilter As String = "ORDER BY ASC"
                dt_File = DataAccess.SqlHelper.ExecuteDatatable(String.Concat("SELECT * From ", .TableName, " ", sFilter, " ORDER BY " & .Field1), [GLOBAL].CONFIG.SystemConnectionString)
            End With
        Else
            Throw New System.Exception("No se pudo establecer conexión con la Estructura Contable seleccionada.")
        End If
        Return dt_File
    End Function
End Class

''' <summary>
''' Holds one row of MINETRA_NOTAS, keyed by the TABLA text and the NUM_DOC number. Id maps to
''' ID_NOTAS, TabName to TABLA, Num_Doc to NUM_DOC and Nota to NOTAS.
''' </summary>
Public Class CLS_NOTAS
    Public Property Id As Integer
    ''' <summary>
    ''' Insert, Update and CreateBy read this field directly. It starts as String.Empty, so a note
    ''' whose TabName was never set is written with an empty TABLA.
    ''' </summary>
    Private sTabName As String = String.Empty
    Public Property TabName As String
        Get
            Return sTabName
        End Get
        Set(value As String)
            sTabName = value
        End Set
    End Property
    Public Property Num_Doc As Integer
    Public Property Nota As String

    ''' <summary>
    ''' Builds an empty note to fill in before calling Insert.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Loads the first matching note. When no row matches, the arguments are not copied, so TabName
    ''' stays empty and Num_Doc stays 0; a later Update then targets those values instead of the
    ''' ones passed here.
    ''' </summary>
    Public Sub New(ByVal TabName As String, ByVal Num_doc As Integer)
        Call CreateBy(TabName, Num_doc)
    End Sub

    ''' <summary>
    ''' A failure is written to the console and returns -1 instead of throwing, so callers must
    ''' check for -1. For example, TabName "X", Num_Doc 12 and Nota "abc" give INSERT INTO
    ''' MINETRA_NOTAS (TABLA,NUM_DOC,NOTAS) VALUES ('X',12,'abc').
    ''' </summary>
    Public Function Insert() As Integer
        Dim iResult As Integer
        Try
            iResult = DataAccess.SqlHelper.ExecuteScalar(String.Concat("INSERT INTO MINETRA_NOTAS (TABLA,NUM_DOC,NOTAS) VALUES (",
                                                         "'" & ModFunciones.sqlEscape(sTabName) & "',", Num_Doc & ",'", ModFunciones.sqlEscape(Nota), "')"), [GLOBAL].CONFIG.SystemConnectionString)
            Return iResult
        Catch ex As Exception
            Console.WriteLine("DataLayer.CLS_NOTAS.Insert => " & ex.TargetSite.Name & " -> " & ex.Message)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Rewrites NOTAS on every row matching both TABLA and NUM_DOC; Id plays no part in choosing
    ''' rows. A failure returns -1 after a console message.
    ''' </summary>
    Public Function Update() As Integer
        Dim iResult As Integer
        Try
            iResult = DataAccess.SqlHelper.ExecuteScalar(String.Concat("UPDATE MINETRA_NOTAS SET NOTAS='", ModFunciones.sqlEscape(Nota),
                                                         "' WHERE TABLA='" & ModFunciones.sqlEscape(sTabName), "' AND NUM_DOC=" & Num_Doc, " "), [GLOBAL].CONFIG.SystemConnectionString)
            Return iResult
        Catch ex As Exception
            Console.WriteLine("DataLayer.CLS_NOTAS.Update => " & ex.TargetSite.Name & " -> " & ex.Message)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Only the first returned row is used. TABLA and NOTAS are trimmed, and a null NOTAS becomes
    ''' "" through ToString. NUM_DOC is assigned only when it is not null.
    ''' </summary>
    Private Sub CreateBy(ByVal TabName As String, ByVal Num_doc As Integer)
        Try
            Dim dt_File As Data.DataTable = DataAccess.SqlHelper.ExecuteDatatable("SELECT * FROM MINETRA_NOTAS WHERE TABLA='" & ModFunciones.sqlEscape(TabName) & "' AND NUM_DOC=" & Num_doc, [GLOBAL].CONFIG.SystemConnectionString)
            If dt_File IsNot Nothing AndAlso dt_File.Rows.Count > 0 Then
                Id = dt_File.Rows(0).Item("ID_NOTAS")
                Me.sTabName = dt_File.Rows(0).Item("TABLA").ToString.Trim
                If Not IsDBNull(dt_File.Rows(0).Item("NUM_DOC")) Then Me.Num_Doc = dt_File.Rows(0).Item("NUM_DOC")
                Me.Nota = dt_File.Rows(0).Item("NOTAS").ToString.Trim
            End If
        Catch ex As Exception
            Console.WriteLine("DataLayer.CLS_NOTAS.CreateBy => " & ex.TargetSite.Name & " -> " & ex.Message)
        End Try
    End Sub
End Class
End Namespace
