Namespace eBOOK.DataLayer
Public Class CLS_Book_Document
    ''' <summary>
    ''' Data-access helper created in Inicialize. Schema sets up its DataAdapter, and load_Data,
    ''' Update and ModifyInsertCommand reuse that adapter, so all of them rely on Schema having run
    ''' first.
    ''' </summary>
    Private sqlfunctions As LORVAVEX.PROCNASA.DataAccess.CLS_DATA

    Private TableName As String

    ''' <summary>
    ''' Becomes True after the first header Update rewrites the insert command, so later header
    ''' updates keep the rewritten command instead of wrapping it again.
    ''' </summary>
    Private isSchema_Modified As Boolean = False
    ''' <summary>
    ''' Kept separately because GetCve_Enc runs its query through SqlHelper with this string, not
    ''' through sqlfunctions.
    ''' </summary>
    Private ConectionString As String
    Property dtDocument As DataTable
    ''' <summary>
    ''' Num_Doc stores this value, but nothing in the class reads it; load_Data receives the number
    ''' directly.
    ''' </summary>
    Private _Num_Doc As Integer
    ''' <summary>
    ''' Starts as String.Empty so the Trim in load_Data has a value before any filter is set; empty
    ''' means no extra condition.
    ''' </summary>
    Private _PredefinedFilter As String = String.Empty

    Sub New(TableName As String)
        ' Uses the connection string from the global configuration.
        Call Inicialize(TableName, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
    End Sub

    Sub New(TableName As String, ConnectionString As String)
        Call Inicialize(TableName, ConnectionString)
    End Sub

    ''' <summary>
    ''' The order matters: sqlfunctions and dtDocument must exist before Schema runs, because Schema
    ''' fills the table's columns through the adapter.
    ''' </summary>
    Sub Inicialize(TableName As String, ConnectionString As String)
        Me.ConectionString = ConnectionString
        sqlfunctions = New LORVAVEX.PROCNASA.DataAccess.CLS_DATA(ConnectionString)
        Me.dtDocument = New DataTable(TableName)
        Me.TableName = TableName.Trim()
        Call Schema()
    End Sub

    ''' <summary>
    ''' Manipula el esquema de la tabla 
    ''' </summary>
    Sub Schema()
        Try
            ' A blank table name skips schema loading, which leaves dtDocument with no columns and
            ' the adapter unset.
            If Not Me.TableName Is Nothing AndAlso Not Me.TableName.Trim = String.Empty Then
                sqlfunctions.SetDataAdapter_("select * from " & Me.TableName)
                ' FillSchema adds the result's columns, keys and constraints to dtDocument without
                ' loading any rows.
                sqlfunctions.DataAdapter.FillSchema(Me.dtDocument, SchemaType.Mapped)
                If Not Me.dtDocument Is Nothing Then
                    If Me.dtDocument.Columns.Contains(LORVAVEX.PROCNASA.GLOBAL.CONFIG.ID_DATABASEOBJECT) Then
                        ' Each row created through NewRow gets a fresh Guid in the ID column, so
                        ' new rows are distinct before they are saved.
                        AddHandler Me.dtDocument.TableNewRow, Sub(sender, e) e.Row(LORVAVEX.PROCNASA.GLOBAL.CONFIG.ID_DATABASEOBJECT) = Guid.NewGuid
                    End If
                End If
            End If
        Catch ex As Exception
            Dim sError As String = "Error al manipular nt_documento" & ex.Message
            Console.WriteLine(sError)
            Throw New Exception(sError)
        End Try
    End Sub

    Private Sub load_Data(Numdoc As Integer)
        Try
            If Not Me.TableName Is Nothing AndAlso Not Me.TableName.Trim = String.Empty Then
                If Not Me.dtDocument Is Nothing Then
                    ' Example: with TableName T, Numdoc 42 and filter activo=1, the query is
                    ' "Select * from T where ir_doc_num_Doc=42  And activo=1". Without a filter,
                    ' the last placeholder is empty.
                    sqlfunctions.DataAdapter.SelectCommand.CommandText = String.Format("Select * from {0} where ir_doc_num_Doc={1} {2}", Me.TableName, Numdoc, IIf(Me._PredefinedFilter.Trim <> String.Empty, " And " & Me._PredefinedFilter, String.Empty))
                    ' Clearing first keeps rows of a previously loaded document from mixing with
                    ' the new ones.
                    Me.dtDocument.Clear()
                    sqlfunctions.DataAdapter.Fill(Me.dtDocument)
                    If Not Me.dtDocument Is Nothing AndAlso Me.dtDocument.Columns.Contains(LORVAVEX.PROCNASA.GLOBAL.CONFIG.ID_DATABASEOBJECT) Then
                        ' This default is one Guid fixed at load time. Rows from NewRow still
                        ' receive their own Guid from the handler added in Schema.
                        Me.dtDocument.Columns(LORVAVEX.PROCNASA.GLOBAL.CONFIG.ID_DATABASEOBJECT).DefaultValue = Guid.NewGuid
                    End If

                    ' Marks the loaded rows Unchanged, so the next Update sends only the edits
                    ' made after loading.
                    Me.dtDocument.AcceptChanges()
                End If
            End If
        Catch ex As Exception
            Dim sError As String = "Error al manipular CLS_Book_Document " & ex.Message
            Console.WriteLine(sError)
            Throw New Exception(sError)
        End Try
    End Sub

    ''' <summary>
    ''' Setting the number reloads dtDocument at once, so set PredefinedFilter beforehand; load_Data
    ''' reads the filter at load time.
    ''' </summary>
    WriteOnly Property Num_Doc As Integer
        Set(value As Integer)
            Me._Num_Doc = value
            Call load_Data(value)
        End Set
    End Property
    ''' <summary>
    ''' Establece un filtro predefinido
    ''' </summary>
    Public WriteOnly Property PredefinedFilter As String
        Set(value As String)
            Me._PredefinedFilter = value
        End Set
    End Property
    ''' <summary>
    ''' Actualiza los cambios realizados en dtdocument hacia objeto_base_de_datos
    ''' </summary>
    ''' <param name="isHeader">Si es mandando True, el sistema realizara modificaciones al comando de inserción del Adapter para que obtenga el ide del registro insertado y lo integre al datarow</param>
    ''' <remarks>
    ''' Se agrega manipulacion de identificador del encabezado para poder integrarlo al detalle
    ''' </remarks>
    ''' <history>
    ''' Se agrega manejo para que el identificador de los encabezados pueda traer el alias al codigo
    ''' </history>
    Public Function Update(isHeader As Boolean) As Integer
        ' The result stays 0 on every path; the row count from DataAdapter.Update is not passed
        ' back.
        Update = 0
        Try

            ' An empty table, or one without columns, makes Update do nothing.
            If Not Me.dtDocument Is Nothing AndAlso Me.dtDocument.Columns.Count > 0 AndAlso Me.dtDocument.Rows.Count > 0 Then
                ' Only the first header update rewrites the insert command, so the SCOPE_IDENTITY
                ' assignment is added once.
                If isHeader AndAlso Me.isSchema_Modified = False Then
                    Call ModifyInsertCommand()
                    Me.isSchema_Modified = True
                End If
                sqlfunctions.DataAdapter.Update(Me.dtDocument)
            End If
        Catch ex As Exception
            Dim sError As String = "Error al actualizar nt_documento " & ex.Message
            Console.WriteLine(sError)
            Throw New Exception(sError)
        End Try

    End Function


    ''' <summary>
    ''' Swaps the adapter's insert command for a copy whose SQL also assigns SCOPE_IDENTITY() to the
    ''' codigo_lorvavex parameter. That parameter is made InputOutput so the adapter writes the new
    ''' identity back into the inserted row.
    ''' </summary>
    Public Function ModifyInsertCommand() As Integer
        'Inicializar Variables 
        Dim sCommand As SqlClient.SqlCommand
        Dim spr As SqlClient.SqlParameter
        Dim strParameter_Value_Identificcador As String = String.Empty
        Dim strParameter_Identificcador As String = String.Empty
        ''Obtener PArametros
        Try
            If Not Me.dtDocument Is Nothing AndAlso Me.dtDocument.Columns.Count > 0 AndAlso Me.dtDocument.Rows.Count > 0 Then
                For Each spr In sqlfunctions.DataAdapter.InsertCommand.Parameters 'Se busca en el detalle el campo clave principal de encabezado
                    ' Matching ignores case and surrounding spaces; if several parameters match,
                    ' the last one wins.
                    If spr.SourceColumn.Trim.ToUpper().Equals("IR_DOC_NUM_DOC") Then
                        strParameter_Identificcador = spr.ParameterName
                    ElseIf spr.SourceColumn.Trim.ToUpper().Equals("CODIGO_LORVAVEX") Then
                        strParameter_Value_Identificcador = spr.ParameterName
                    End If
                Next

                ' Both parameters must be found; otherwise the insert command stays as it was.
                If strParameter_Identificcador.Trim() <> String.Empty AndAlso strParameter_Value_Identificcador.Trim() <> String.Empty Then

                    sCommand = sqlfunctions.DataAdapter.InsertCommand
                    ' Example: with parameters @p1 and @p5, the text is "--(@p1,@p5)" as an SQL
                    ' comment line, then the original INSERT, then " SET @p5 = SCOPE_IDENTITY();".
                    Dim CommandText As String = "--(" & strParameter_Identificcador & "," & strParameter_Value_Identificcador & ")" & vbCrLf & sqlfunctions.DataAdapter.InsertCommand.CommandText & " SET " & strParameter_Value_Identificcador & " = SCOPE_IDENTITY();"

                    Dim sCommand_a As New SqlClient.SqlCommand()
                    sCommand_a.CommandText = CommandText
                    sCommand_a.CommandTimeout = sCommand.CommandTimeout
                    sCommand_a.CommandType = sCommand.CommandType
                    sCommand_a.Connection = sCommand.Connection
                    If sCommand.Parameters.Count > 0 Then
                        For Each spr In sCommand.Parameters
                            If spr.SourceColumn.Trim.ToUpper().Equals("CODIGO_LORVAVEX") Then
                                ' The copies keep only the name, type, size and source column of
                                ' the original parameters.
                                sCommand_a.Parameters.Add(New SqlClient.SqlParameter(spr.ParameterName, spr.SqlDbType, spr.Size, spr.SourceColumn))
                                sCommand_a.Parameters(sCommand_a.Parameters.Count - 1).Direction = ParameterDirection.InputOutput
                            Else
                                sCommand_a.Parameters.Add(New SqlClient.SqlParameter(spr.ParameterName, spr.SqlDbType, spr.Size, spr.SourceColumn))
                            End If
                        Next
                    End If
                    ' The new command shares the old command's connection and serves all later
                    ' inserts.
                    sqlfunctions.DataAdapter.InsertCommand = sCommand_a
                    sCommand = Nothing
                End If
            End If
            Return 0
        Catch ex As Exception
            Dim sError As String = "Error al actualizar detalle del documento " & ex.Message
            Console.WriteLine(sError)
            Throw New Exception(sError)
        End Try
    End Function

    ''' <summary>
    ''' Returns doc_id_doc for the document number in the first row. It falls through to 0 when
    ''' there are no rows, the codigo_lorvavex column is missing or the number is null.
    ''' </summary>
    Public Function GetCve_Enc() As Integer
        Try
            If Not Me.dtDocument Is Nothing AndAlso Me.dtDocument.Columns.Contains("codigo_lorvavex") AndAlso Me.dtDocument.Rows.Count > 0 Then
                If Not IsDBNull(Me.dtDocument.Rows(0)("IR_DOC_NUM_DOC")) Then
                    ' Looks up doc_num_doc in this instance's TableName, using the IR_DOC_NUM_DOC
                    ' value from the rows.
                    Return CInt(LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteScalar(String.Format("select doc_id_doc  from {0} where doc_num_doc={1}", Me.TableName, Me.dtDocument.Rows(0)("IR_DOC_NUM_DOC")), ConectionString))
                End If
            End If
        Catch ex As Exception
            Console.WriteLine(String.Format("Error al Obtener Clave del Encabezado {0}", ex.Message))
            Throw New Exception(String.Format("Error al Obtener Clave del Encabezado {0}", ex.Message))
        End Try
    End Function
End Class
End Namespace
