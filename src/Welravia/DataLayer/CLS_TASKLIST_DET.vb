' Reads and writes the rows of the TASKLIST_DET table as CLS_TaskItemInfo objects, building each
' SQL statement as text and running it through SqlHelper with the instance's ConnectionString. A
' row is located by the pair TaskList_id and Item_Order, which GetTaskListItem, Update and Delete
' all use as their key. Rows that are read come back through the DataRow overload of
' GetTaskListItem, so FindBy and the keyed lookup map columns the same way. Every method catches
' any failure, writes a prefixed message to the console and throws a new Exception carrying only
' that message text, so nested calls stack their prefixes.
Imports LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects
Imports System.Data.SqlClient
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess

Namespace Welravia.DataLayer
  Public Class CLS_TASKLIST_DET

    ''' <summary>
    ''' ConnectionString is only filled when CONFIG exists and holds a non-empty Welravia connection
    ''' string; otherwise it stays Nothing and the caller must set the property before calling any
    ''' query method.
    ''' </summary>
    Sub New()
      If Not (CONFIG Is Nothing) Then

        If Not String.IsNullOrEmpty(CONFIG.WelraviaConnectionString) Then
          ConnectionString = CONFIG.WelraviaConnectionString

        End If
      End If
    End Sub

    Public Property ConnectionString As String

    ''' <summary>
    ''' Returns the value SqlHelper.ExecuteNonQuery reports. Numeric fields are concatenated
    ''' unquoted, while the four text fields are passed through Funciones.sqlEscape and wrapped in
    ''' single quotes. Last_Execution is not written, so the new row gets whatever the table
    ''' supplies for it.
    ''' </summary>
    Public Function Insert(ByVal TaskItemInfo As CLS_TaskItemInfo) As Integer
      Try
        If Not TaskItemInfo Is Nothing Then
          With TaskItemInfo
            Dim result As Integer = SqlHelper.ExecuteNonQuery( _
             "INSERT INTO TASKLIST_DET(TaskList_id, Item_id, Item_description, Item_Type_Id " & _
             ", Item_param, Item_Order, Next_Item_Succ, Next_Item_Fail " & _
             ", Enabled_Status, Execution_Status, Input_Variables, Output_Variables)" & _
              " VALUES(" & .TaskListId & _
             "," & .ItemId & _
             ",'" & Funciones.sqlEscape(.ItemDescription) & _
             "', " & .ItemTypeId & _
             ",'" & Funciones.sqlEscape(.ItemParam) & _
             "', " & .ItemOrder & _
             "," & .NextItemSucc & _
             "," & .NextItemFail & _
             "," & .EnabledStatus & _
             "," & .ExecutionStatus & _
             ",'" & Funciones.sqlEscape(.InputVariables) & _
             "','" & Funciones.sqlEscape(.OutputVariables) & "')", _
             ConnectionString)

            Return result
          End With
        End If

        ' Reached only when the argument is Nothing; the throw is caught just below and rethrown
        ' with the "TASKLIST_DET -> Insert ->" prefix.
        Throw New Exception("No es posible ingresar al tasklistdet, ya que es nulo")
      Catch ex As Exception
        Dim msg As String = String.Format("TASKLIST_DET -> Insert -> {0}", ex.Message)
        Console.WriteLine(msg)
        ' The new exception holds only the message text, not the original exception object or its
        ' type.
        Throw New Exception(msg)
      End Try
    End Function

    ''' <summary>
    ''' The WHERE clause reuses placeholders {0} and {5}, so the row is found by this object's own
    ''' TaskListId and ItemOrder. Those two SET columns therefore rewrite the same values, and
    ''' changing ItemOrder targets a different row rather than moving this one.
    ''' </summary>
    Public Function Update(ByVal TaskItem As CLS_TaskItemInfo) As Integer
      Try
        If Not TaskItem Is Nothing Then
          With TaskItem
            Dim result As Integer = SqlHelper.ExecuteNonQuery( _
            String.Format("UPDATE TASKLIST_DET SET TaskList_id={0}, Item_id={1} " & _
            ",Item_description='{2}',Item_Type_Id={3}, Item_param='{4}' " & _
            ", Item_Order={5}, Next_Item_Succ={6}, Next_Item_Fail={7}, Enabled_Status ={8} " & _
            ", Execution_Status={9}, Input_Variables='{10}', Output_Variables='{11}' " & _
            " WHERE TaskList_id = {0} AND Item_Order = {5} ",
             .TaskListId, .ItemId, Funciones.sqlEscape(.ItemDescription), .ItemTypeId, Funciones.sqlEscape(.ItemParam),
             .ItemOrder, .NextItemSucc, .NextItemFail, .EnabledStatus, .ExecutionStatus, _
             Funciones.sqlEscape(.InputVariables), Funciones.sqlEscape(.OutputVariables)), ConnectionString)

            Return result
          End With
        End If
        Throw New Exception("No es posible actualizar el item de tasklist det, ya que es nulo")
      Catch ex As Exception
        Dim msg As String = String.Format("TASKLIST_DET -> UPDATE -> {0}", ex.Message)
        Console.WriteLine(msg)
        Throw New Exception(msg)
      End Try
    End Function

    ''' <summary>
    ''' Removes the single position identified by the list id and order; the count from
    ''' ExecuteNonQuery is returned unchanged.
    ''' </summary>
    Public Function Delete(ByVal TaskListId As Integer, ByVal ItemOrder As Integer) As Integer
      Try
        Dim result As Integer = SqlHelper.ExecuteNonQuery( _
          String.Format("DELETE FROM TASKLIST_DET  WHERE TaskList_id = {0} AND Item_Order = {1} ", TaskListId, ItemOrder), ConnectionString)
        Return result
      Catch ex As Exception
        Dim msg As String = String.Format("TASKLIST_DET -> Delete -> {0} ", ex.Message)
        Console.WriteLine(msg)
        Throw New Exception(msg)
      End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when no row matches. If several rows share the key, only the first returned
    ''' row is mapped, and with no ORDER BY that choice is not fixed by the query.
    ''' </summary>
    Public Function GetTaskListItem(ByVal TaskList_id As Integer, ByVal Item_Order As Integer) As CLS_TaskItemInfo
      Dim Dt As DataTable
      Dim TaskItem As CLS_TaskItemInfo = Nothing
      Try
        Dt = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM TASKLIST_DET WHERE TaskList_id = {0} AND Item_Order = {1} ", TaskList_id, Item_Order), ConnectionString)

        If Not Dt Is Nothing Then
          If Dt.Rows.Count > 0 Then
            ' Any failure inside the row overload arrives here already prefixed, so the final
            ' message reads "TASKLIST_DET -> GetTaskListItem -> TASKLIST_DET -> GetTaskListItem ->
            ' ...".
            Dim t As CLS_TaskItemInfo = GetTaskListItem(Dt.Rows(0))
            TaskItem = t
          End If
        End If
      Catch ex As Exception
        Dim msg As String = String.Format("TASKLIST_DET -> GetTaskListItem -> {0}", ex.Message)
        Console.WriteLine(msg)
        Throw New Exception(msg)
      End Try

      Return TaskItem
    End Function

    ''' <summary>
    ''' Builds one item from a row that must contain every named column, or the DataRow indexer
    ''' throws. A DBNull numeric or date column leaves the new object's default value in place.
    ''' </summary>
    Public Function GetTaskListItem(ByVal Row As DataRow) As CLS_TaskItemInfo
      Try
        If Not Row Is Nothing Then

          Dim TaskItem As New CLS_TaskItemInfo()

          With TaskItem
            If Not IsDBNull(Row("TaskList_id")) Then
              .TaskListId = CInt(Row("TaskList_id"))
            End If
            If Not IsDBNull(Row("Item_id")) Then
              .ItemId = CInt(Row("Item_id"))
            End If

            ' Text columns skip the IsDBNull check because DBNull.ToString yields an empty string;
            ' Trim removes surrounding whitespace, so stored padding never reaches the object.
            .ItemDescription = Row("Item_description").ToString.Trim()

            If Not IsDBNull(Row("Item_Type_Id")) Then
              .ItemTypeId = CInt(Row("Item_Type_Id"))
            End If
            .ItemParam = Row("Item_param").ToString.Trim()

            If Not IsDBNull(Row("Item_Order")) Then
              .ItemOrder = CInt(Row("Item_Order"))
            End If
            If Not IsDBNull(Row("Next_Item_Succ")) Then
              .NextItemSucc = CInt(Row("Next_Item_Succ"))
            End If
            If Not IsDBNull(Row("Next_Item_Fail")) Then
              .NextItemFail = CInt(Row("Next_Item_Fail"))
            End If
            If Not IsDBNull(Row("Enabled_Status")) Then
              .EnabledStatus = CInt(Row("Enabled_Status"))
            End If
            If Not IsDBNull(Row("Execution_Status")) Then
              .ExecutionStatus = CInt(Row("Execution_Status"))
            End If
            If Not IsDBNull(Row("Last_Execution")) Then
              .LastExecution = CDate(Row("Last_Execution"))
            End If
            .InputVariables = Row("Input_Variables").ToString.Trim()

            .OutputVariables = Row("Output_Variables").ToString.Trim()


          End With

          Return TaskItem
        Else
          ' A Nothing row is rejected here and rethrown through the Catch with the method prefix.
          Throw New Exception("La fila no es válida")
        End If
      Catch ex As Exception
        Dim msg As String = String.Format("TASKLIST_DET -> GetTaskListItem -> {0}", ex.Message)
        Console.WriteLine(msg)
        Throw New Exception(msg)
      End Try
    End Function

    ''' <summary>
    ''' Builds a query by example: each field of the argument is compared with the same field of a
    ''' freshly constructed CLS_TaskItemInfo. Only fields that differ from those defaults become
    ''' equality filters. For example, if just EnabledStatus = 1 and TaskListId = 5 differ, the SQL
    ''' is "SELECT * FROM TASKLIST_DET WHERE Enabled_Status = 1 AND TaskList_id= 5". LastExecution
    ''' is never filtered.
    ''' </summary>
    Public Function FindBy(ByVal TaskItem As CLS_TaskItemInfo) As List(Of CLS_TaskItemInfo)
      Try
        If Not TaskItem Is Nothing Then
          Dim TaskItemFilter As New CLS_TaskItemInfo()
          With TaskItemFilter
            Dim filters As String = String.Empty
            If TaskItem.EnabledStatus <> .EnabledStatus Then
              ' The first filter appended gets no AND. This check repeats for each field, so the
              ' order of the blocks decides which condition leads.
              If filters.Trim = String.Empty Then
                filters += String.Format(" Enabled_Status = {0} ", TaskItem.EnabledStatus)
              Else
                filters += String.Format(" AND Enabled_Status = {0} ", TaskItem.EnabledStatus)
              End If
            End If
            ' Text fields use a case-insensitive comparison, so a value differing from the default
            ' only by case adds no filter. A Nothing value that does differ is written into the
            ' filter as an empty string.
            If String.Compare(TaskItem.ItemDescription, .ItemDescription, True) <> 0 Then
              If filters.Trim = String.Empty Then
                filters += String.Format(" Item_description='{0}' ", Funciones.sqlEscape(If(TaskItem.ItemDescription, String.Empty)))
              Else
                filters += String.Format(" AND Item_description='{0}' ", Funciones.sqlEscape(If(TaskItem.ItemDescription, String.Empty)))
              End If
            End If

            If TaskItem.ItemId <> .ItemId Then
              If filters.Trim = String.Empty Then
                filters += " Item_id= " & TaskItem.ItemId
              Else
                filters += " AND Item_id= " & TaskItem.ItemId
              End If
            End If

            If TaskItem.ItemOrder <> .ItemOrder Then
              If filters.Trim = String.Empty Then
                filters += " Item_Order= " & TaskItem.ItemOrder
              Else
                filters += " AND Item_Order= " & TaskItem.ItemOrder
              End If
            End If

            If TaskItem.NextItemFail <> .NextItemFail Then
              If filters.Trim = String.Empty Then
                filters += " Next_Item_Fail= " & TaskItem.NextItemFail
              Else
                filters += " AND Next_Item_Fail= " & TaskItem.NextItemFail
              End If
            End If

            If TaskItem.NextItemSucc <> .NextItemSucc Then
              If filters.Trim = String.Empty Then
                filters += " Next_Item_Succ= " & TaskItem.NextItemSucc
              Else
                filters += " AND Next_Item_Succ= " & TaskItem.NextItemSucc
              End If
            End If

            If TaskItem.ItemTypeId <> .ItemTypeId Then
              If filters.Trim = String.Empty Then
                filters += " Item_Type_Id= " & TaskItem.ItemTypeId
              Else
                filters += " AND Item_Type_Id= " & TaskItem.ItemTypeId
              End If
            End If

            If String.Compare(TaskItem.OutputVariables, .OutputVariables, True) <> 0 Then
              If filters.Trim = String.Empty Then
                filters += String.Format(" Output_Variables='{0}' ", Funciones.sqlEscape(If(TaskItem.OutputVariables, String.Empty)))
              Else
                filters += String.Format(" AND Output_Variables='{0}' ", Funciones.sqlEscape(If(TaskItem.OutputVariables, String.Empty)))
              End If
            End If

            If String.Compare(TaskItem.InputVariables, .InputVariables, True) <> 0 Then
              If filters.Trim = String.Empty Then
                filters += String.Format(" Input_Variables='{0}' ", Funciones.sqlEscape(If(TaskItem.InputVariables, String.Empty)))
              Else
                filters += String.Format(" AND Input_Variables='{0}' ", Funciones.sqlEscape(If(TaskItem.InputVariables, String.Empty)))
              End If
            End If

            If String.Compare(TaskItem.ItemParam, .ItemParam, True) <> 0 Then
              If filters.Trim = String.Empty Then
                filters += String.Format(" Item_param='{0}' ", Funciones.sqlEscape(If(TaskItem.ItemParam, String.Empty)))
              Else
                filters += String.Format(" AND Item_param='{0}' ", Funciones.sqlEscape(If(TaskItem.ItemParam, String.Empty)))
              End If
            End If

            If TaskItem.ExecutionStatus <> .ExecutionStatus Then
              If filters.Trim = String.Empty Then
                filters += " Execution_Status= " & TaskItem.ExecutionStatus
              Else
                filters += " AND Execution_Status= " & TaskItem.ExecutionStatus
              End If
            End If

            ' Because filtering depends on difference from defaults, a field deliberately set to
            ' its default value cannot be used as a criterion.
            If TaskItem.TaskListId <> .TaskListId Then
              If filters.Trim = String.Empty Then
                filters += " TaskList_id= " & TaskItem.TaskListId
              Else
                filters += " AND TaskList_id= " & TaskItem.TaskListId
              End If
            End If


            ' With no differing fields, no WHERE is added and every row of the table is returned.
            If filters.Trim() <> String.Empty Then
              filters = " WHERE " & filters
            End If

            Dim Dt As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM TASKLIST_DET {0} ", filters), ConnectionString)
            If Not Dt Is Nothing Then
              If Dt.Rows.Count > 0 Then
                Dim TaskListCol As New List(Of CLS_TaskItemInfo)
                For Each Row As DataRow In Dt.Rows
                  TaskListCol.Add(GetTaskListItem(Row))
                Next
                ' When the query yields no table or no rows, execution leaves the With block and
                ' the function ends without a Return, so the caller gets Nothing rather than an
                ' empty list.
                Return TaskListCol
              End If
            End If
          End With
        Else
          ' Thrown inside the Try, this message is rethrown with the "TASKLIST_DET -> FindBy ->"
          ' prefix.
          Throw New Exception("El TaskItem no puede ser nulo para poder hacer el filtro")
        End If
      Catch ex As Exception
        Dim msg As String = String.Format("TASKLIST_DET -> FindBy -> {0}", ex.Message)
        Console.WriteLine(msg)
        Throw New Exception(msg)
      End Try
    End Function

    ''' <summary>
    ''' Appends a WHERE on TaskList_id to the statement held in SQL.SQL_TASKLIST_DET_Delete. The
    ''' ExecuteNonQuery result is ignored, so True only means no exception occurred, even when zero
    ''' rows were removed.
    ''' </summary>
    Public Function ClearItems(ByVal TaskListId As Integer) As Boolean
      Try
        SqlHelper.ExecuteNonQuery( _
         String.Format("{0} WHERE TaskList_id = {1}", SQL.SQL_TASKLIST_DET_Delete, TaskListId), _
         ConnectionString)
        Return True
      Catch ex As Exception
        Dim msg As String = String.Format("TASKLIST_DET -> ClearItems -> {0}", ex.Message)
        Console.WriteLine(msg)
        Throw New Exception(msg)
      End Try
    End Function

  End Class


End Namespace
