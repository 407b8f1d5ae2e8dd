' Stores, replaces, deletes and reads file attachments in the FNFIELD_ATTACH table, where each
' attachment is identified by a book id, a section type, a row id and a field name. Insert and
' Update use a parameterised command built through CLS_DATA, while the deletes and reads pass
' formatted SQL text to SqlHelper. Every method uses the shared ConnectionString, which the
' constructor fills from the global configuration when it is available. Every method also catches
' any failure, writes a message to the console and throws a new plain Exception that carries only
' the prefixed message.
Option Explicit On 
Option Strict On

Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports System.Data.SqlClient

Namespace eBook.DataLayer
  Public Class CLS_FileFieldAttachmentDAO

    ''' <summary>
    ''' Read by every method. If the constructor could not fill it, callers must set it before
    ''' calling any method.
    ''' </summary>
    Public Property ConnectionString As String

    ''' <summary>
    ''' Writes to the property's backing field only when the global configuration exists and has a
    ''' non-empty system connection string. Otherwise ConnectionString stays Nothing.
    ''' </summary>
    Public Sub New()

      If (PROCNASA.GLOBAL.CONFIG IsNot Nothing) Then

        If Not (String.IsNullOrEmpty(PROCNASA.GLOBAL.CONFIG.SystemConnectionString)) Then

          _ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString

        End If

      End If

    End Sub

    ''' <summary>
    ''' Returns the identity value of the new row. A Nothing argument throws, and the Catch block
    ''' rewraps that exception like any other failure.
    ''' </summary>
    Public Function Insert(FileFieldInfo As CLS_FileFieldAttachInfo) As Integer

      Try

        If FileFieldInfo IsNot Nothing Then

          ' Each call creates its own data object and opens its own connection, so no connection
          ' state is shared between calls.
          Dim dataDao As CLS_DATA = New CLS_DATA(ConnectionString)

          dataDao.SetConnection_()
          ' The command must be attached to the connection before Open is called through it, and
          ' before ExecuteScalar.
          dataDao.Command.Connection = dataDao.Connection
          dataDao.Command.Connection.Open()

          ' The batch ends with SELECT SCOPE_IDENTITY(), so ExecuteScalar yields the identity
          ' created by this INSERT in this scope. CInt turns that numeric result into an Integer.
          dataDao.Command.CommandText = "INSERT INTO FNFIELD_ATTACH (FFIE_FILE_NAME, FFIE_FILE_SIZE, FFIE_FILE_DATA, " +
                        "FFIE_CONTENT_TYPE, FFIE_BOOK, FFIE_SRCTYP, FFIE_ROW_ID, FFIE_FIELD_NAME, MODIFYING_USER) " +
                        "VALUES (@FFIE_FILE_NAME, @FFIE_FILE_SIZE, @FFIE_FILE_DATA, " +
                        "@FFIE_CONTENT_TYPE, @FFIE_BOOK, @FFIE_SRCTYP, @FFIE_ROW_ID, @FFIE_FIELD_NAME, @MODIFYING_USER) SELECT SCOPE_IDENTITY()"

          ' The declared sizes limit what is sent for variable-length types. For example, user
          ' initials "ABCDEFGH" would reach the server as "ABCDEF" through the size-6
          ' @MODIFYING_USER parameter.
          dataDao.Command.Parameters.Add(New SqlClient.SqlParameter("@FFIE_FILE_NAME", SqlDbType.NVarChar, 255, "FFIE_FILE_NAME"))
          ' The file size travels as a single-precision Real, so very large byte counts may lose
          ' precision.
          dataDao.Command.Parameters.Add(New SqlClient.SqlParameter("@FFIE_FILE_SIZE", SqlDbType.Real, 4, "FFIE_FILE_SIZE"))
          ' Integer.MaxValue as the size lets the whole byte array be sent without a length cap.
          dataDao.Command.Parameters.Add(New SqlClient.SqlParameter("@FFIE_FILE_DATA", SqlDbType.VarBinary, Integer.MaxValue, "FFIE_FILE_DATA"))
          dataDao.Command.Parameters.Add(New SqlClient.SqlParameter("@FFIE_CONTENT_TYPE", SqlDbType.NVarChar, 30, "FFIE_CONTENT_TYPE"))
          dataDao.Command.Parameters.Add(New SqlClient.SqlParameter("@FFIE_BOOK", SqlDbType.Int, 4, "FFIE_BOOK"))
          dataDao.Command.Parameters.Add(New SqlClient.SqlParameter("@FFIE_SRCTYP", SqlDbType.Char, 1, "FFIE_SRCTYP"))
          dataDao.Command.Parameters.Add(New SqlClient.SqlParameter("@FFIE_ROW_ID", SqlDbType.Int, 4, "FFIE_ROW_ID"))
          dataDao.Command.Parameters.Add(New SqlClient.SqlParameter("@FFIE_FIELD_NAME", SqlDbType.NVarChar, 50, "FFIE_FIELD_NAME"))
          dataDao.Command.Parameters.Add(New SqlClient.SqlParameter("@MODIFYING_USER", SqlDbType.NVarChar, 6, "MODIFYING_USER"))

          dataDao.Command.Parameters("@FFIE_FILE_NAME").Value = FileFieldInfo.FileName
          dataDao.Command.Parameters("@FFIE_FILE_SIZE").Value = FileFieldInfo.FileSize
          dataDao.Command.Parameters("@FFIE_FILE_DATA").Value = FileFieldInfo.FileData
          dataDao.Command.Parameters("@FFIE_CONTENT_TYPE").Value = FileFieldInfo.ContentType
          dataDao.Command.Parameters("@FFIE_BOOK").Value = FileFieldInfo.BookId
          dataDao.Command.Parameters("@FFIE_SRCTYP").Value = FileFieldInfo.SectionType
          dataDao.Command.Parameters("@FFIE_ROW_ID").Value = FileFieldInfo.RowId
          dataDao.Command.Parameters("@FFIE_FIELD_NAME").Value = FileFieldInfo.FieldName
          dataDao.Command.Parameters("@MODIFYING_USER").Value = FileFieldInfo.UserInitials

          Return CInt(dataDao.Command.ExecuteScalar)

        Else
          ' This exception is caught just below, so the caller sees it with the "could not be
          ' inserted" prefix.
          Throw New Exception("The input information to insert is not valid.")
        End If

      Catch ex As Exception
        Dim msg As String = String.Format("The input information could not be inserted. {0}", ex.Message)
        Console.WriteLine(msg)
        Throw New Exception(msg)
      End Try

    End Function

    Public Function Update(FileFieldInfo As CLS_FileFieldAttachInfo) As Integer

      Try

        If FileFieldInfo IsNot Nothing Then

          Dim dataDao As CLS_DATA = New CLS_DATA(ConnectionString)

          dataDao.SetConnection_()
          dataDao.Command.Connection = dataDao.Connection
          dataDao.Command.Connection.Open()

          ' The four key columns appear in both SET and WHERE with the same parameters, so they
          ' keep their values. In effect only the file name, size, data, content type and
          ' modifying user are replaced.
          dataDao.Command.CommandText = "UPDATE FNFIELD_ATTACH " +
                        "SET FFIE_FILE_NAME = @FFIE_FILE_NAME, " +
                        "FFIE_FILE_SIZE = @FFIE_FILE_SIZE, FFIE_FILE_DATA = @FFIE_FILE_DATA,  " +
                        "FFIE_CONTENT_TYPE = @FFIE_CONTENT_TYPE, FFIE_BOOK = @FFIE_BOOK, " +
                        "FFIE_SRCTYP = @FFIE_SRCTYP, FFIE_ROW_ID = @FFIE_ROW_ID, " +
                        "FFIE_FIELD_NAME = @FFIE_FIELD_NAME, MODIFYING_USER = @MODIFYING_USER " +
                        "WHERE FFIE_BOOK = @FFIE_BOOK AND FFIE_SRCTYP = @FFIE_SRCTYP AND FFIE_ROW_ID = @FFIE_ROW_ID " +
                        "AND FFIE_FIELD_NAME = @FFIE_FIELD_NAME SELECT @@ROWCOUNT"

          dataDao.Command.Parameters.Add(New SqlClient.SqlParameter("@FFIE_FILE_NAME", SqlDbType.NVarChar, 255, "FFIE_FILE_NAME"))
          dataDao.Command.Parameters.Add(New SqlClient.SqlParameter("@FFIE_FILE_SIZE", SqlDbType.Real, 4, "FFIE_FILE_SIZE"))
          dataDao.Command.Parameters.Add(New SqlClient.SqlParameter("@FFIE_FILE_DATA", SqlDbType.VarBinary, Integer.MaxValue, "FFIE_FILE_DATA"))
          dataDao.Command.Parameters.Add(New SqlClient.SqlParameter("@FFIE_CONTENT_TYPE", SqlDbType.NVarChar, 30, "FFIE_CONTENT_TYPE"))
          dataDao.Command.Parameters.Add(New SqlClient.SqlParameter("@FFIE_BOOK", SqlDbType.Int, 4, "FFIE_BOOK"))
          dataDao.Command.Parameters.Add(New SqlClient.SqlParameter("@FFIE_SRCTYP", SqlDbType.Char, 1, "FFIE_SRCTYP"))
          dataDao.Command.Parameters.Add(New SqlClient.SqlParameter("@FFIE_ROW_ID", SqlDbType.Int, 4, "FFIE_ROW_ID"))
          dataDao.Command.Parameters.Add(New SqlClient.SqlParameter("@FFIE_FIELD_NAME", SqlDbType.NVarChar, 50, "FFIE_FIELD_NAME"))
          dataDao.Command.Parameters.Add(New SqlClient.SqlParameter("@MODIFYING_USER", SqlDbType.NVarChar, 6, "MODIFYING_USER"))

          dataDao.Command.Parameters("@FFIE_FILE_NAME").Value = FileFieldInfo.FileName
          dataDao.Command.Parameters("@FFIE_FILE_SIZE").Value = FileFieldInfo.FileSize
          dataDao.Command.Parameters("@FFIE_FILE_DATA").Value = FileFieldInfo.FileData
          dataDao.Command.Parameters("@FFIE_CONTENT_TYPE").Value = FileFieldInfo.ContentType
          dataDao.Command.Parameters("@FFIE_BOOK").Value = FileFieldInfo.BookId
          dataDao.Command.Parameters("@FFIE_SRCTYP").Value = FileFieldInfo.SectionType
          dataDao.Command.Parameters("@FFIE_ROW_ID").Value = FileFieldInfo.RowId
          dataDao.Command.Parameters("@FFIE_FIELD_NAME").Value = FileFieldInfo.FieldName
          dataDao.Command.Parameters("@MODIFYING_USER").Value = FileFieldInfo.UserInitials

          ' If more than one row shares the four key values, all of them are overwritten and the
          ' count reflects that.
          Return CInt(dataDao.Command.ExecuteScalar)

        Else
          Throw New Exception("The input information to insert is not valid.")
        End If

      Catch ex As Exception
        Dim msg As String = String.Format("The FNFIELD_ATTACH information could not be updated. {0}", ex.Message)
        Console.WriteLine(msg)
        Throw New Exception(msg)
      End Try

    End Function

    Public Function Delete(Id As Integer) As Integer

      Try

        ' Id is an Integer, so the formatted text can only hold digits and an optional sign.
        Dim i As Integer = CInt(SqlHelper.ExecuteScalar(String.Format("DELETE FROM FNFIELD_ATTACH WHERE FFIE_INDEX_ID = {0} SELECT @@ROWCOUNT", Id),
                                      ConnectionString))
        Return i

      Catch ex As Exception
        Dim msg As String = String.Format("The FNFIELD_ATTACH information could not be deleted. {0}", ex.Message)
        Console.WriteLine(msg)
        Throw New Exception(msg)
      End Try
    End Function

    ''' <summary>
    ''' Deletes every row matching all four key values and returns how many were removed.
    ''' </summary>
    Public Function Delete(BookId As Integer, SectionType As String, RowId As Integer, FieldName As String) As Integer

      Try

        ' Doubling single quotes keeps text values inside their SQL literals. For example, a field
        ' name O'Brien becomes 'O''Brien' in the statement.
        Dim i As Integer = CInt(SqlHelper.ExecuteScalar(String.Format("DELETE FROM FNFIELD_ATTACH WHERE FFIE_BOOK = {0} AND FFIE_SRCTYP = '{1}' AND FFIE_ROW_ID = {2} AND FFIE_FIELD_NAME = '{3}' SELECT @@ROWCOUNT",
                                                                              BookId, Replace(SectionType, "'", "''"), RowId, Replace(FieldName, "'", "''")),
                                      ConnectionString))
        Return i

      Catch ex As Exception
        Dim msg As String = String.Format("The FNFIELD_ATTACH information could not be deleted. {0}", ex.Message)
        Console.WriteLine(msg)
        Throw New Exception(msg)
      End Try

    End Function

    ''' <summary>
    ''' Returns the trimmed file name of the first matching row, or String.Empty when no row
    ''' matches.
    ''' </summary>
    Public Function GetFileName(BookId As Integer, SectionType As String, RowId As Integer, FieldName As String) As String

      Dim result As String = String.Empty
      Dim data As DataTable

      Try

        data = SqlHelper.ExecuteDatatable(String.Format("SELECT FFIE_FILE_NAME FROM FNFIELD_ATTACH WHERE FFIE_BOOK = {0} AND FFIE_SRCTYP = '{1}' AND FFIE_ROW_ID = {2} AND FFIE_FIELD_NAME = '{3}'",
                                      BookId, Replace(SectionType, "'", "''"), RowId, Replace(FieldName, "'", "''")),
                                      ConnectionString)

        If (data IsNot Nothing) Then

          If (data.Rows.Count > 0) Then

            ' Only the first row is read, even if several rows share the key. Trim removes
            ' surrounding blanks, and a DBNull value becomes an empty string through ToString.
            Dim filename As String = data.Rows(0)("FFIE_FILE_NAME").ToString().Trim()
            result = filename

          End If

        Else
          result = String.Empty
        End If

      Catch ex As Exception
        Dim msg As String = String.Format("The FNFIELD_ATTACH information could not be deleted. {0}", ex.Message)
        Console.WriteLine(msg)
        Throw New Exception(msg)
      End Try

      Return result

    End Function

    ''' <summary>
    ''' Returns the stored bytes of the first matching row, or Nothing when no row matches.
    ''' </summary>
    Public Function GetFileData(BookId As Integer, SectionType As String, RowId As Integer, FieldName As String) As Byte()

      Dim result As Byte() = Nothing
      Dim data As DataTable

      Try

        data = SqlHelper.ExecuteDatatable(String.Format("SELECT FFIE_FILE_DATA FROM FNFIELD_ATTACH WHERE FFIE_BOOK = {0} AND FFIE_SRCTYP = '{1}' AND FFIE_ROW_ID = {2} AND FFIE_FIELD_NAME = '{3}'",
                                      BookId, Replace(SectionType, "'", "''"), RowId, Replace(FieldName, "'", "''")),
                                      ConnectionString)

        If (data IsNot Nothing) Then

          If (data.Rows.Count > 0) Then

            ' DirectCast needs an actual Byte array. A DBNull in FFIE_FILE_DATA raises an
            ' InvalidCastException, which the Catch block rewraps and throws.
            Dim filedata As Byte() = DirectCast(data.Rows(0)("FFIE_FILE_DATA"), Byte())
            result = filedata

          End If

        Else
          result = Nothing
        End If

      Catch ex As Exception
        Dim msg As String = String.Format("The FNFIELD_ATTACH information could not be deleted. {0}", ex.Message)
        Console.WriteLine(msg)
        Throw New Exception(msg)
      End Try

      ' Result is only reached without an exception, so a caller receives either bytes, Nothing,
      ' or a thrown Exception.
      Return result

    End Function

  End Class
End Namespace
