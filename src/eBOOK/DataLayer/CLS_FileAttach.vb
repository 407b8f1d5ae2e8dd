' Reads and writes rows of the FileAttach table, which holds a file's bytes and metadata keyed by
' Id and also linked to an owner by the ProgramSec and IdSec pair. Each method builds its own SQL
' text and runs it either through SqlHelper or on a connection it opens and closes itself, so no
' connection state is kept between calls. The lookup and search methods turn result rows into
' CLS_FileAttachInfo objects through FillEntity, whose columns depend on whether the caller asked
' for the file bytes. Most methods log failures to the console and rethrow them as a plain
' Exception carrying a Spanish prefix and the original message; Insert rethrows the original
' object and GetSimpleHelpTable does not catch at all. One method writes a PDF blob to a separate
' table instead.
Imports System.Data.SqlClient
Imports System.Globalization
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Namespace eBOOK.DataLayer
''' <summary>
''' Instances hold only a connection string, so one instance can serve many calls in any order.
''' </summary>
Public Class CLS_FileAttach
    ''' <summary>
    ''' Used by every method except SimpleHelpFindBy, and it must be set before any call when the
    ''' global configuration supplies no value.
    ''' </summary>
    Public Property ConnectionString As String
    Public Sub New()
        ' When CONFIG is absent or its string is empty, the property stays Nothing and the caller
        ' has to assign it.
        If [GLOBAL].CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
            ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
        End If
    End Sub
    ''' <summary>
    ''' Returns the new row's identity: the batch ends with SELECT SCOPE_IDENTITY(), which yields
    ''' the Id generated by this INSERT in the current scope, and CInt converts the returned numeric
    ''' value.
    ''' </summary>
    Public Function Insert(ByVal FileAttachInfo As CLS_FileAttachInfo) As Int32
        Dim Cmd As SqlCommand = Nothing
        Dim Code As Int32
        Try
            Cmd = New SqlCommand
            With Cmd
                .CommandType = CommandType.Text
                ' AttachDate is not listed, so a new row gets whatever value the table supplies
                ' for that column.
                .CommandText = "INSERT INTO [FileAttach]([FileName],[FileSize],[FileData],[ContentType],[ProgramSec],[IdSec]) VALUES(@FileName,@FileSize,@FileData,@ContentType,@ProgramSec,@IdSec) SELECT SCOPE_IDENTITY()"
                With .Parameters
                    .Add(New SqlParameter("@FileName", SqlDbType.NVarChar, 255, "FileName"))
                    .Add(New SqlParameter("@FileSize", SqlDbType.Real, 4, "FileSize"))
                    .Add(New SqlParameter("@FileData", SqlDbType.VarBinary, Int32.MaxValue, "FileData"))
                    .Add(New SqlParameter("@ContentType", SqlDbType.NVarChar, 30, "ContentType"))
                    .Add(New SqlParameter("@ProgramSec", SqlDbType.NVarChar, 50, "ProgramSec"))
                    .Add(New SqlParameter("@IdSec", SqlDbType.Int, 4, "IdSec"))
                    .Item("@FileName").Value = FileAttachInfo.FileName
                    ' The size is taken from the byte array's length, not from the object's
                    ' FileSize property, so a 2,048-byte file stores 2048 whatever the caller set;
                    ' FileData must not be Nothing, or .Length throws before anything is sent.
                    .Item("@FileSize").Value = FileAttachInfo.FileData.Length
                    .Item("@FileData").Value = FileAttachInfo.FileData
                    .Item("@ContentType").Value = FileAttachInfo.ContentType
                    .Item("@ProgramSec").Value = FileAttachInfo.ProgramSec
                    .Item("@IdSec").Value = FileAttachInfo.IdSec
                End With
            End With
            Code = CInt(SqlHelper.ExecuteScalar(Cmd, ConnectionString))
        Catch ex As Exception
            Console.WriteLine("Hubo una excepción : " & ex.ToString())
            ' Rethrows the caught exception object itself, so callers see the original exception
            ' type here, unlike the wrapping done by the other methods.
            Throw ex
        Finally
            Cmd.Dispose()
        End Try

        Return Code
    End Function
    Public Function Update(ByVal FileAttachInfo As CLS_FileAttachInfo) As Int32
        Dim Cmd As SqlCommand = Nothing
        Dim Code As Int32
        Try
            Cmd = New SqlCommand
            With Cmd
                .CommandType = CommandType.Text
                ' The Id is placed into the text with String.Format while the other values go
                ' through parameters; AttachDate is not in the SET list, so it keeps its stored
                ' value.
                .CommandText = String.Format("UPDATE [FileAttach] SET [FileName] = @FileName,[FileSize] = @FileSize,[FileData] = @FileData,[ContentType] = @ContentType,[ProgramSec] = @ProgramSec,[IdSec] = @IdSec WHERE [Id] ={0} SELECT @@ROWCOUNT", FileAttachInfo.Id)
                With .Parameters
                    .Add(New SqlParameter("@FileName", SqlDbType.NVarChar, 255, "FileName"))
                    .Add(New SqlParameter("@FileSize", SqlDbType.Real, 4, "FileSize"))
                    .Add(New SqlParameter("@FileData", SqlDbType.VarBinary, Int32.MaxValue, "FileData"))
                    .Add(New SqlParameter("@ContentType", SqlDbType.NVarChar, 30, "ContentType"))
                    .Add(New SqlParameter("@ProgramSec", SqlDbType.NVarChar, 50, "ProgramSec"))
                    .Add(New SqlParameter("@IdSec", SqlDbType.Int, 4, "IdSec"))
                    .Item("@FileName").Value = FileAttachInfo.FileName
                    ' As in Insert, the stored size is recalculated from the new bytes, so
                    ' FileData is required here too.
                    .Item("@FileSize").Value = FileAttachInfo.FileData.Length
                    .Item("@FileData").Value = FileAttachInfo.FileData
                    .Item("@ContentType").Value = FileAttachInfo.ContentType
                    .Item("@ProgramSec").Value = FileAttachInfo.ProgramSec
                    .Item("@IdSec").Value = FileAttachInfo.IdSec
                End With
            End With
            Code = CInt(SqlHelper.ExecuteScalar(Cmd, ConnectionString))
        Catch ex As Exception
            Dim Msg As String = String.Format("Hubo una excepción : {0}", ex.Message)
            Console.WriteLine(Msg)
            ' The new exception keeps only the message, so the original type and inner exception
            ' do not reach the caller.
            Throw New Exception(Msg)
        Finally
            Cmd.Dispose()
        End Try

        Return Code
    End Function
    ''' <summary>
    ''' Opens its own connection instead of using SqlHelper; an Id that matches no row deletes
    ''' nothing and raises no error.
    ''' </summary>
    Public Sub Delete(Id As Integer)
        Dim Cn As SqlConnection = Nothing
        Dim Cmd As SqlCommand = Nothing
        Try
            Cn = New SqlConnection(ConnectionString)
            Cn.Open()
            Cmd = New SqlCommand
            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = "DELETE FROM [FileAttach] WHERE [Id] = " & Id
            Cmd.ExecuteNonQuery()
        Catch ex As Exception
            Dim Msg As String = String.Format("Hubo una excepción : {0}", ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        Finally
            ' This cleanup runs whether the DELETE succeeded or threw, closing the connection
            ' before the command and connection are disposed.
            If Cn IsNot Nothing Then Cn.Close()
            If Cmd IsNot Nothing Then Cmd.Dispose()
            If Cn IsNot Nothing Then Cn.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Finds the attachment belonging to an owner, given by the ProgramSec text and IdSec number,
    ''' and uses the first returned row when several match.
    ''' </summary>
    Public Function GetFileAttach(ByVal ProgramSec As String, ByVal IdSec As Int32, ByVal IncludeFile As Boolean) As CLS_FileAttachInfo
        Try
            ' The {1} slot adds the FileData column only when IncludeFile is True, which keeps the
            ' blob out of metadata-only lookups; FillEntity then checks whether that column
            ' exists. Single quotes in ProgramSec are doubled, as T-SQL requires inside a quoted
            ' literal, so O'Brien becomes O''Brien.
            Dim Dt As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT [Id],[FileName],[FileSize],[AttachDate],[ContentType],[ProgramSec],[IdSec]{1} FROM [FileAttach] WHERE [ProgramSec] = '{2}' AND [IdSec] = {3}", "[FileData]", IIf(IncludeFile, ",[FileData] ", String.Empty), Replace(ProgramSec, "'", "''"), IdSec), ConnectionString)
            If Dt IsNot Nothing Then
                If Dt.Rows.Count > 0 Then
                    Return FillEntity(Dt.Rows(0))
                End If
            End If
            ' With no match, a new object prefilled with the owner keys is returned instead of
            ' Nothing, so the caller gets an instance it can fill in and pass to Insert.
            Dim Fl As New CLS_FileAttachInfo
            With Fl
                .IdSec = IdSec
                .ProgramSec = ProgramSec
            End With
            Return Fl
        Catch ex As Exception
            Dim Msg As String = String.Format("Hubo una excepción : {0}", ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
    End Function
    ''' <summary>
    ''' Unlike the owner-based overload, this one returns Nothing when no row has the given Id.
    ''' </summary>
    Public Function GetFileAttach(ByVal Id As Int32, ByVal IncludeFile As Boolean) As CLS_FileAttachInfo
        Try
            Dim Dt As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT [Id],[FileName],[FileSize],[AttachDate],[ContentType],[ProgramSec],[IdSec]{1} FROM [FileAttach] WHERE [Id] = {2}", "[FileData]", IIf(IncludeFile, ",[FileData] ", String.Empty), Id), ConnectionString)
            If Dt IsNot Nothing Then
                If Dt.Rows.Count > 0 Then
                    Return FillEntity(Dt.Rows(0))
                End If
            End If

            Return Nothing
        Catch ex As Exception
            Dim Msg As String = String.Format("Hubo una excepción : {0}", ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
    End Function
    ''' <summary>
    ''' Copies one result row into a new CLS_FileAttachInfo; a Nothing row yields Nothing.
    ''' </summary>
    Private Function FillEntity(ByVal row As DataRow) As CLS_FileAttachInfo
        Try
            Dim FileAttachInfo As CLS_FileAttachInfo = Nothing
            If row IsNot Nothing Then
                FileAttachInfo = New CLS_FileAttachInfo
                With FileAttachInfo
                    ' Numeric and date columns are assigned only when not DBNull, so a database
                    ' null leaves the property at the value a new object holds rather than failing
                    ' the conversion.
                    If Not IsDBNull(row("Id")) Then
                        .Id = CInt(row("Id"))
                    End If
                    ' Text columns skip the null check because DBNull.ToString returns an empty
                    ' string, which Trim leaves empty.
                    .FileName = row("FileName").ToString.Trim
                    If Not IsDBNull(row("FileSize")) Then
                        ' The size column is stored as a floating value and converted with CInt,
                        ' which rounds; sizes written by Insert and Update are whole byte counts,
                        ' so 2048 reads back as 2048.
                        .FileSize = CInt(row("FileSize"))
                    End If
                    If Not IsDBNull(row("AttachDate")) Then
                        .AttachDate = CDate(row("AttachDate"))
                    End If
                    .ContentType = row("ContentType").ToString.Trim
                    .ProgramSec = row("ProgramSec").ToString.Trim
                    If Not IsDBNull(row("IdSec")) Then
                        .IdSec = CInt(row("IdSec"))
                    End If
                    ' FileData is present only when the query asked for it, so this check lets the
                    ' same method serve queries with and without the blob; without it,
                    ' row("FileData") would throw for metadata-only results.
                    If row.Table.Columns.Contains("FileData") Then
                        If Not IsDBNull(row("FileData")) Then
                            .FileData = CType(row("FileData"), Byte())
                        End If
                    End If
                End With
                Return FileAttachInfo
            End If
            Return Nothing
        Catch ex As Exception
            Dim Msg As String = String.Format("Hubo una excepción :{0}", ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
    End Function
    ''' <summary>
    ''' Returns every row in the table with four light columns and no file bytes, as a raw DataTable
    ''' rather than entities, and without a Try block, so errors reach the caller unwrapped.
    ''' </summary>
    Public Function GetSimpleHelpTable() As DataTable
        Dim sql As String = "SELECT [Id],[FileName],[ProgramSec],[IdSec] FROM [FileAttach]"
        Dim FileAttachDT As DataTable = SqlHelper.ExecuteDatatable(sql, ConnectionString)
        Return FileAttachDT
    End Function
    ''' <summary>
    ''' Returns only the bytes for one Id, or Nothing when the Id is absent.
    ''' </summary>
    Public Function GetFileData(ByVal Id As Int32) As Byte()
        Try
            Dim Dt As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT [FileData] FROM [FileAttach] WHERE [Id] = {0}", Id), ConnectionString, 99)
            If Dt IsNot Nothing Then
                If Dt.Rows.Count > 0 Then
                    ' CType to a byte array fails on a DBNull value, so a row whose FileData is
                    ' null ends in the wrapped exception rather than Nothing.
                    Return CType(Dt.Rows(0).Item("FileData"), Byte())
                End If
            End If
            Return Nothing
        Catch ex As Exception
            Dim Msg As String = String.Format("Hubo una excepción : {0}", ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
    End Function
    ''' <summary>
    ''' Same as the Id overload but keyed by owner; when several rows share the pair, the bytes of
    ''' the first returned row are used.
    ''' </summary>
    Public Function GetFileData(ByVal ProgramSec As String, ByVal IdSec As Int32) As Byte()
        Try
            Dim Dt As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT [FileData] FROM [FileAttach] WHERE [ProgramSec] = '{0}' AND [IdSec] = {1}", Replace(ProgramSec, "'", "''"), IdSec), ConnectionString)
            If Dt IsNot Nothing Then
                If Dt.Rows.Count > 0 Then
                    Return CType(Dt.Rows(0).Item("FileData"), Byte())
                End If
            End If
            Return Nothing
        Catch ex As Exception
            Dim Msg As String = String.Format("Hubo una excepción : {0}", ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
    End Function
    ''' <summary>
    ''' Query by example: each filter field adds a condition only when it differs from the value a
    ''' freshly created CLS_FileAttachInfo holds, so an object left at those values selects the
    ''' whole table. Conditions are joined with AND in a fixed order: AttachDate, ContentType,
    ''' FileName, Id, IdSec, ProgramSec.
    ''' </summary>
    Public Function FindBy(ByVal AttachFile As CLS_FileAttachInfo, ByVal IncludeFile As Boolean) As List(Of CLS_FileAttachInfo)
        Try
            If AttachFile IsNot Nothing Then
                Dim FileAttachWithoutNulls As New CLS_FileAttachInfo
                With FileAttachWithoutNulls
                    Dim SqlWhere As String = String.Empty
                    ' The date must match exactly; it is written in invariant culture as an
                    ' ISO-style string with milliseconds, so the literal does not depend on the
                    ' current thread's culture.
                    If AttachFile.AttachDate <> .AttachDate Then
                        ' The empty check decides whether AND is needed; each later block repeats
                        ' it, so the first condition added never starts with AND.
                        If SqlWhere.Trim = String.Empty Then
                            SqlWhere &= String.Format(CultureInfo.InvariantCulture, " [AttachDate] = '{0:yyyy-MM-ddTHH:mm:ss.fff}' ", AttachFile.AttachDate)
                        Else
                            SqlWhere &= String.Format(CultureInfo.InvariantCulture, " AND [AttachDate] = '{0:yyyy-MM-ddTHH:mm:ss.fff}' ", AttachFile.AttachDate)
                        End If
                    End If
                    ' Text fields are compared with case and surrounding spaces ignored, and the
                    ' condition uses LIKE with wildcards on both sides, so it matches any value
                    ' containing the text; for example FileName "rep" also matches "Q1 Report.pdf"
                    ' under a case-insensitive collation.
                    If AttachFile.ContentType.Trim.ToUpper <> .ContentType.Trim.ToUpper Then
                        If SqlWhere.Trim = String.Empty Then
                            SqlWhere &= String.Format(" [ContentType] like '%{0}%' ", Replace(AttachFile.ContentType, "'", "''"))
                        Else
                            SqlWhere &= String.Format(" AND [ContentType] like '%{0}%' ", Replace(AttachFile.ContentType, "'", "''"))
                        End If
                    End If
                    If AttachFile.FileName.Trim.ToUpper <> .FileName.Trim.ToUpper Then
                        If SqlWhere.Trim = String.Empty Then
                            SqlWhere &= String.Format(" [FileName] like '%{0}%' ", Replace(AttachFile.FileName, "'", "''"))
                        Else
                            SqlWhere &= String.Format(" AND [FileName] like '%{0}%' ", Replace(AttachFile.FileName, "'", "''"))
                        End If
                    End If
                    If AttachFile.Id <> .Id Then
                        If SqlWhere.Trim = String.Empty Then
                            SqlWhere &= " [Id] = " & AttachFile.Id
                        Else
                            SqlWhere &= " AND [Id] = " & AttachFile.Id
                        End If
                    End If
                    If AttachFile.IdSec <> .IdSec Then
                        If SqlWhere.Trim = String.Empty Then
                            SqlWhere &= " [IdSec] = " & AttachFile.IdSec
                        Else
                            SqlWhere &= " AND [IdSec] = " & AttachFile.IdSec
                        End If
                    End If
                    If AttachFile.ProgramSec.Trim.ToUpper <> .ProgramSec.Trim.ToUpper Then
                        If SqlWhere.Trim = String.Empty Then
                            SqlWhere &= String.Format(" [ProgramSec] like '%{0}%' ", Replace(AttachFile.ProgramSec, "'", "''"))
                        Else
                            SqlWhere &= String.Format(" AND [ProgramSec] like '%{0}%' ", Replace(AttachFile.ProgramSec, "'", "''"))
                        End If
                    End If
                    ' Worked example: if only FileName "inv" and IdSec 7 differ from a new object,
                    ' the clause becomes " WHERE  [FileName] like '%inv%'  AND [IdSec] = 7"; with
                    ' no differences the clause stays empty and no WHERE is added.
                    If SqlWhere.Trim <> String.Empty Then
                        SqlWhere = " WHERE " & SqlWhere
                    End If
                    Dim Dt As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT [Id],[FileName],[FileSize],[AttachDate],[ContentType],[ProgramSec],[IdSec]{1} FROM [FileAttach] {2}", "[FileData]", IIf(IncludeFile, ",[FileData] ", String.Empty), SqlWhere), ConnectionString)
                    ' An empty result returns Nothing, not an empty list, so callers must check
                    ' for Nothing before iterating.
                    If Dt IsNot Nothing AndAlso Dt.Rows.Count > 0 Then
                        Dim ListFiles As New List(Of CLS_FileAttachInfo)
                        For Each Dr As DataRow In Dt.Rows
                            ListFiles.Add(FillEntity(Dr))
                        Next
                        Return ListFiles
                    End If
                End With

            Else
                ' This exception is raised inside the Try, so the Catch below wraps it and the
                ' caller receives the message with the "Hubo una excepción" prefix added.
                Throw New Exception("No se puede hacer la búsqueda por valores nullables.")
            End If
            Return Nothing

        Catch ex As Exception
            Dim Msg As String = String.Format("Hubo una excepción : {0}", ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try

    End Function
    ''' <summary>
    ''' Builds the same filter as FindBy but returns light objects holding only Id, FileName,
    ''' ProgramSec and IdSec, never the file bytes, size or date.
    ''' </summary>
    Public Function SimpleHelpFindBy(ByVal AttachFile As CLS_FileAttachInfo) As List(Of CLS_FileAttachInfo)
        Try
            If AttachFile IsNot Nothing Then
                Dim FileAttachWithoutNulls As New CLS_FileAttachInfo
                With FileAttachWithoutNulls
                    Dim SqlWhere As String = String.Empty
                    If AttachFile.AttachDate <> .AttachDate Then
                        If SqlWhere.Trim = String.Empty Then
                            SqlWhere &= String.Format(CultureInfo.InvariantCulture, " [AttachDate] = '{0:yyyy-MM-ddTHH:mm:ss.fff}' ", AttachFile.AttachDate)
                        Else
                            SqlWhere &= String.Format(CultureInfo.InvariantCulture, " AND [AttachDate] = '{0:yyyy-MM-ddTHH:mm:ss.fff}' ", AttachFile.AttachDate)
                        End If
                    End If
                    If AttachFile.ContentType.Trim.ToUpper <> .ContentType.Trim.ToUpper Then
                        If SqlWhere.Trim = String.Empty Then
                            SqlWhere &= String.Format(" [ContentType] like '%{0}%' ", Replace(AttachFile.ContentType, "'", "''"))
                        Else
                            SqlWhere &= String.Format(" AND [ContentType] like '%{0}%' ", Replace(AttachFile.ContentType, "'", "''"))
                        End If
                    End If
                    If AttachFile.FileName.Trim.ToUpper <> .FileName.Trim.ToUpper Then
                        If SqlWhere.Trim = String.Empty Then
                            SqlWhere &= String.Format(" [FileName] like '%{0}%' ", Replace(AttachFile.FileName, "'", "''"))
                        Else
                            SqlWhere &= String.Format(" AND [FileName] like '%{0}%' ", Replace(AttachFile.FileName, "'", "''"))
                        End If
                    End If
                    If AttachFile.Id <> .Id Then
                        If SqlWhere.Trim = String.Empty Then
                            SqlWhere &= " [Id] = " & AttachFile.Id
                        Else
                            SqlWhere &= " AND [Id] = " & AttachFile.Id
                        End If
                    End If
                    If AttachFile.IdSec <> .IdSec Then
                        If SqlWhere.Trim = String.Empty Then
                            SqlWhere &= " [IdSec] = " & AttachFile.IdSec
                        Else
                            SqlWhere &= " AND [IdSec] = " & AttachFile.IdSec
                        End If
                    End If
                    If AttachFile.ProgramSec.Trim.ToUpper <> .ProgramSec.Trim.ToUpper Then
                        If SqlWhere.Trim = String.Empty Then
                            SqlWhere &= String.Format(" [ProgramSec] like '%{0}%' ", Replace(AttachFile.ProgramSec, "'", "''"))
                        Else
                            SqlWhere &= String.Format(" AND [ProgramSec] like '%{0}%' ", Replace(AttachFile.ProgramSec, "'", "''"))
                        End If
                    End If
                    If SqlWhere.Trim <> String.Empty Then
                        SqlWhere = " WHERE " & SqlWhere
                    End If
                    Dim SqlSTR As String = "SELECT [Id],[FileName],[ProgramSec],[IdSec] FROM [FileAttach]" & SqlWhere
                    ' Reads the connection string from the global configuration, not from the
                    ' ConnectionString property, so a value assigned to the property does not
                    ' affect this query.
                    Dim Dt As DataTable = SqlHelper.ExecuteDatatable(SqlSTR, [GLOBAL].CONFIG.SystemConnectionString)
                    If Dt IsNot Nothing AndAlso Dt.Rows.Count > 0 Then
                        Dim ListFiles As New List(Of CLS_FileAttachInfo)

                        For Each Dr As DataRow In Dt.Rows

                                ' Id and IdSec go through ToString before CInt, so a DBNull in
                                ' either column becomes an empty string and the conversion throws,
                                ' which the Catch wraps.
                                ListFiles.Add(
                                New CLS_FileAttachInfo With {
                                .Id = CInt(Dr("Id").ToString.Trim),
                                .FileName = Dr("FileName").ToString.Trim,
                                .ProgramSec = Dr("ProgramSec").ToString.Trim,
                                .IdSec = CInt(Dr("IdSec").ToString.Trim)
                                })

                        Next
                        Return ListFiles
                    End If
                End With

            Else
                Throw New Exception("No se puede hacer la búsqueda por valores nullables.")
            End If
            Return Nothing

        Catch ex As Exception
            Dim Msg As String = String.Format("Hubo una excepción : {0}", ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try

    End Function

    ''' <summary>
    ''' Stores PDF bytes in the FilePDF column of bd_ef_TempCrystal for the given Id, on a
    ''' connection it opens itself; FileAttach is not touched.
    ''' </summary>
    Public Function UpdatedbEf_TempCrystal(idEF_TempCrystal As Int32, filedata As [Byte]()) As Int32
        ' A Nothing array returns at once without touching the database; Nothing converts to 0 for
        ' an Int32 result.
        If filedata Is Nothing Then
            Return Nothing
        End If
        Dim Cn As SqlConnection = Nothing
        Dim Cmd As SqlCommand = Nothing
        Dim Code As Int32
        Try
            Cn = New SqlConnection(ConnectionString)
            Cn.Open()
            Cmd = New SqlCommand
            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = String.Format("UPDATE [dbo].[bd_ef_TempCrystal] SET [FilePDF] =@FileData WHERE [Id]= {0}", idEF_TempCrystal)

            With Cmd.Parameters
                .Add(New SqlParameter("@FileData", SqlDbType.VarBinary, Int32.MaxValue, "FileData"))
                .Item("@FileData").Value = filedata
                ' ExecuteScalar runs the UPDATE and its result is discarded; an Id with no row
                ' updates nothing and raises no error.
                Cmd.ExecuteScalar()
            End With
        Catch ex As Exception
            Dim Msg As String = String.Format("Hubo una excepción : {0}", ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        Finally
            ' Cleanup matches Delete: close, then dispose command and connection, on success or
            ' failure.
            If Cn IsNot Nothing Then Cn.Close()
            If Cmd IsNot Nothing Then Cmd.Dispose()
            If Cn IsNot Nothing Then Cn.Dispose()
        End Try
        Return Code
    End Function


End Class
End Namespace
