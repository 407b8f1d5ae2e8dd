Imports System.Data.SqlClient
Imports System.Text
Imports LORVAVEX.PROCNASA.DataAccess
Namespace eBook.DataLayer.Datasets
''' <summary>
''' Objeto De acceso a datos para incializar los comandos del BookMinetraAdapter. Cree cualquier nuevo comando adicional en esta clase
'''  Creado 28-12-2011
''' </summary>
''' <remarks></remarks>
Public Class CLS_BookDataAdapter

    ''' <summary>
    ''' Inicializa el Comando Insert para la tabla entregada del Dataset con Retorno de parámetro.
    ''' </summary>
    ''' <param name="BaseInsertCommand"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetBookInsertCommand( _
                     ByVal BaseInsertCommand As SqlClient.SqlCommand) As SqlClient.SqlCommand
        ' Builds a new insert command whose text runs the base INSERT, stores the generated
        ' identity in @Id and returns it as a one-row result. The base command must carry a
        ' parameter bound to source column ID and named @Id. Otherwise the appended SET refers to
        ' an undeclared variable and the command fails when executed.
        Try
            With BaseInsertCommand
                Dim strSQL As New StringBuilder("-- Se Inserta Elemento")
                ' This line break ends the leading SQL comment. Without it the base INSERT text
                ' would sit inside the comment and never run.
                strSQL.AppendLine()
                strSQL.AppendLine(.CommandText)

                ' SCOPE_IDENTITY returns the identity generated in this scope, so identities
                ' created by triggers on other tables do not end up in @Id.
                strSQL.AppendLine("SET @Id = SCOPE_IDENTITY()")
                strSQL.AppendLine("Select @Id As Id")
                ' Parameters are rebuilt, not cloned. Only name, type, size and source column
                ' carry over, so precision, scale, nullability and source version take their
                ' defaults.
                Dim tmp As New SqlClient.SqlCommand

                With tmp
                    .CommandText = strSQL.ToString
                    .CommandTimeout = BaseInsertCommand.CommandTimeout
                    .CommandType = BaseInsertCommand.CommandType
                    .Connection = BaseInsertCommand.Connection
                    ' Both lets the data adapter copy the output parameter and the first returned
                    ' row back into the DataRow, which is how the new identity reaches the
                    ' dataset.
                    .UpdatedRowSource = Data.UpdateRowSource.Both
                    If BaseInsertCommand.Parameters.Count > 0 Then
                        For Each columna As SqlClient.SqlParameter In BaseInsertCommand.Parameters
                            ' Matching on the trimmed, upper-cased source column means ' id ' or
                            ' 'Id' is also treated as the identity column.
                            Select Case columna.SourceColumn.Trim.ToUpper

                                Case "ID" ' Aqui se especifica la columna que debe retornar del insert .-( 
                                    Dim p As New SqlClient.SqlParameter(columna.ParameterName, columna.SqlDbType, columna.Size, columna.SourceColumn)
                                    ' InputOutput sends the row's current Id in and receives the
                                    ' SCOPE_IDENTITY value back.
                                    p.Direction = ParameterDirection.InputOutput
                                    .Parameters.Add(p)
                                Case Else
                                    .Parameters.Add( _
                                       New SqlParameter(columna.ParameterName, _
                                                        columna.SqlDbType, _
                                                        columna.Size, _
                                                        columna.SourceColumn))
                            End Select

                        Next
                    End If
                End With
                Return tmp
            End With
        Catch ex As Exception
            Dim msg As String = String.Format("Error al inicializar el Comando Update para el DataSet de un catálogo" & vbCrLf & _
                 "Error:{0}", ex.Message)

            ' Callers receive a plain Exception carrying only the original message, with no inner
            ' exception attached.
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try


    End Function
    ''' <summary>
    ''' Inicializa el Comando Insert para la tabla entregada del Dataset con Retorno de parámetro, con soporte de transacciones.
    ''' </summary>
    ''' <param name="BaseInsertCommand"></param>
    ''' <param name="Transaction"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetBookInsertCommand( _
                     ByVal BaseInsertCommand As SqlClient.SqlCommand, _
                     ByVal Transaction As CLS_SqlCommandWithTransaction) As SqlClient.SqlCommand
        ' Builds the same command as the overload above, enlisted in the given transaction so the
        ' insert commits or rolls back with the other changes in that transaction.
        Try
            With BaseInsertCommand
                Dim strSQL As New StringBuilder("-- Se Inserta Elemento")
                strSQL.AppendLine()
                strSQL.AppendLine(.CommandText)

                strSQL.AppendLine("SET @Id = SCOPE_IDENTITY()")
                strSQL.AppendLine("Select @Id As Id")
                Dim tmp As New SqlClient.SqlCommand
                With tmp
                    .CommandText = strSQL.ToString
                    .CommandTimeout = BaseInsertCommand.CommandTimeout
                    .CommandType = BaseInsertCommand.CommandType
                    ' A Nothing transaction wrapper fails here inside the Try and surfaces as the
                    ' wrapped exception.
                    .Connection = Transaction.Connection
                    .Transaction = Transaction.Transaction

                    .UpdatedRowSource = Data.UpdateRowSource.Both
                    If BaseInsertCommand.Parameters.Count > 0 Then
                        For Each columna As SqlClient.SqlParameter In BaseInsertCommand.Parameters
                            Select Case columna.SourceColumn.Trim.ToUpper

                                Case "ID" ' Aqui se especifica la columna que debe retornar del insert .-( 
                                    Dim p As New SqlClient.SqlParameter(columna.ParameterName, columna.SqlDbType, columna.Size, columna.SourceColumn)
                                    p.Direction = ParameterDirection.InputOutput
                                    .Parameters.Add(p)
                                Case Else
                                    .Parameters.Add( _
                                       New SqlParameter(columna.ParameterName, _
                                                        columna.SqlDbType, _
                                                        columna.Size, _
                                                        columna.SourceColumn))
                            End Select

                        Next
                    End If
                End With
                Return tmp
            End With
        Catch ex As Exception
            Dim msg As String = String.Format("Error al inicializar el Comando Update para el DataSet de un catálogo" & vbCrLf & _
                 "Error:{0}", ex.Message)

            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try


    End Function
    ''' <summary>
    ''' Inicializa el comando Delete usando el comando Delete Básico 
    ''' </summary>
    ''' <param name="TableName">Nombre de la tabla que será Actualizada.</param>
    ''' <param name="BaseDeleteCommand">Comando Delete Básico.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetBookDeleteCommand(ByVal TableName As String, ByVal BaseDeleteCommand As SqlClient.SqlCommand) As SqlClient.SqlCommand
        ' Only the base command's connection is reused. Its text and parameters are replaced by a
        ' delete keyed on the id column alone, so no other column is compared before the row is
        ' deleted.
        Try
            Dim tmp As New SqlCommand
            tmp.CommandText = String.Format("delete from {0} where id =@Original_Id", TableName)
            tmp.Connection = BaseDeleteCommand.Connection
            ' Size 0 does not matter for BigInt, which has a fixed length. The value is taken from
            ' the row's id column.
            tmp.Parameters.Add(New SqlClient.SqlParameter("@Original_Id", _
                                                          Data.SqlDbType.BigInt, _
                                                          0, _
                                                          "id"))

            Return tmp
        Catch ex As Exception
            Dim msg As String = String.Format("Error al inicializar el Comando Delete para el DataSet de un catálogo" & vbCrLf & _
                             "Error:{0}", ex.Message)

            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function
    ''' <summary>
    ''' Inicializa el comando Delete usando el comando Delete Básico y añadiendo información de transacciones.
    ''' </summary>
    ''' <param name="TableName">Nombre de la tabla que será Actualizada.</param>
    ''' <param name="BaseDeleteCommand">Comando Delete Básico.</param>
    ''' <param name="Transaction">Representa la transacción a la que se ajustará el comando Delete</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetBookDeleteCommand(ByVal TableName As String, ByVal BaseDeleteCommand As SqlClient.SqlCommand, ByVal Transaction As CLS_SqlCommandWithTransaction) As SqlClient.SqlCommand
        ' Builds the same delete as the overload above, enlisted in the supplied transaction.
        Try
            Dim tmp As New SqlCommand
            tmp.CommandText = String.Format("delete from {0} where id =@Original_Id", TableName)
            tmp.Connection = Transaction.Connection
            tmp.Transaction = Transaction.Transaction
            tmp.Parameters.Add(New SqlClient.SqlParameter("@Original_Id", Data.SqlDbType.BigInt, 0, "id"))

            Return tmp
        Catch ex As Exception
            Dim msg As String = String.Format("Error al inicializar el Comando Delete para el DataSet de un catálogo" & vbCrLf & _
                             "Error:{0}", ex.Message)

            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function
    ''' <summary>
    ''' Inicializa el comando Update usando el comando Update Básico 
    ''' </summary>
    ''' <param name="BaseUpdateCommand">Comando Update Básico.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetBookUpdateCommand(ByVal BaseUpdateCommand As SqlClient.SqlCommand) As SqlClient.SqlCommand
        Try
            Dim tmp As New SqlCommand
            ' Clone copies text, type and parameters, so changes to the returned command leave the
            ' base command's parameter collection untouched.
            tmp = BaseUpdateCommand.Clone

            Return tmp
        Catch ex As Exception
            Dim msg As String = String.Format("Error al inicializar el Comando Update para el DataSet de un catálogo" & vbCrLf & _
                "Error:{0}", ex.Message)

            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function
    ''' <summary>
    ''' Inicializa el comando Update usando el comando Update Básico con soporte de transacciones.    
    ''' </summary>
    ''' <param name="BaseUpdateCommand">Comando Update Básico.</param>
    ''' <param name="Transaction">Representa la transacción a la que se ajustará el comando Update</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetBookUpdateCommand(ByVal BaseUpdateCommand As SqlClient.SqlCommand, ByVal Transaction As CLS_SqlCommandWithTransaction) As SqlClient.SqlCommand
        Try
            Dim tmp As New SqlCommand
            tmp = BaseUpdateCommand.Clone
            ' Any connection and transaction the clone took over from the base command are
            ' replaced by the supplied ones.
            tmp.Connection = Transaction.Connection
            tmp.Transaction = Transaction.Transaction
            Return tmp
        Catch ex As Exception
            Dim msg As String = String.Format("Error al inicializar el Comando Update para el DataSet de un catálogo" & vbCrLf & _
                                     "Error:{0}", ex.Message)

            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function
End Class
End Namespace
