Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer

Namespace CRM.DataLayer
    ''' <summary>
    ''' The book engine for the CRM classes, which import both Common.DataLayer and eBOOK.DataLayer
    ''' (each with a Functions module): hands every call on to eBOOK.DataLayer.Functions.
    ''' </summary>
    Public Module Functions

        Public Function GetHeaderTableName(ByVal BookName As String) As String
            Return eBOOK.DataLayer.Functions.GetHeaderTableName(BookName)
        End Function

        Public Function InsertinBook(ByVal BookName As String, ByVal Header As List(Of CLS_FieldValues), Optional ByVal Details As List(Of List(Of CLS_FieldValues)) = Nothing, Optional ByVal ConnectionString As String = Nothing) As Integer
            Return eBOOK.DataLayer.Functions.InsertinBook(BookName, Header, Details, ConnectionString)
        End Function

        Public Function UpdateinBook(ByVal BookName As String, ByVal Header As List(Of CLS_FieldValues), Optional ByVal Details As List(Of List(Of CLS_FieldValues)) = Nothing, Optional ByVal Id As Long = 0, Optional ByVal ConnectionString As String = Nothing) As Integer
            Return eBOOK.DataLayer.Functions.UpdateinBook(BookName, Header, Details, Id, ConnectionString)
        End Function

    End Module
End Namespace
