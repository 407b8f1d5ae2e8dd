' Reads and writes the records of the "eAviso" book through SQL run by
' PROCNASA.DataAccess.SqlHelper. Lookups, listings and Delete first ask
' CLS_MAESTRA.GetHeaderTableName for the table behind BookName. Insert and Update instead hand
' BookName and a field list to the Functions helpers. The Id and Titulo lookups and
' VerifyNewAlerts all build entities through the DataRow overload of GetEntityObject, so a column
' change there reaches all three. Every call uses the instance's ConnectionString, which must hold
' a value before the first call.
Imports System.Collections.Generic
Imports System.Data.Common
Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer

Namespace eBOOK.DataLayer.InternalBooks

  Public Class CLS_AlertasConfigDAL

    ''' <summary>
    ''' Key passed to GetHeaderTableName and to the Functions helpers to reach this book's table.
    ''' </summary>
    Public Const BookName As String = "eAviso"

#Region "   Properties  "

    ''' <summary>
    ''' Stays Nothing when the global config is missing or its SystemConnectionString is empty, so
    ''' callers must set it before using any method.
    ''' </summary>
    Public Property ConnectionString As String

#End Region

#Region "   Constructors    "

    Public Sub New()

      ' The config object is checked first because reading SystemConnectionString from a Nothing
      ' config would throw inside the constructor.
      If Not PROCNASA.GLOBAL.CONFIG Is Nothing Then
        If Not String.IsNullOrEmpty(PROCNASA.GLOBAL.CONFIG.SystemConnectionString) Then
          ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString
        End If
      End If

    End Sub

#End Region

#Region "   Methods "

    ''' <summary>
    ''' Returns the record whose ID matches, or Nothing when no row matches.
    ''' </summary>
    Public Function GetEntityObject(ByVal Id As Integer) As EntityObjects.InternalBooks.CLS_AlertasConfigInfo

      Dim HeaderTableName As String

      Dim HeaderTable As DataTable

      Dim Entity As EntityObjects.InternalBooks.CLS_AlertasConfigInfo = Nothing

      Try

        Dim BOOK As New CLS_MAESTRA() With {.ConnectionString = ConnectionString}

        HeaderTableName = BOOK.GetHeaderTableName(BookName)

        If Not String.IsNullOrEmpty(HeaderTableName) Then

          HeaderTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0}  WHERE ID ={1}", HeaderTableName, Id), ConnectionString)

          If Not HeaderTable Is Nothing AndAlso HeaderTable.Rows.Count > 0 Then

            ' Only the first returned row is mapped.
            Entity = GetEntityObject(HeaderTable.Rows(0))

          End If

        Else

          ' This is thrown inside the Try, so the caller receives it rewrapped as "Error:[No se
          ' encontro la tabla asociada a Libro:eAviso]".
          Throw New Exception(String.Format("No se encontro la tabla asociada a Libro:{0}", BookName))

        End If

      Catch ex As Exception

        Dim _Message As String = String.Format("Error:[{0}]", ex.Message)
        Console.WriteLine(_Message)
        ' The new exception carries only the message, not the original type or inner exception. A
        ' failure in the DataRow overload is wrapped twice, giving a message like
        ' "Error:[Error:[No se pudo determinar Fila]]".
        Throw New Exception(_Message)

      End Try

      Return Entity

    End Function

    ''' <summary>
    ''' Lookup by Titulo that returns the first matching record, or Nothing when no row matches.
    ''' </summary>
    Public Function GetEntityObject(ByVal Titulo As String) As EntityObjects.InternalBooks.CLS_AlertasConfigInfo

      Dim HeaderTableName As String

      Dim HeaderTable As DataTable

      Dim Entity As EntityObjects.InternalBooks.CLS_AlertasConfigInfo = Nothing

      Try

        Dim BOOK As New CLS_MAESTRA() With {.ConnectionString = ConnectionString}

        HeaderTableName = BOOK.GetHeaderTableName(BookName)

        If Not String.IsNullOrEmpty(HeaderTableName) Then

          ' A Nothing title is searched as an empty string, and single quotes are doubled, so
          ' O'Brien becomes the literal 'O''Brien'.
          HeaderTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0}  WHERE [{1}] = '{2}'", HeaderTableName, "Titulo", If(Titulo, String.Empty).Replace("'", "''")), ConnectionString)

          If Not HeaderTable Is Nothing AndAlso HeaderTable.Rows.Count > 0 Then

            Entity = GetEntityObject(HeaderTable.Rows(0))

          End If

        Else

          Throw New Exception(String.Format("No se encontro la tabla asociada a Libro:{0}", BookName))

        End If

      Catch ex As Exception

        Dim _Message As String = String.Format("Error:[{0}]", ex.Message)
        Console.WriteLine(_Message)
        Throw New Exception(_Message)

      End Try

      Return Entity

    End Function

    ''' <summary>
    ''' Maps one header row onto a new CLS_AlertasConfigInfo. A Nothing row raises "No se pudo
    ''' determinar Fila".
    ''' </summary>
    Public Function GetEntityObject(ByVal Row As DataRow) As EntityObjects.InternalBooks.CLS_AlertasConfigInfo

      Dim entity As EntityObjects.InternalBooks.CLS_AlertasConfigInfo = Nothing

      Try

        If Not Row Is Nothing Then

          Dim AvisoConfig As New EntityObjects.InternalBooks.CLS_AlertasConfigInfo

          With AvisoConfig

            ' A DBNull column leaves that property at its default value. All six columns must
            ' exist in the row, because a missing one makes the Row(...) lookup throw, and that
            ' error is rewrapped below.
            If Not IsDBNull(Row("Id")) Then
              .Id = Row("Id")
            End If

            If Not IsDBNull(Row("Activo")) Then
              .Activo = Row("Activo")
            End If

            If Not IsDBNull(Row("IdProceso")) Then
              .IdProceso = Row("IdProceso")
            End If

            If Not IsDBNull(Row("Instrucciones")) Then
              .Instrucciones = Row("Instrucciones")
            End If

            If Not IsDBNull(Row("Titulo")) Then
              .Titulo = Row("Titulo")
            End If

            If Not IsDBNull(Row("Valor")) Then
              .Valor = Row("Valor")
            End If

          End With

          entity = AvisoConfig

        Else

          Throw New Exception("No se pudo determinar Fila")

        End If

      Catch ex As Exception

        Dim _Message As String = String.Format("Error:[{0}]", ex.Message)
        Console.WriteLine(_Message)
        Throw New Exception(_Message)

      End Try

      Return entity

    End Function

    ''' <summary>
    ''' Has no Try block, so lookup and query errors reach the caller unwrapped. The scalar ID is
    ''' converted implicitly to Integer.
    ''' </summary>
    Public Function GetId(ByVal titulo As String) As Integer

      Dim headerTableName As String = New CLS_MAESTRA() With {.ConnectionString = ConnectionString}.GetHeaderTableName(BookName)

      If Not String.IsNullOrEmpty(headerTableName) Then

        ' Quotes in the title are escaped the same way as in the Titulo overload of
        ' GetEntityObject.
        Dim result As Integer = PROCNASA.DataAccess.SqlHelper.ExecuteScalar(String.Format("SELECT ID FROM {0} WHERE [{1}]='{2}'", headerTableName, "Titulo", If(titulo, String.Empty).Replace("'", "''")), ConnectionString)

        Return result

      Else

        Throw New Exception(String.Format("No se encontro la tabla asociada a Libro:{0}", BookName))

      End If

    End Function

    ''' <summary>
    ''' Sends every column except Id to Functions.InsertinBook and returns that call's result.
    ''' </summary>
    Public Function Insert(ByVal AvisoConfig As EntityObjects.InternalBooks.CLS_AlertasConfigInfo) As Integer

      Dim newId As Integer

      Try

        If Not AvisoConfig Is Nothing Then

          With AvisoConfig

            'Validaciones

            Dim fields As New List(Of CLS_FieldValues)

            ' True is stored as 1 and False as 0, the encoding that GetActiveAlerts filters on
            ' with Activo=1.
            fields.Add(New CLS_FieldValues("Activo", IIf(.Activo, 1, 0), ModEnums.FieldType.Texto))
            fields.Add(New CLS_FieldValues("IdProceso", .IdProceso, ModEnums.FieldType.Numero))
            fields.Add(New CLS_FieldValues("Instrucciones", .Instrucciones, ModEnums.FieldType.Texto))
            fields.Add(New CLS_FieldValues("Titulo", .Titulo, ModEnums.FieldType.Texto))
            fields.Add(New CLS_FieldValues("Valor", .Valor, ModEnums.FieldType.Texto))

            Dim result As Integer = Functions.InsertinBook(BookName, fields, Nothing, ConnectionString)

            newId = result

          End With

        Else

          Throw New Exception("No se pudo determinar la entidad")

        End If

      Catch ex As Exception

        Dim _Message As String = String.Format("Error:[{0}]", ex.Message)
        Console.WriteLine(_Message)
        Throw New Exception(_Message)

      End Try

      Return newId

    End Function

    Public Function Update(ByVal AvisoConfig As EntityObjects.InternalBooks.CLS_AlertasConfigInfo) As Integer

      Dim newId As Integer

      Try

        If Not AvisoConfig Is Nothing Then

          With AvisoConfig

            'Validaciones

            Dim fields As New List(Of CLS_FieldValues)

            fields.Add(New CLS_FieldValues("Activo", IIf(.Activo, 1, 0), ModEnums.FieldType.Texto))
            ' Id goes into the field list and is also passed to UpdateinBook as a separate
            ' argument.
            fields.Add(New CLS_FieldValues("Id", .Id, ModEnums.FieldType.Numero))
            fields.Add(New CLS_FieldValues("IdProceso", .IdProceso, ModEnums.FieldType.Numero))
            fields.Add(New CLS_FieldValues("Instrucciones", .Instrucciones, ModEnums.FieldType.Texto))
            fields.Add(New CLS_FieldValues("Titulo", .Titulo, ModEnums.FieldType.Texto))
            fields.Add(New CLS_FieldValues("Valor", .Valor, ModEnums.FieldType.Texto))

            Dim result As Integer = Functions.UpdateinBook(BookName, fields, Nothing, .Id, ConnectionString)

            ' Holds UpdateinBook's return value, not an ID created by this call.
            newId = result

          End With

        Else

          Throw New Exception("No se pudo determinar la entidad")

        End If

      Catch ex As Exception

        Dim _Message As String = String.Format("Error:[{0}]", ex.Message)
        Console.WriteLine(_Message)
        Throw New Exception(_Message)

      End Try

      Return newId

    End Function

    Public Function Delete(ByVal AvisoId As Integer) As Integer

      Dim header As String

      Dim Res As Integer

      Dim BOOK As New CLS_MAESTRA() With {.ConnectionString = ConnectionString}

      header = BOOK.GetHeaderTableName(BookName)

      ' With no table name, nothing runs and 0 is returned, unlike the other methods, which throw.
      ' The delete uses ConnectionString, the same one the table name was resolved with.
      If Not String.IsNullOrEmpty(header) Then

        ' The batch returns @@ROWCOUNT, so Res is 1 when one row had that Id and 0 when none did.
        Res = PROCNASA.DataAccess.SqlHelper.ExecuteScalar(String.Format("DELETE FROM {0} WHERE [{1}] = {2}; SELECT @@ROWCOUNT", header, "Id", AvisoId), ConnectionString)

      End If

      Return Res

    End Function

    ''' <summary>
    ''' Lists Id, Titulo and Valor for every row of the book table. Errors from the lookup or the
    ''' query are not wrapped.
    ''' </summary>
    Public Function GetSimpleHelpTable() As DataTable

      Dim header As String

      Dim HeaderTable As DataTable

      header = New CLS_MAESTRA() With {.ConnectionString = ConnectionString}.GetHeaderTableName(BookName)

      HeaderTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT {0}
                                  ,{1}
                                  ,{2}
                                  FROM {3}",
                                  "Id",
                                  "Titulo",
                                  "Valor",
                                  header), ConnectionString)

      Return HeaderTable

    End Function

    Public Function GetActiveAlerts() As DataTable

      Dim header As String

      Dim HeaderTable As DataTable

      header = New CLS_MAESTRA() With {.ConnectionString = ConnectionString}.GetHeaderTableName(BookName)

      ' Uses the same three columns as GetSimpleHelpTable, restricted to rows whose Activo was
      ' stored as 1.
      HeaderTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT {0}
                                  ,{1}
                                  ,{2}
                                  FROM {3}
                                  WHERE Activo=1",
                                  "Id",
                                  "Titulo",
                                  "Valor",
                                  header), ConnectionString)

      Return HeaderTable

    End Function

    ''' <summary>
    ''' Maps every row of the table, active or not, into entities through the DataRow overload.
    ''' </summary>
    Public Function VerifyNewAlerts() As List(Of EntityObjects.InternalBooks.CLS_AlertasConfigInfo)

      Dim result As List(Of EntityObjects.InternalBooks.CLS_AlertasConfigInfo) = Nothing

      Try

        Dim _Result As New List(Of EntityObjects.InternalBooks.CLS_AlertasConfigInfo)

        Dim Entity As New EntityObjects.InternalBooks.CLS_AlertasConfigInfo

        Dim HeaderTableName = New CLS_MAESTRA() With {.ConnectionString = ConnectionString}.GetHeaderTableName(BookName)

        If Not String.IsNullOrEmpty(HeaderTableName) Then

          Dim HeaderTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0}", HeaderTableName), ConnectionString)

          If Not HeaderTable Is Nothing AndAlso HeaderTable.Rows.Count > 0 Then

            For Each row As DataRow In HeaderTable.Rows

              Entity = GetEntityObject(row)

              _Result.Add(Entity)

            Next

            ' The list is returned only when at least one row was read.
            Return _Result

          End If

        Else

          Throw New Exception(String.Format("No se encontro la tabla asociada a Libro:{0}", BookName))

        End If

      Catch ex As Exception

        ' Unlike the other methods, this keeps the bare message and writes nothing to the console.
        Throw New Exception(ex.Message)

      End Try

      ' Reached only when the query finds no rows, so the result is Nothing rather than an empty
      ' list.
      Return result

    End Function

#End Region

  End Class

End Namespace
