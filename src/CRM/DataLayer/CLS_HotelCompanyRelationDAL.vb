' Maps records of the CRM_RelHotel book to and from CLS_HotelCompanyRelationInfo objects and
' searches them. Insert and Update turn an entity into a field/value list for the eBOOK Functions
' helpers. FindBy builds a WHERE clause from the properties that differ from a new instance and
' maps each returned row through GetEntityObject. The column-name constants are shared by reading,
' writing and filtering, so renaming one changes all three. Every failure is rethrown as a plain
' Exception whose message gains an "Error: " prefix.
Imports System.Text
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.CRM.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer

Imports LORVAVEX.EVRERA
Imports LORVAVEX.EVRERA.GLOBAL
Namespace CRM.DataLayer
    Public Class CLS_HotelCompanyRelationDAL
        Public Const BookName As String = "CRM_RelHotel"
        Public Const CompanyIdField As String = "IdEmpresa"
        Public Const HotelIdField As String = "IdHotel"
        ''' <summary>
        ''' This constant holds the ClaveHotel column, which is where the entity's CompanyCode is
        ''' stored.
        ''' </summary>
        Public Const CompanyCodeField As String = "ClaveHotel"
        Public Shared Function GetEntityObject(Row As DataRow) As CLS_HotelCompanyRelationInfo
            Try
                ' A Nothing row skips the whole block and the function ends without a Return, so
                ' the caller gets Nothing instead of an exception.
                If Row IsNot Nothing Then
                    Dim Reg As New CLS_HotelCompanyRelationInfo
                    With Reg
                        .CompanyCode = Row.Item(CompanyCodeField).ToString.Trim
                        ' CompanyId and Id are read as Long and HotelId as Integer; DBNull leaves
                        ' each at the new instance's value.
                        If Not IsDBNull(Row.Item(CompanyIdField)) Then .CompanyId = CLng(Row.Item(CompanyIdField))
                        If Not IsDBNull(Row.Item(HotelIdField)) Then .HotelId = CInt(Row.Item(HotelIdField))
                        If Not IsDBNull(Row.Item("icCliente")) Then .Id = CLng(Row.Item("icCliente"))
                    End With
                    Return Reg  'Returns the Block Entity Instance.
                End If
            Catch ex As Exception
                'Manage the exception.
                Dim msg As String = String.Format("Error: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function
        Public Shared Function Insert(Relation As CLS_HotelCompanyRelationInfo) As Integer
            Try
                If Relation IsNot Nothing Then
                    Dim Values As New List(Of Common.DataLayer.CLS_FieldValues)
                    With Relation
                        ' The code is tagged Clave, not Texto as the general configuration book's
                        ' text field is.
                        Values.Add(New Common.DataLayer.CLS_FieldValues(CompanyCodeField, .CompanyCode, ModEnums.FieldType.Clave))
                        Values.Add(New Common.DataLayer.CLS_FieldValues(CompanyIdField, CStr(.CompanyId), ModEnums.FieldType.Numero))
                        Values.Add(New Common.DataLayer.CLS_FieldValues(HotelIdField, CStr(.HotelId), ModEnums.FieldType.Numero))
                    End With
                    ' Returns InsertinBook's result unchanged; icCliente is left out of the list
                    ' here, while Update sends it.
                    Return Functions.InsertinBook(BookName, Values,
                                                  Nothing)
                Else
                    Throw New Exception("Invalid entity instance.")
                End If
            Catch ex As Exception
                Dim msg As String = String.Format("Error: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function
        Public Shared Function Update(Relation As CLS_HotelCompanyRelationInfo) As Integer
            Try
                ' An Id of 0 is rejected because the Id is the key passed to UpdateinBook to pick
                ' the row to change.
                If Relation IsNot Nothing AndAlso Relation.Id <> 0 Then
                    Dim Values As New List(Of Common.DataLayer.CLS_FieldValues)
                    With Relation
                        Values.Add(New Common.DataLayer.CLS_FieldValues("icCliente", CStr(.Id), ModEnums.FieldType.Numero))
                        Values.Add(New Common.DataLayer.CLS_FieldValues(CompanyCodeField, .CompanyCode, ModEnums.FieldType.Clave))
                        Values.Add(New Common.DataLayer.CLS_FieldValues(CompanyIdField, CStr(.CompanyId), ModEnums.FieldType.Numero))
                        Values.Add(New Common.DataLayer.CLS_FieldValues(HotelIdField, CStr(.HotelId), ModEnums.FieldType.Numero))
                    End With
                    Return Functions.UpdateinBook(BookName, Values,
                                                  Nothing, Relation.Id)
                Else
                    Throw New Exception("Invalid entity instance.")
                End If
            Catch ex As Exception
                Dim msg As String = String.Format("Error: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function
        Public Shared Function FindBy(Relation As CLS_HotelCompanyRelationInfo) As List(Of CLS_HotelCompanyRelationInfo)
            Try
                If Relation IsNot Nothing Then
                    ' p only supplies default values: a property of Relation becomes a criterion
                    ' only when it differs from what a new instance holds.
                    Dim p As New CLS_HotelCompanyRelationInfo
                    Dim sqlFilter As New StringBuilder
                    With Relation
                        ' Criteria are joined with OR, so a row matches if any one of them
                        ' matches; a Relation with only CompanyId 5 and HotelId 3 changed gives
                        ' "IdEmpresa = 5 OR IdHotel = 3".
                        If p.CompanyCode <> .CompanyCode Then
                            If Not String.IsNullOrEmpty(sqlFilter.ToString.Trim) Then sqlFilter.Append(" OR ")
                            ' LIKE '%code' matches any stored code that ends with the given text,
                            ' not only exact matches.
                            sqlFilter.Append(String.Format("{0} LIKE '%{1}'", CompanyCodeField, Funciones.sqlEscape(.CompanyCode)))
                        End If
                        If p.CompanyId <> .CompanyId Then
                            If Not String.IsNullOrEmpty(sqlFilter.ToString.Trim) Then sqlFilter.Append(" OR ")
                            sqlFilter.Append(String.Format("{0} = {1}", CompanyIdField, .CompanyId))
                        End If
                        If p.HotelId <> .HotelId Then
                            If Not String.IsNullOrEmpty(sqlFilter.ToString.Trim) Then sqlFilter.Append(" OR ")
                            sqlFilter.Append(String.Format("{0} = {1}", HotelIdField, .HotelId))
                        End If
                        If p.Id <> .Id Then
                            If Not String.IsNullOrEmpty(sqlFilter.ToString.Trim) Then sqlFilter.Append(" OR ")
                            sqlFilter.Append(String.Format("icCliente = {0}", .Id))
                        End If
                    End With 'Relation
                    ' When no property differs, the filter becomes 1=1 and every row of the book
                    ' is returned.
                    If String.IsNullOrEmpty(sqlFilter.ToString) Then sqlFilter.Append("1=1")
                    ' ORDER BY is appended to the filter text, so it lands after the WHERE
                    ' condition in the final query.
                    sqlFilter.Append(" ORDER BY Created")
                    Dim DT As DataTable = SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {1}", eBOOK.DataLayer.Functions.GetHeaderTableName("CRM_RelHotel"), sqlFilter.ToString), EVRERA.GLOBAL.CONFIG.SystemConnectionString)
                    ' With no rows the function reaches its end without a Return, so FindBy yields
                    ' Nothing rather than an empty list; callers must check for it.
                    If DT IsNot Nothing AndAlso DT.Rows.Count > 0 Then
                        Dim Lista As New List(Of CLS_HotelCompanyRelationInfo)
                        For Each Row As DataRow In DT.Rows
                            Lista.Add(GetEntityObject(Row))
                        Next
                        Return Lista
                    End If
                Else
                    Throw New Exception("Invalid entity instance.")
                End If
            Catch ex As Exception
                Dim msg As String = String.Format("Error: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function
    End Class
End Namespace
