Imports System.Data.SqlClient

Namespace eBOOK.DataLayer
    Partial Module Functions

        ''' <summary>
        ''' Header columns under which the book classes read a document's number as the row's key
        ''' (CRM: Id, icCliente; DefaultBooks: cli_id, VISIT_ID, PK_eEmployee). The book assigns the
        ''' number, so the insert leaves them empty.
        ''' </summary>
        Private ReadOnly DocumentIdFields As String() = {"Id", "icCliente", "cli_id", "VISIT_ID", "PK_eEmployee"}

        ''' <summary>Writes the document's number (NUM_DOC) into the header's key columns left empty (a computed one already is that number).</summary>
        Private Sub SetDocumentId(ByVal TableName As String, ByVal NumDoc As Integer, ByVal Connection As SqlConnection, ByVal Transaction As SqlTransaction)
            For Each field As String In DocumentIdFields
                If Scalar(String.Format("SELECT 1 FROM sys.columns WHERE object_id = OBJECT_ID(@Id) AND name = '{0}' AND is_computed = 0", field), TableName, Connection, Transaction) Is Nothing Then Continue For
                Scalar(String.Format("UPDATE {0} SET {1} = {2} WHERE {2} = @Id AND {1} IS NULL", TableName, QuoteName(field), PrimaryKey), NumDoc, Connection, Transaction)
            Next
        End Sub

    End Module
End Namespace
