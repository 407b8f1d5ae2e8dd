Imports System.IO
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports SpreadsheetGear
Imports System.Windows.Forms



Namespace eBOOK.DataLayer


''' <summary>
''' Static helpers for import files: escaping quotes for SQL text, checking that a file is a
''' readable .xls workbook or a .dbf file, checking that a file exists and getting its size, and
''' reading a whole DBF table into a DataTable through the Visual FoxPro OLE DB provider.
''' </summary>
Public Class CLS_EXCEL_SUPPORT_DATA

    ''' <summary>
    ''' Doubles every single quote by repeatedly finding the next quote and inserting another before
    ''' it, so "O'Brien" becomes "O''Brien" for use inside a quoted SQL literal.
    ''' </summary>
    Public Shared Function sqlEscape(ByVal s As String) As String
        Dim ESqL As String
        Dim pos As Integer = 0
        If IsDBNull(s) Then
            Return String.Empty
        End If
        ESqL = s

        Do
            pos = ESqL.IndexOf("'", pos)
            If pos >= 0 Then
                ESqL = ESqL.Insert(pos, "'")
                ' Skips past both the found quote and the inserted one; without this, IndexOf
                ' would find the same quote again and loop forever. For "a'b'": insert at 1 gives
                ' "a''b'" and pos 3, then a quote is found at 4, giving "a''b''" and pos 6, then
                ' -1 ends the loop.
                pos += 2
            Else
                Exit Do
            End If
        Loop

        Return ESqL
    End Function


    Public Shared Function isValidExcelOrDbfFile(ByVal fileName As String) As Boolean
        ' UCase makes the extension test case-insensitive, so "x.xls" and "X.XLS" both count,
        ' while ".xlsx" or a missing extension falls through to False.
        Dim extension As String = UCase(Path.GetExtension(fileName))
        If extension = ".XLS" Then  'Validamos que sea un excel
            Return fileIsWorkbook(fileName)
        ElseIf extension = ".DBF" Then 'Validamos DBF
            ' A .DBF file is accepted on its extension alone; its content is not opened or checked
            ' here.
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' A file counts as a workbook only if SpreadsheetGear can open it: any exception while opening
    ''' turns into False. The opened workbook is not kept or returned.
    ''' </summary>
    Private Shared Function fileIsWorkbook(ByVal fileName As String) As Boolean
        Try
            'Try to open the workbook using the Spreadsheet Gear library
            Factory.GetWorkbookSet()
            Factory.GetWorkbook(fileName)
            Return True
        Catch ex As Exception
            'An exception was raised. The workbook was not opened
            Return False
        End Try
    End Function

    '--------------------------------------------------------------------------------------
    '   Name        : ValidaArchivoExista
    '   Purpose     : Validates if a file exists in the hard drive
    '   IN          : FileName
    '                 
    '--------------------------------------------------------------------------------------------------
    Public Shared Function ValidaArchivoExista(ByVal fileName As String, ByRef length As Long) As Boolean
        Dim file As FileInfo
        Try
            ' length is reset first, so callers get 0 on every path except an existing file,
            ' including a blank name, a missing file and an exception.
            length = 0
            ' A blank or whitespace-only name is reported as valid, with length left at 0.
            If fileName.Trim = String.Empty Then
                Return True
            Else
                ' FileInfo can throw on an illegal path, and the Catch below turns that into
                ' False.
                file = New FileInfo(fileName.Trim)
                If file.Exists Then
                    length = file.Length
                Else
                    Return False
                End If
            End If
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads every row of one DBF table. The Visual FoxPro provider takes the folder as its Data
    ''' Source and the table name as the FROM target. An empty path falls back to the folder C:\DBF.
    ''' </summary>
    Public Shared Function QueryDBF(ByVal TablaDBF As String, ByVal path As String) As DataTable

        Dim sqlMax As String
        Dim dataTable As New DataTable

        If path.Length = 0 Then
            path = "C:\DBF"
        End If
        Try
            Dim ConDBF As New OleDbConnection("Provider=VFPOLEDB.1;Data Source=" & Trim(path) & "")

            sqlMax = "SELECT * FROM " & Trim(TablaDBF) & ";"

            ' _query returns Nothing when the query fails, so that failure surfaces as a Nothing
            ' result rather than through the Catch here.
            dataTable = _query(ConDBF, sqlMax)


            If (dataTable IsNot Nothing) Then
                ' The returned table is named after the trimmed DBF table name, so it can be found
                ' by that name when added to a DataSet.
                dataTable.TableName = Trim(TablaDBF)
            End If

        Catch ex As Exception
            Console.WriteLine("Error connecting to the database: " & ex.Message, "ERROR")
            Return Nothing
        End Try
        Return dataTable
    End Function

    ''' <summary>
    ''' The DataAdapter opens and closes the connection itself during Fill, so callers pass an
    ''' unopened connection. Any error is written to the console and gives Nothing instead of a
    ''' partly filled table.
    ''' </summary>
    Private Shared Function _query(ByVal conexion As OleDbConnection, ByVal sql As String) As DataTable
        ' AÒade try catch a los querys
        Dim dataTable As New DataTable
        ' Set in advance so that the Catch path returns Nothing.
        _query = Nothing
        Try
            Dim dbf As New OleDbDataAdapter(sql, conexion)
            dbf.Fill(dataTable)
            _query = dataTable
        Catch ex As Exception
            Console.WriteLine("Error ejecutando la transacciÛn: " & ex.Message)
        End Try
    End Function


