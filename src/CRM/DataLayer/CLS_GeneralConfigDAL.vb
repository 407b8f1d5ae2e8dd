' Reads and writes the CRM general-configuration record kept in the CRM_GeneralConfig book. The
' parameterless GetEntityObject finds the book's table, loads it and passes only its first row to
' the DataRow overload. Insert and Update turn the entity into a field/value list for the eBOOK
' Functions helpers. Every method writes "Error: " plus the message to the console and throws a
' new plain Exception with that text, so a failure in the DataRow overload reaches callers as
' "Error: Error: ...".
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.CRM.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.EVRERA

Namespace CRM.DataLayer
    Public Class CLS_GeneralConfigDAL
        Public Const BookName As String = "CRM_GeneralConfig"
        Public Shared Function GetEntityObject() As CLS_GeneralConfigInfo
            Try
                ' The book name is a logical key that GetHeaderTableName maps to the physical
                ' table; an empty result stops here before any SQL is built.
                Dim Book As String = Functions.GetHeaderTableName("CRM_GeneralConfig")
                If String.IsNullOrEmpty(Book) Then Throw New Exception(String.Format("Couldn't get table name for {0} book.", "CRM_GeneralConfig"))
                Dim DT As DataTable = SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format("SELECT * FROM {0}", Book), EVRERA.GLOBAL.CONFIG.SystemConnectionString)
                ' Only the first row is used, so the book is treated as holding one configuration
                ' record; an empty or missing table yields a fresh default instance, not an error.
                If DT IsNot Nothing AndAlso DT.Rows.Count > 0 Then Return GetEntityObject(DT.Rows(0)) Else Return New CLS_GeneralConfigInfo
            Catch ex As Exception
                Dim msg As String = String.Format("Error: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function
        Public Shared Function GetEntityObject(Row As DataRow) As CLS_GeneralConfigInfo
            Try
                If Row Is Nothing Then Throw New Exception("'Row' argument invalid.")
                Dim Reg As New CLS_GeneralConfigInfo
                With Reg
                    ' Id keeps the new instance's value when icCliente is DBNull.
                    If Not IsDBNull(Row.Item("icCliente")) Then .Id = CInt(Row.Item("icCliente"))
                    ' ToString on DBNull gives an empty string, so a null code becomes "" instead
                    ' of failing.
                    .ClientNextCode = Row.Item("CFG_sigClaveClienteXXX").ToString.Trim
                    ' The flag is set True only when the column holds 1; 0, any other number or
                    ' DBNull leave it as the new instance had it.
                    If Not IsDBNull(Row.Item("CFG_PermiteReplicarXXX")) AndAlso Row.Item("CFG_PermiteReplicarXXX") = 1 Then .AllowFrontReplication = True
                End With
                Return Reg  'Returns the Block Entity Instance.
            Catch ex As Exception
                'Manage the exception.
                Dim msg As String = String.Format("Error: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function
        Public Shared Function Insert(GeneralCfg As CLS_GeneralConfigInfo) As Integer
            Try
                If GeneralCfg Is Nothing Then Throw New Exception("'GeneralCfg' argument invalid.")
                With GeneralCfg
                    Dim Values As New List(Of Common.DataLayer.CLS_FieldValues)
                    Values.Add(New Common.DataLayer.CLS_FieldValues("CFG_sigClaveClienteXXX", .ClientNextCode, ModEnums.FieldType.Texto))
                    ' The Boolean is stored as the text "1" or "0" and tagged Numero;
                    ' GetEntityObject reads it back by comparing the column with 1.
                    Values.Add(New Common.DataLayer.CLS_FieldValues("CFG_PermiteReplicarXXX", CStr(IIf(.AllowFrontReplication, 1, 0)), ModEnums.FieldType.Numero))
                    Dim NewId As Integer = Functions.InsertinBook("CRM_GeneralConfig", Values,
                                                                  Nothing)
                    Return NewId
                End With 'GeneralCfg
            Catch ex As Exception
                Dim msg As String = String.Format("Error: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function
        Public Shared Function Update(GeneralCfg As CLS_GeneralConfigInfo) As Integer
            Try
                If GeneralCfg Is Nothing Then Throw New Exception("'GeneralCfg' argument invalid.")
                With GeneralCfg
                    Dim Values As New List(Of Common.DataLayer.CLS_FieldValues)
                    Values.Add(New Common.DataLayer.CLS_FieldValues("icCliente", CStr(.Id), ModEnums.FieldType.Numero))
                    Values.Add(New Common.DataLayer.CLS_FieldValues("CFG_sigClaveClienteXXX", .ClientNextCode, ModEnums.FieldType.Texto))
                    Values.Add(New Common.DataLayer.CLS_FieldValues("CFG_PermiteReplicarXXX", CStr(IIf(.AllowFrontReplication, 1, 0)), ModEnums.FieldType.Numero))
                    ' .Id is both in the value list and passed as the key that selects the row to
                    ' change; the helper's result is returned unchanged.
                    Return Functions.UpdateinBook("CRM_GeneralConfig", Values, Nothing, .Id)
                End With
            Catch ex As Exception
                Dim msg As String = String.Format("Error: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function
    End Class
End Namespace
