' Reads, writes and deletes field configuration rows for the dbCONF_CAPTURAScampos book, with each
' row grouped under a configuration id. GetFieldsConfiguration queries the book's table for one
' configuration id and passes each returned row through FillRSInfo to build a
' CLS_PolicyFieldConfigInfo. Insert and Update go the other way: they flatten an info object into
' a CLS_FieldValues list and hand it to the Functions book helpers. ClearFields deletes every row
' for a configuration id. The direct SQL methods share the ConnectionString set in the
' constructor, and all methods share BookName. Boolean flags are stored as 1 or 0 and read back by
' comparing the text with "1".
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.PROCNASA.DataAccess
Namespace eBook.DataLayer.InternalBooks
Public Class CLS_PolicyFieldConfigDAL
    ''' <summary>
    ''' Reads and deletes resolve the table through GetHeaderTableName(BookName), while writes pass
    ''' BookName to the Functions helpers, so every operation targets the same book.
    ''' </summary>
    Public Const BookName As String = "dbCONF_CAPTURAScampos"
    '================================================================
    '================================================================
    Public Property ConnectionString As String
    ''' <summary>
    ''' If the global config is missing or its connection string is empty, ConnectionString stays
    ''' Nothing unless a caller assigns the public property before running a query.
    ''' </summary>
    Public Sub New()
        If Not PROCNASA.GLOBAL.CONFIG Is Nothing Then
            If Not String.IsNullOrEmpty(PROCNASA.GLOBAL.CONFIG.SystemConnectionString) Then
                ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString
            End If
        End If
    End Sub
    '================================================================
    '================================================================
    Private Function FillRSInfo(ByVal DR As DataRow) As CLS_PolicyFieldConfigInfo
        ' Any failure, including a Nothing row, is rethrown as a new Exception that carries only
        ' the original message.
        Try
            If Not DR Is Nothing Then
                Dim TempObject As CLS_PolicyFieldConfigInfo
                '----------------------------------------------
                TempObject = New CLS_PolicyFieldConfigInfo
                With TempObject
                    ' When ConfigurationId or Id is DBNull, the property is left unassigned. The
                    ' text fields take whatever ToString gives for the column, trimmed.
                    If Not IsDBNull(DR(Fields.cfg_idconfig)) Then
                        .ConfigurationId = DR(Fields.cfg_idconfig)
                    End If
                    .FieldName = DR(Fields.cfg_fieldname).ToString.Trim
                    .FieldType = DR(Fields.cfg_fieldtype).ToString.Trim
                    .SectionType = DR(Fields.cfg_sectiontype).ToString.Trim
                    ' A flag is set only when the trimmed text is exactly "1", so " 1 " gives
                    ' True. Values such as "0", "true" or DBNull leave the flag unchanged.
                    If DR(Fields.cfg_charge).ToString.Trim = "1" Then .IsCharge = True
                    If DR(Fields.cfg_credit).ToString.Trim = "1" Then .IsCredit = True
                    If DR(Fields.cfg_groupfield).ToString.Trim = "1" Then .IsGroup = True
                    If DR(Fields.cfg_isidcaptura).ToString.Trim = "1" Then .IsIdCaptura = True
                    If Not IsDBNull(DR(SystemFields.ID)) Then
                        .Id = DR(SystemFields.ID)
                    End If
                End With
                Return TempObject
            Else
                Throw New Exception("DataRow no puede ser nulo")
            End If
            '----------------------------------------------
        Catch ex As Exception
            Dim msg = String.Format("Ocurrio un error al generar objeto de la BD {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function
    '================================================================
    '================================================================
    Public Function GetFieldsConfiguration(ByVal ConfigurationId As String) As List(Of CLS_PolicyFieldConfigInfo)
        Try
            Dim dtResult As DataTable
            Dim TableName As String
            ' ConfigurationId is a String, so VB converts it to a number for this comparison. "5"
            ' runs the query. "0" or "-3" skips it and reaches Return Nothing. Text that is not
            ' numeric throws, and the Catch below wraps the error.
            If ConfigurationId > 0 Then
                TableName = GetHeaderTableName(BookName)
                ' The id is placed directly into the SQL text. SELECT * brings back both the
                ' config columns and the SystemFields.ID column that FillRSInfo reads.
                dtResult = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {1}={2}", TableName, Fields.cfg_idconfig, ConfigurationId), ConnectionString)
                '----------------------------------------------
                Dim DataResult As New List(Of CLS_PolicyFieldConfigInfo)
                ' A positive id with no matching rows returns an empty list, which is not the same
                ' result as the Nothing returned for a non-positive id.
                If Not dtResult Is Nothing AndAlso dtResult.Rows.Count > 0 Then
                    For Each DRow As DataRow In dtResult.Rows
                        DataResult.Add(FillRSInfo(DRow))
                    Next
                End If
                '----------------------------------------------
                Return DataResult
            End If
        Catch ex As Exception
            Dim msg = String.Format("Ocurrio un error al generar objeto de la BD {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
        Return Nothing
    End Function
    '================================================================
    '================================================================
    Public Function Insert(ByVal PolicyFieldConfigInfo As CLS_PolicyFieldConfigInfo) As Integer
        ' Builds the same field list as Update but without the ID field. The result comes straight
        ' from Functions.InsertinBook.
        Dim FieldValues As New List(Of CLS_FieldValues)
        Dim _fieldInfo As CLS_PolicyFieldConfigInfo = PolicyFieldConfigInfo
        '----------------------------------------------
        FieldValues.Add(New CLS_FieldValues(Fields.cfg_idconfig, _fieldInfo.ConfigurationId, ModEnums.FieldType.Numero))
        '----------------------------------------------
        FieldValues.Add(New CLS_FieldValues(Fields.cfg_fieldname, _fieldInfo.FieldName, ModEnums.FieldType.Texto))
        FieldValues.Add(New CLS_FieldValues(Fields.cfg_fieldtype, _fieldInfo.FieldType, ModEnums.FieldType.Texto))
        ' IIf yields 1 or 0 as an Object, and the value is tagged Texto. That matches the text
        ' comparison with "1" in FillRSInfo.
        FieldValues.Add(New CLS_FieldValues(Fields.cfg_charge, IIf(_fieldInfo.IsCharge, 1, 0), ModEnums.FieldType.Texto))
        FieldValues.Add(New CLS_FieldValues(Fields.cfg_credit, IIf(_fieldInfo.IsCredit, 1, 0), ModEnums.FieldType.Texto))
        FieldValues.Add(New CLS_FieldValues(Fields.cfg_groupfield, IIf(_fieldInfo.IsGroup, 1, 0), ModEnums.FieldType.Texto))
        FieldValues.Add(New CLS_FieldValues(Fields.cfg_isidcaptura, IIf(_fieldInfo.IsIdCaptura, 1, 0), ModEnums.FieldType.Texto))
        FieldValues.Add(New CLS_FieldValues(Fields.cfg_sectiontype, _fieldInfo.SectionType, ModEnums.FieldType.Texto))
        Return Functions.InsertinBook(BookName, FieldValues, Nothing)
    End Function
    '================================================================
    '================================================================
    Public Function Update(ByVal PolicyFieldConfigInfo As CLS_PolicyFieldConfigInfo) As Long
        Dim FieldValues As New List(Of CLS_FieldValues)
        Dim _fieldInfo As CLS_PolicyFieldConfigInfo = PolicyFieldConfigInfo
        '----------------------------------------------
        FieldValues.Add(New CLS_FieldValues(Fields.cfg_idconfig, _fieldInfo.ConfigurationId, ModEnums.FieldType.Numero))
        '----------------------------------------------
        FieldValues.Add(New CLS_FieldValues(Fields.cfg_fieldname, _fieldInfo.FieldName, ModEnums.FieldType.Texto))
        FieldValues.Add(New CLS_FieldValues(Fields.cfg_fieldtype, _fieldInfo.FieldType, ModEnums.FieldType.Texto))
        FieldValues.Add(New CLS_FieldValues(Fields.cfg_charge, IIf(_fieldInfo.IsCharge, 1, 0), ModEnums.FieldType.Texto))
        FieldValues.Add(New CLS_FieldValues(Fields.cfg_credit, IIf(_fieldInfo.IsCredit, 1, 0), ModEnums.FieldType.Texto))
        FieldValues.Add(New CLS_FieldValues(Fields.cfg_groupfield, IIf(_fieldInfo.IsGroup, 1, 0), ModEnums.FieldType.Texto))
        FieldValues.Add(New CLS_FieldValues(Fields.cfg_isidcaptura, IIf(_fieldInfo.IsIdCaptura, 1, 0), ModEnums.FieldType.Texto))
        FieldValues.Add(New CLS_FieldValues(Fields.cfg_sectiontype, _fieldInfo.SectionType, ModEnums.FieldType.Texto))
        ' Update adds the ID as a field and also passes Math.Abs(Id) as the row key. For example,
        ' Id -7 sends the field value -7 with key 7.
        FieldValues.Add(New CLS_FieldValues(SystemFields.ID, _fieldInfo.Id, ModEnums.FieldType.Numero))
        Return Functions.UpdateinBook(BookName, FieldValues, Nothing, Math.Abs(_fieldInfo.Id))
    End Function
    '================================================================
    '================================================================
    Public Function ClearFields(ByVal ConfigurationId As Integer) As Boolean
        Try
            Dim TableName As String
            TableName = GetHeaderTableName(BookName)
            ' Deletes every row that has this configuration id. True is returned whenever the
            ' command does not throw, even when zero rows were deleted.
            SqlHelper.ExecuteNonQuery(String.Format("DELETE FROM {0} WHERE {1}={2}", TableName, Fields.cfg_idconfig, ConfigurationId), ConnectionString)
            Return True
        Catch ex As Exception
            ' As in the other methods, the error reaches the caller as a new Exception built from
            ' the original message only.
            Dim msg = String.Format("Ocurrio un error al generar objeto de la BD {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function
    '================================================================
End Class
End Namespace
