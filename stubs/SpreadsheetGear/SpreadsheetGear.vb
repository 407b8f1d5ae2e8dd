' Stand-in for the SpreadsheetGear workbook library, which no registry serves. It holds only the
' members the library calls (Factory.GetWorkbookSet, Factory.GetWorkbook, IWorkbook.Sheets,
' ISheets.Count/Item(i).Name, IWorkbook.GetDataSet) and reads .xls/.xlsx files through the served
' ExcelDataReader package: each worksheet becomes one DataTable of the DataSet, named after the
' sheet, its first row giving the column names.
Imports System.Data
Imports System.IO
Imports ExcelDataReader

Namespace SpreadsheetGear

    Public Interface IWorkbookSet
    End Interface

    Public Interface ISheet
        ReadOnly Property Name As String
    End Interface

    Public Interface ISheets
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(index As Integer) As ISheet
    End Interface

    Public Interface IWorkbook
        ReadOnly Property Sheets As ISheets
        Function GetDataSet(flags As Data.GetDataFlags) As DataSet
    End Interface

    Public NotInheritable Class Factory
        Private Sub New()
        End Sub

        Public Shared Function GetWorkbookSet() As IWorkbookSet
            Return New WorkbookSet()
        End Function

        ''' <summary>Reads the whole file; throws when it is missing or is not a workbook.</summary>
        Public Shared Function GetWorkbook(fileName As String) As IWorkbook
            Return New Workbook(fileName)
        End Function
    End Class

    Friend Class WorkbookSet
        Implements IWorkbookSet
    End Class

    Friend Class Sheet
        Implements ISheet
        Public Sub New(name As String)
            Me.Name = name
        End Sub
        Public ReadOnly Property Name As String Implements ISheet.Name
    End Class

    Friend Class SheetList
        Implements ISheets
        Private ReadOnly items As New List(Of ISheet)
        Public Sub Add(sheet As ISheet)
            items.Add(sheet)
        End Sub
        Public ReadOnly Property Count As Integer Implements ISheets.Count
            Get
                Return items.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As ISheet Implements ISheets.Item
            Get
                Return items(index)
            End Get
        End Property
    End Class

    Friend Class Workbook
        Implements IWorkbook
        ' Each sheet's cells, row by row, as the reader gave them.
        Private ReadOnly cells As New List(Of List(Of Object()))
        Private ReadOnly sheetList As New SheetList()

        Public Sub New(fileName As String)
            Using stream As New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using reader As IExcelDataReader = ExcelReaderFactory.CreateReader(stream)
                    Do
                        sheetList.Add(New Sheet(reader.Name))
                        Dim rows As New List(Of Object())
                        While reader.Read()
                            Dim values(reader.FieldCount - 1) As Object
                            reader.GetValues(values)
                            rows.Add(values)
                        End While
                        cells.Add(rows)
                    Loop While reader.NextResult()
                End Using
            End Using
        End Sub

        Public ReadOnly Property Sheets As ISheets Implements IWorkbook.Sheets
            Get
                Return sheetList
            End Get
        End Property

        ''' <summary>
        ''' One table per sheet. The first row names the columns (a blank or repeated name becomes
        ''' "Column" and its position); the rows after it are the data. With FormattedText or NoColumnTypes
        ''' every value is its text; otherwise a column whose values are all numbers is typed Double, all dates
        ''' DateTime, else String.
        ''' </summary>
        Public Function GetDataSet(flags As Data.GetDataFlags) As DataSet Implements IWorkbook.GetDataSet
            Dim ds As New DataSet()
            For s As Integer = 0 To cells.Count - 1
                Dim rows As List(Of Object()) = cells(s)
                Dim table As New DataTable(sheetList(s).Name)
                Dim width As Integer = 0
                For Each r As Object() In rows
                    width = Math.Max(width, r.Length)
                Next
                For c As Integer = 0 To width - 1
                    Dim name As String = String.Empty
                    If rows.Count > 0 AndAlso c < rows(0).Length AndAlso rows(0)(c) IsNot Nothing Then name = rows(0)(c).ToString().Trim()
                    If name = String.Empty OrElse table.Columns.Contains(name) Then name = "Column" & (c + 1)
                    table.Columns.Add(name, ColumnType(rows, c, flags))
                Next
                For i As Integer = 1 To rows.Count - 1
                    Dim row As DataRow = table.NewRow()
                    For c As Integer = 0 To rows(i).Length - 1
                        Dim v As Object = rows(i)(c)
                        If v Is Nothing Then
                            row(c) = DBNull.Value
                        ElseIf table.Columns(c).DataType Is GetType(String) Then
                            row(c) = Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
                        Else
                            row(c) = v
                        End If
                    Next
                    table.Rows.Add(row)
                Next
                ds.Tables.Add(table)
            Next
            Return ds
        End Function

        Private Shared Function ColumnType(rows As List(Of Object()), c As Integer, flags As Data.GetDataFlags) As Type
            If (flags And (Data.GetDataFlags.FormattedText Or Data.GetDataFlags.NoColumnTypes)) <> 0 Then Return GetType(String)
            Dim found As Type = Nothing
            For i As Integer = 1 To rows.Count - 1
                If c >= rows(i).Length OrElse rows(i)(c) Is Nothing Then Continue For
                Dim t As Type = If(TypeOf rows(i)(c) Is DateTime, GetType(DateTime), If(TypeOf rows(i)(c) Is Double, GetType(Double), GetType(String)))
                If found Is Nothing Then
                    found = t
                ElseIf found IsNot t Then
                    Return GetType(String)
                End If
            Next
            Return If(found, GetType(String))
        End Function
    End Class

End Namespace

Namespace SpreadsheetGear.Data
    ''' <summary>How GetDataSet fills its tables; either flag makes every column text.</summary>
    <Flags>
    Public Enum GetDataFlags
        None = 0
        FormattedText = 1
        NoColumnTypes = 2
    End Enum
End Namespace
