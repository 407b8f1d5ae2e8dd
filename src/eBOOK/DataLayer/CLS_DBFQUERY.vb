' Reads every row of a dBase IV table into a DataTable through the Jet OLE DB provider. QueryDBF
' checks the table name, builds the select and hands it to RunDBFQuery, which fills the table;
' either method reports a failure on the console and returns Nothing.
Imports System.Data.OleDb
Imports System.Text.RegularExpressions


Namespace eBook.DataLayer
Public Class CLS_DBFQUERY
    Public Shared Function QueryDBF(ByVal TablaDBF As String, Optional ByVal path As String = "") As DataTable
        Dim DBFQuery As New DataTable
        Dim con As OleDbConnection
        Dim Query As String
        ' An empty path falls back to the relative folder "DAT", because the dBase provider takes
        ' a directory as its Data Source.
        If path.Length = 0 Then path = "DAT"

        Try
            con = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; " +
                                      "Data Source=" & Trim(path) _
                                      & ";Extended Properties=dBase IV;User ID=Admin;Password=;")
            ' The name is pasted into the SQL, so only word characters, hyphen, dollar and hash
            ' pass; "CLIENTES" is accepted, "x;y" returns Nothing.
            If Not Regex.IsMatch(Trim(TablaDBF), "^[\w\-\$#]+$") Then
                Console.WriteLine("Se presentaron problemas al consultar el archiov indicado: nombre de tabla no valido")
                Return Nothing
            End If
            Query = "select * from " & Trim(TablaDBF) & ".dbf"

            DBFQuery = RunDBFQuery(con, Query)
            If Not (DBFQuery Is Nothing) Then
                ' RunDBFQuery returns Nothing on error, hence the check.
                DBFQuery.TableName = Trim(TablaDBF)
            End If
            Return DBFQuery
        Catch ex As Exception
            Console.WriteLine("Se presentaron problemas al consultar el archiov indicado " & ex.Message)
            Return Nothing
        End Try
    End Function

    Private Shared Function RunDBFQuery(ByVal cn As OleDbConnection, ByVal Sql As String) As DataTable
        Dim DAT As New DataTable
        Try
            ' Fill opens the closed connection itself and closes it afterwards.
            Dim d As New OleDbDataAdapter(Sql, cn)
            d.Fill(DAT)
            Dim result As DataTable = DAT
            Return result
        Catch ex As Exception
            Console.WriteLine("Se presentaron problemas al consultar el archiov " & ex.Message)
            Return Nothing
        End Try
    End Function

End Class
End Namespace
