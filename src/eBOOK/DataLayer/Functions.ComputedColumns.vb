Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer

Namespace eBOOK.DataLayer
    Partial Public Module Functions

        ''' <summary>
        ''' The header fields UpdateinBook can write: a field naming a computed column of the table
        ''' (an internal book's Id, the same number as its NUM_DOC) is the document's key, given
        ''' apart as Id, and is left out.
        ''' </summary>
        Private Function WritableFields(ByVal TableName As String, ByVal Fields As List(Of CLS_FieldValues), ByVal Connection As SqlConnection, ByVal Transaction As SqlTransaction) As List(Of CLS_FieldValues)
            Dim computed As New List(Of String)
            Using command As New SqlCommand("SELECT name FROM sys.columns WHERE object_id = OBJECT_ID(@Table) AND is_computed = 1", Connection, Transaction)
                command.Parameters.AddWithValue("@Table", TableName)
                Using reader As SqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        computed.Add(reader.GetString(0))
                    End While
                End Using
            End Using
            Return Fields.Where(Function(field) Not computed.Contains(field.FieldName, StringComparer.OrdinalIgnoreCase)).ToList()
        End Function

    End Module
End Namespace
