Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.PROCNASA
Imports System.Text

Namespace eBOOK.DataLayer
    Public Class CLS_Bitacora

#Region "Métodos CRUD ( Create, Read, Update, Delete)"

#Region "Read/GetEntityObject"
        ''' <summary>
        ''' Lectura del objeto desde la BD apartir de un Id
        ''' </summary>
        ''' <param name="Id">Llave primaria del objeto de bitácora</param>
        ''' <returns>Objeto de tipo CLS_Bitacora_Info</returns>
        Public Shared Function GetEntityObject(ByVal Id As Integer) As CLS_Bitacora_Info
            ' Only the first matching row is read. A Nothing table or an empty result returns
            ' Nothing rather than raising an error.
            Try
                Dim dataTable As DataTable = SQLDisconectedSchema.ExecuteDatatable(String.Format(p.a(-941416144), Id), CONFIG.SystemConnectionString)
                If Not dataTable Is Nothing AndAlso dataTable.Rows.Count > 0 Then
                    Return GetEntityObject(dataTable.Rows(0))
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                ' Every failure reaches the caller as a plain Exception that carries only the
                ' formatted message; the original exception is not attached.
                Dim exMsg As String = String.Format(p.a(-941416094), ex.Message)
                Console.WriteLine(exMsg)
                Throw New Exception(exMsg)
            End Try
        End Function

        ''' <summary>
        ''' Lectura del objeto desde la BD apartir de una fila de datos
        ''' </summary>
        ''' <param name="Row">Fila que corresponde al query ejecutado tomando en cuenta
        ''' todas las columnas</param>
        ''' <returns>Objeto de tipo CLS_Bitacora_Info</returns>
        Public Shared Function GetEntityObject(ByVal Row As DataRow) As CLS_Bitacora_Info
            Try
                If Not Row Is Nothing Then
                    Dim Bitacora As New CLS_Bitacora_Info

                    With Bitacora

                        ' Columns are copied only when they hold a value. A DBNull leaves the
                        ' property at whatever CLS_Bitacora_Info starts it with.
                        If Not IsDBNull(Row(p.a(-941363383))) Then
                            .Id = CInt(Row(p.a(-941363383)))
                        End If

                        If Not IsDBNull(Row(p.a(-941416102))) Then
                            .LogDate = CDate(Row(p.a(-941416102)))
                        End If

                        If Not IsDBNull(Row(p.a(-941416108))) Then
                            .LogType = CInt(Row(p.a(-941416108)))
                        End If

                        ' Message is read without a DBNull check. DBNull.ToString gives an empty
                        ' string, so a null message becomes an empty one.
                        .Message = Row(p.a(-941416027)).ToString().Trim()

                        If Not IsDBNull(Row(p.a(-941384679))) Then
                            .UserId = CInt(Row(p.a(-941384679)))
                        End If

                    End With

                    Return Bitacora
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Dim exMsg As String = String.Format(p.a(-941416094), ex.Message)
                Console.WriteLine(exMsg)
                Throw New Exception(exMsg)
            End Try
        End Function
#End Region

#Region "Insert"
        ''' <summary>
        ''' Devuelve un String con la instrucción de Insert para el objeto proporcionado
        ''' </summary>
        ''' <param name="Bitacora">Objeto a cargar</param>
        ''' <returns>Script de Insert</returns>
        Public Shared Function GetInsertScript(ByVal Bitacora As CLS_Bitacora_Info) As String
            Dim script As String = String.Empty
            Try
                Dim InsertScript As New StringBuilder
                ' The column list and the value list are appended in two halves and must stay in
                ' the same order: LogDate, Message, LogType, then UserId. Moving a column in one
                ' half but not the other puts values into the wrong columns.
                InsertScript.Append(String.Format(p.a(-941416010), p.a(-941416102), p.a(-941416027), p.a(-941416108)))
                InsertScript.Append(String.Format(p.a(-941415965), p.a(-941384679)))
                ' The date is written with a fixed format string and the message goes through
                ' sqlEscape. LogType and UserId are integers and go in as their digits.
                InsertScript.Append(String.Format(p.a(-941415939), Format(Bitacora.LogDate, p.a(-941359363)), Funciones.sqlEscape(Bitacora.Message), Bitacora.LogType))
                InsertScript.Append(String.Format(p.a(-941415970), Bitacora.UserId))

                script = InsertScript.ToString()
            Catch ex As Exception
                Dim exMsg As String = String.Format(p.a(-941414865), ex.Message)
                Console.WriteLine(exMsg)
                Throw New Exception(exMsg)
            End Try
            Return script
        End Function

        ''' <summary>
        ''' Inserta en base de datos un objeto de bitacora
        ''' </summary>
        ''' <param name="Bitacora">Objeto a insertar</param>
        ''' <returns>Resultado de la ejecución de la inserción, o Excepción en caso de error.</returns>
        Public Shared Function Insert(ByVal Bitacora As CLS_Bitacora_Info) As Integer
            Try
                If Not Bitacora Is Nothing Then
                    ' The insert text is wrapped in a further statement and run through
                    ' ExecuteScalar. The first column of the first row it returns is converted to
                    ' Integer.
                    Return CInt(SQLDisconectedSchema.ExecuteScalar(String.Format(p.a(-941414905), GetInsertScript(Bitacora)), CONFIG.SystemConnectionString))
                Else
                    ' This throw is inside the Try, so the Catch below catches it and rethrows it
                    ' with the same prefix as a database failure.
                    Throw (New Exception(p.a(-941414814)))
                End If
            Catch ex As Exception
                Dim exMsg As String = String.Format(p.a(-941414746), ex.Message)
                Console.WriteLine(exMsg)
                Throw New Exception(exMsg)
            End Try
        End Function
#End Region

#Region "Update"
        ''' <summary>
        ''' Devuelve un String con la instrucción de Update para el objeto proporcionado
        ''' </summary>
        ''' <param name="Bitacora">Objeto a cargar</param>
        ''' <returns>Script de Update</returns>
        Public Shared Function GetUpdateScript(ByVal Bitacora As CLS_Bitacora_Info) As String
            Dim script As String = String.Empty
            Try
                Dim UpdateScript As New StringBuilder
                ' As in the insert, LogDate is written with the same fixed format string, so its
                ' text does not depend on the current culture.
                UpdateScript.Append(String.Format(p.a(-941414777), p.a(-941416102), Format(Bitacora.LogDate, p.a(-941359363))))
                UpdateScript.Append(String.Format(p.a(-941414657), p.a(-941416027), Funciones.sqlEscape(Bitacora.Message)))
                UpdateScript.Append(String.Format(p.a(-941414657), p.a(-941416108), Bitacora.LogType))
                UpdateScript.Append(String.Format(p.a(-941414657), p.a(-941384679), Bitacora.UserId))
                ' The row is chosen by Bitacora.Id, so the object must carry the Id of an existing
                ' entry.
                UpdateScript.Append(String.Format(p.a(-941414717), Bitacora.Id))

                script = UpdateScript.ToString()
            Catch ex As Exception
                Dim exMsg As String = String.Format(p.a(-941414614), ex.Message)
                Console.WriteLine(exMsg)
                Throw New Exception(exMsg)
            End Try
            Return script
        End Function

        ''' <summary>
        ''' Actualiza en base de datos un objeto de bitacora
        ''' </summary>
        ''' <param name="Bitacora">Objeto a actualizar</param>
        ''' <returns>Resultado de la ejecución de la actualización, o Excepción en caso de error.</returns>
        Public Shared Function Update(ByVal Bitacora As CLS_Bitacora_Info) As Integer
            Try
                If Not Bitacora Is Nothing Then
                    Return CInt(SQLDisconectedSchema.ExecuteScalar(String.Format(p.a(-941414654), GetUpdateScript(Bitacora)), CONFIG.SystemConnectionString))
                Else
                    Throw (New Exception(p.a(-941414814)))
                End If
            Catch ex As Exception
                ' Update reports errors with the same message format as Insert.
                Dim exMsg As String = String.Format(p.a(-941414746), ex.Message)
                Console.WriteLine(exMsg)
                Throw New Exception(exMsg)
            End Try
        End Function
#End Region

#End Region

    End Class
End Namespace