End Class

''' <summary>
''' Column-mapping settings for one import, held as one row per column in SYS_DYNAMIC_IMPORT. The
''' sheet, book, file and date values are repeated on every row.
''' </summary>
Public Class CLS_FILE_VIRTUAL_CNF_DATA

    ''' <summary>
    ''' Read once, when the class is first used. Its CONN_STRING_BOOK is the connection string for
    ''' every query and command below.
    ''' </summary>
    Private Shared globalConfig As PROCNASA.BusinessLayer.CLS_Config99 = PROCNASA.[GLOBAL].CONFIG
    Public Property lastImportDate As Date
    Public Property lastFileImported As String
    Public Property bookCode As Integer
    Public Property templateCode As Integer
    Public Property WorkSheetName As String
    Public Property BookName As String
    ''' <summary>
    ''' These string arrays run in parallel: index k in each one describes the k-th configuration
    ''' row, in the order the query returned them. ColumnCode holds indexes into these arrays.
    ''' </summary>
    Public Property IncludeColumn As String()
    Public Property KeyColumn As String()
    Public Property ColumnName As String()
    Public Property OriginalName As String()
    Public Property ColumnType As String()
    Public Property ColumnCode As Integer()
    Private Property configVersion As Integer



    ''' <summary>
    ''' Empty configuration: each array has one element that is Nothing, not zero elements. A code
    ''' of -1 means nothing was loaded. ColumnCode stays Nothing.
    ''' </summary>
    Public Sub New()
        Me.WorkSheetName = String.Empty
        Me.BookName = String.Empty
        Me.IncludeColumn = New String(0) {}
        Me.ColumnName = New String(0) {}
        Me.OriginalName = New String(0) {}
        Me.KeyColumn = New String(0) {}
        Me.ColumnType = New String(0) {}
        Me.bookCode = -1
        Me.templateCode = -1
        Me.configVersion = 1
    End Sub

    ''' <summary>
    ''' Loads the rows that match book code, template code and book name. If no row matches, the
    ''' object keeps the -1 codes and one-element arrays, and KeyColumn and ColumnCode stay Nothing.
    ''' </summary>
    Public Sub New(ByVal bookCode As Integer, ByVal templatecode As Integer, ByVal bookname As String)

        Dim data As New PROCNASA.DataAccess.CLS_DATA(globalConfig.CONN_STRING_BOOK)
        Dim ds As New DataSet("CONFIGURATION_TABLE")
        Dim sql As String
        Dim rowCount As Integer, i As Integer, j As Integer = 0

        WorkSheetName = String.Empty
        Me.BookName = String.Empty
        ReDim IncludeColumn(0)
        ReDim ColumnName(0)
        ReDim OriginalName(0)
        ReDim ColumnType(0)
        Me.bookCode = -1
        Me.templateCode = -1
        Me.configVersion = 1

        Try
            ' The book name has its quotes doubled because it sits inside a quoted literal; the
            ' two codes are Integers and are joined in as digits.
            sql = "SELECT * FROM SYS_DYNAMIC_IMPORT WHERE BOOK_CODE_NU = " & bookCode & " AND TEMPLATE_CODE_NU = " & templatecode & " AND BOOK_NAME_TX = '" & Replace(bookname, "'", "''") & "'"
            data.SetDataAdapter_(sql)
            data.DataAdapter.Fill(ds, "CONFIGURATION_TABLE")
            rowCount = ds.Tables("CONFIGURATION_TABLE").Rows.Count
            If rowCount > 0 Then
                ' Sheet name, book name, last import date and last file come from the first row
                ' only; the later rows only add per-column values.
                WorkSheetName = ds.Tables("CONFIGURATION_TABLE").Rows(0).Item("WORKSHEET_NAME_TX").ToString.Trim()
                BookName = ds.Tables("CONFIGURATION_TABLE").Rows(0).Item("BOOK_NAME_TX").ToString.Trim()

                Me.bookCode = bookCode
                Me.templateCode = templatecode
                Me.lastImportDate = ds.Tables("CONFIGURATION_TABLE").Rows(0).Item("IMPORT_DATE_DT")
                Me.lastFileImported = ds.Tables("CONFIGURATION_TABLE").Rows(0).Item("IMPORT_FILE_TX")

                ReDim IncludeColumn(rowCount - 1)
                ReDim ColumnName(rowCount - 1)
                ReDim ColumnType(rowCount - 1)
                ReDim KeyColumn(rowCount - 1)
                ReDim OriginalName(rowCount - 1)

                ' The loop runs from 1 to rowCount, so every access uses i - 1 to stay zero-based.
                For i = 1 To rowCount
                    IncludeColumn(i - 1) = ds.Tables("CONFIGURATION_TABLE").Rows(i - 1).Item("INCLUDE_YN")
                    ColumnName(i - 1) = ds.Tables("CONFIGURATION_TABLE").Rows(i - 1).Item("COLUMN_NAME_TX")
                    ColumnType(i - 1) = ds.Tables("CONFIGURATION_TABLE").Rows(i - 1).Item("COLUMN_TYPE_TX")
                    KeyColumn(i - 1) = ds.Tables("CONFIGURATION_TABLE").Rows(i - 1).Item("KEY_COLUMN_YN")
                    OriginalName(i - 1) = ds.Tables("CONFIGURATION_TABLE").Rows(i - 1).Item("ORIGINAL_NAME_TX")
                Next i

                j = 0
                ' Every row index is added, whatever its INCLUDE_YN value, so three rows give
                ' ColumnCode = {0, 1, 2}.
                For i = 1 To rowCount
                    ReDim Preserve ColumnCode(j)
                    ColumnCode(j) = i - 1
                    j += 1
                Next i

            End If

        Catch e As Exception
            ' A failure is shown to the user, and the object keeps whatever values were set before
            ' the exception.
            MessageBox.Show("ERROR WHEN LOADING CONFIG FILE : " & e.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Loads every row for the book, whatever its template. The template code is taken from the
    ''' first returned row.
    ''' </summary>
    Public Sub New(ByVal BookId As Integer)

        Dim data As New PROCNASA.DataAccess.CLS_DATA(globalConfig.CONN_STRING_BOOK)
        Dim ds As New DataSet("CONFIGURATION_TABLE")
        Dim sql As String
        Dim rowCount As Integer, i As Integer, j As Integer = 0

        WorkSheetName = String.Empty
        BookName = String.Empty
        ReDim IncludeColumn(0)
        ReDim ColumnName(0)
        ReDim OriginalName(0)
        ReDim KeyColumn(0)
        ReDim ColumnType(0)
        Me.bookCode = -1
        Me.templateCode = -1
        Me.configVersion = 1

        Try
            sql = "SELECT * FROM SYS_DYNAMIC_IMPORT WHERE BOOK_CODE_NU = " & BookId & ""
            data.SetDataAdapter_(sql)
            data.DataAdapter.Fill(ds, "CONFIGURATION_TABLE")
            rowCount = ds.Tables("CONFIGURATION_TABLE").Rows.Count
            If rowCount > 0 Then
                WorkSheetName = ds.Tables("CONFIGURATION_TABLE").Rows(0).Item("WORKSHEET_NAME_TX").ToString.Trim()
                BookName = ds.Tables("CONFIGURATION_TABLE").Rows(0).Item("BOOK_NAME_TX").ToString.Trim()

                Me.bookCode = BookId
                Me.templateCode = ds.Tables("CONFIGURATION_TABLE").Rows(0).Item("TEMPLATE_CODE_NU")
                Me.lastImportDate = ds.Tables("CONFIGURATION_TABLE").Rows(0).Item("IMPORT_DATE_DT")
                Me.lastFileImported = ds.Tables("CONFIGURATION_TABLE").Rows(0).Item("IMPORT_FILE_TX")

                ReDim IncludeColumn(rowCount - 1)
                ReDim ColumnName(rowCount - 1)
                ReDim ColumnType(rowCount - 1)
                ReDim KeyColumn(rowCount - 1)
                ReDim OriginalName(rowCount - 1)

                For i = 1 To rowCount
                    IncludeColumn(i - 1) = ds.Tables("CONFIGURATION_TABLE").Rows(i - 1).Item("INCLUDE_YN")
                    ColumnName(i - 1) = ds.Tables("CONFIGURATION_TABLE").Rows(i - 1).Item("COLUMN_NAME_TX")
                    ColumnType(i - 1) = ds.Tables("CONFIGURATION_TABLE").Rows(i - 1).Item("COLUMN_TYPE_TX")
                    KeyColumn(i - 1) = ds.Tables("CONFIGURATION_TABLE").Rows(i - 1).Item("KEY_COLUMN_YN")
                    OriginalName(i - 1) = ds.Tables("CONFIGURATION_TABLE").Rows(i - 1).Item("ORIGINAL_NAME_TX")
                Next i

                j = 0
                For i = 1 To rowCount
                    ' Only rows flagged exactly "Y" (case-sensitive) get an entry. INCLUDE_YN
                    ' values Y, N, Y give ColumnCode = {0, 2}. If no row is "Y", ColumnCode stays
                    ' Nothing.
                    If IncludeColumn(i - 1) = "Y" Then
                        ReDim Preserve ColumnCode(j)
                        ColumnCode(j) = i - 1
                        j += 1
                    End If
                Next i

            End If

        Catch e As Exception
            MessageBox.Show("ERROR WHEN LOADING CONFIG FILE : " & e.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Builds one SQL batch: SP_GEN_CONFIG_FILE with this book, template and name runs first, then
    ''' one INSERT per element of IncludeColumn, and the whole batch goes to the server in a single
    ''' call. ColumnName, OriginalName, ColumnType and KeyColumn must each be at least as long as
    ''' IncludeColumn.
    ''' </summary>
    Public Sub saveConf()
        Dim sql As String, header As String, i As Integer, rowCount As Integer
        Try
            sql = "EXEC SP_GEN_CONFIG_FILE '" & Me.bookCode & "','" & Me.templateCode & "','" & Replace(Me.BookName, "'", "''") & "'"

            'Build the header
            header = "INSERT INTO SYS_DYNAMIC_IMPORT (BOOK_CODE_NU, TEMPLATE_CODE_NU, BOOK_NAME_TX, WORKSHEET_NAME_TX, IMPORT_FILE_TX, " &
                     "INCLUDE_YN, COLUMN_NAME_TX, ORIGINAL_NAME_TX, COLUMN_TYPE_TX, KEY_COLUMN_YN, LENGTH_NU, IMPORT_DATE_DT) VALUES ("

            'GO over all the columns
            rowCount = Me.IncludeColumn.Length

            For i = 1 To rowCount
                ' LENGTH_NU is always written as 50, and IMPORT_DATE_DT takes the server's
                ' GETDATE() rather than lastImportDate. Every text value has its quotes doubled
                ' before it is placed between quotes.
                sql = sql & header & Me.bookCode & ",'" & Me.templateCode & "','" & Replace(Me.BookName, "'", "''") & "','" &
                            Replace(Me.WorkSheetName, "'", "''") & "','" & Replace(Me.lastFileImported, "'", "''") & "','" & Replace(Me.IncludeColumn(i - 1), "'", "''") & "','" & Replace(Me.ColumnName(i - 1), "'", "''") & "','" & Replace(Me.OriginalName(i - 1), "'", "''") & "','" & Replace(Me.ColumnType(i - 1), "'", "''") & "','" & Replace(Me.KeyColumn(i - 1), "'", "''") & "',50,GETDATE());"
            Next i

            PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(sql, globalConfig.CONN_STRING_BOOK)

        Catch ex As Exception
            MessageBox.Show("ERROR WHEN SAVING CONFIG FILE : " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the book code, template code and sheet name of every row for a template. On error it
    ''' shows a message and returns Nothing.
    ''' </summary>
    Public Shared Function getConfigInfo(ByVal templateId As Integer) As DataTable
        Dim dt As DataTable
        Try
            dt = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable("select book_code_nu, template_code_nu, worksheet_name_tx from sys_dynamic_import  where template_code_nu = " & templateId & "", globalConfig.CONN_STRING_BOOK)
        Catch ex As Exception
            MessageBox.Show("ERROR WHEN LOADING CONFIG FILE : " & ex.Message, "ERROR")
            Return Nothing
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Replaces a template's rows: one batch deletes them all, then inserts one row per DataTable
    ''' row. dt must contain WORKSHEET_NAME_TX, IMPORT_FILE_TX, INCLUDE_YN, COLUMN_NAME_TX and
    ''' COLUMN_TYPE_TX. Returns 0 on success and -1 on failure. An empty dt only runs the DELETE.
    ''' </summary>
    Public Shared Function replaceConfigInfo(ByVal templateId As Integer, ByVal dt As DataTable) As Integer
        Dim sql As String = ""
        Try
            ' Returning before the batch is built leaves the existing rows for the template
            ' untouched.
            If IsNothing(dt) Then Return -1
            sql = "DELETE sys_dynamic_import WHERE template_code_nu = " & templateId & ";"
            Dim header As String = "INSERT INTO sys_dynamic_import (TEMPLATE_CODE_NU, WORKSHEET_NAME_TX, IMPORT_FILE_TX, include_yn, column_name_tx, COLUMN_TYPE_TX) "
            Dim totalRows As Integer = dt.Rows.Count
            Dim i As Integer

            For i = 1 To totalRows
                ' Each value is trimmed and quote-doubled. Book code, book name, original name and
                ' key flag are not part of this INSERT.
                sql = sql & header & "VALUES(" & templateId & ",'" & Replace(dt.Rows(i - 1).Item("WORKSHEET_NAME_TX").ToString.Trim, "'", "''") & "','" & Replace(dt.Rows(i - 1).Item("IMPORT_FILE_TX").ToString.Trim, "'", "''") & "','" & Replace(dt.Rows(i - 1).Item("INCLUDE_YN").ToString.Trim, "'", "''") & "','" & Replace(dt.Rows(i - 1).Item("COLUMN_NAME_TX").ToString.Trim, "'", "''") & "','" & Replace(dt.Rows(i - 1).Item("COLUMN_TYPE_TX").ToString.Trim, "'", "''") & "');"
            Next i
            PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(sql, globalConfig.CONN_STRING_BOOK)
            Return 0
        Catch ex As Exception
            MessageBox.Show("ERROR WHEN LOADING CONFIG FILE : " & ex.Message)
            Return -1
        End Try
    End Function


End Class

End Namespace
