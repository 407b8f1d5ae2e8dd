' Reads, inserts and updates one general configuration record kept in a book, and builds a
' statistics report query from the book ids stored in that record. CLS_GeneralConfigDAL maps the
' first row of the configuration book's header table onto a CLS_GeneralConfigInfo, and sends the
' same eight book-id columns back through the book insert and update helpers.
' CLS_StatisticReportsDAL loads that configuration first and resolves three header table names
' from its book ids. It then looks up one or two stat code ids and assembles a multi-line SQL
' command whose result table it returns. Every method catches any exception, writes a formatted
' message to the console and throws a new Exception carrying only that message, so the original
' exception type and stack are not passed on.
Imports System.Text

Namespace Front.DataLayer
    Public Class CLS_GeneralConfigDAL


        Public Const BookName As String = "iFrontGeneralConfig"

#Region "ATTRIBUTES"
#End Region

#Region "SELECTION"

        ''' <summary>
        ''' Returns the record from row 0 of the configuration book's header table, or a
        ''' default-constructed object when the query gives no table or no rows; GetStatisticReport
        ''' tells these two cases apart through Id &gt; 0.
        ''' </summary>
        Public Shared Function GetEntityObject() As EntityObjects.CLS_GeneralConfigInfo
            Dim CLS_GeneralConfigEO As EntityObjects.CLS_GeneralConfigInfo = Nothing
            Try
                Dim HeaderTable As String
                Dim Current_Hotel_DT As DataTable

                ' The header table name is resolved on every call and is not cached here.
                HeaderTable = eBOOK.DataLayer.Functions.GetHeaderTableName(p.a(-941406267))

                ' An empty name makes the method throw, and that exception is caught below and
                ' rewrapped with the same message format as any query failure.
                If Not String.IsNullOrEmpty(HeaderTable) Then
                    Current_Hotel_DT = Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format(p.a(-941377202), HeaderTable), PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

                    ' Only the first row is mapped and any further rows are ignored, so the table
                    ' is expected to hold a single configuration record.
                    If Current_Hotel_DT IsNot Nothing AndAlso Current_Hotel_DT.Rows.Count > 0 Then
                        ' Rows(0) always exists here, so the overload's Nothing check cannot fire
                        ' on this path.
                        CLS_GeneralConfigEO = GetEntityObject(Current_Hotel_DT.Rows(0))
                    Else
                        CLS_GeneralConfigEO = New EntityObjects.CLS_GeneralConfigInfo
                    End If
                Else
                    Throw New Exception(String.Format(p.a(-941374477), p.a(-941406267)))
                End If
            Catch ex As Exception
                ' The wrapped message replaces the original exception, so callers see only its
                ' text.
                Dim msg As String = String.Format(p.a(-941407197), ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
            Return CLS_GeneralConfigEO
        End Function

        ''' <summary>
        ''' Maps one row onto a new object: each column is read only when it is not DBNull, so a
        ''' null column leaves that property at the object's default. A value CInt cannot convert
        ''' raises an exception that is caught and rewrapped.
        ''' </summary>
        Public Shared Function GetEntityObject(ByVal Row As DataRow) As EntityObjects.CLS_GeneralConfigInfo
            Try
                If Row IsNot Nothing Then
                    Dim CLS_GeneralConfigEO As New EntityObjects.CLS_GeneralConfigInfo

                    With CLS_GeneralConfigEO
                        If Not (IsDBNull(Row(p.a(-941370214)))) Then .Id = CInt(Row(p.a(-941370214)))
                        If Not IsDBNull(Row(p.a(-941407213))) Then .Db_CapctBookId = CInt(Row(p.a(-941407213)))
                        If Not IsDBNull(Row(p.a(-941407130))) Then .Db_DatosBookId = CInt(Row(p.a(-941407130)))
                        If Not IsDBNull(Row(p.a(-941407159))) Then .Tab_EstBookId = CInt(Row(p.a(-941407159)))
                        If Not IsDBNull(Row(p.a(-941407139))) Then .Tabcia73BookId = CInt(Row(p.a(-941407139)))
                        If Not IsDBNull(Row(p.a(-941407072))) Then .Tab_htBookId = CInt(Row(p.a(-941407072)))
                        If Not IsDBNull(Row(p.a(-941407051))) Then .Tab_tcBookId = CInt(Row(p.a(-941407051)))
                        If Not IsDBNull(Row(p.a(-941407078))) Then .TabConfBookId = CInt(Row(p.a(-941407078)))
                        If Not IsDBNull(Row(p.a(-941406994))) Then .FR240010BookId = CInt(Row(p.a(-941406994)))
                    End With

                    Return CLS_GeneralConfigEO
                Else
                    ' A Nothing row is rejected, not turned into an empty object.
                    Throw New Exception(p.a(-941406991))
                End If
            Catch ex As Exception
                Dim msg As String = String.Format(p.a(-941407197), ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function

#End Region

#Region "ACTIONS"

        ''' <summary>
        ''' Sends the eight book-id columns as numeric text and returns the helper's result. Id is
        ''' not part of the list, unlike Update.
        ''' </summary>
        Public Shared Function Insert(ByVal GeneralCfg As EntityObjects.CLS_GeneralConfigInfo) As Integer
            Try
                If GeneralCfg IsNot Nothing Then
                    With GeneralCfg
                        Dim FieldValuesArr As New List(Of Common.DataLayer.CLS_FieldValues)

                        FieldValuesArr.Add(New Common.DataLayer.CLS_FieldValues(p.a(-941407213), CStr(.Db_CapctBookId), eBOOK.DataLayer.ModEnums.FieldType.Numero))
                        FieldValuesArr.Add(New Common.DataLayer.CLS_FieldValues(p.a(-941407130), CStr(.Db_DatosBookId), eBOOK.DataLayer.ModEnums.FieldType.Numero))
                        FieldValuesArr.Add(New Common.DataLayer.CLS_FieldValues(p.a(-941407159), CStr(.Tab_EstBookId), eBOOK.DataLayer.ModEnums.FieldType.Numero))
                        FieldValuesArr.Add(New Common.DataLayer.CLS_FieldValues(p.a(-941407139), CStr(.Tabcia73BookId), eBOOK.DataLayer.ModEnums.FieldType.Numero))
                        FieldValuesArr.Add(New Common.DataLayer.CLS_FieldValues(p.a(-941407072), CStr(.Tab_htBookId), eBOOK.DataLayer.ModEnums.FieldType.Numero))
                        FieldValuesArr.Add(New Common.DataLayer.CLS_FieldValues(p.a(-941407051), CStr(.Tab_tcBookId), eBOOK.DataLayer.ModEnums.FieldType.Numero))
                        FieldValuesArr.Add(New Common.DataLayer.CLS_FieldValues(p.a(-941407078), CStr(.TabConfBookId), eBOOK.DataLayer.ModEnums.FieldType.Numero))
                        FieldValuesArr.Add(New Common.DataLayer.CLS_FieldValues(p.a(-941406994), CStr(.FR240010BookId), eBOOK.DataLayer.ModEnums.FieldType.Numero))

                        ' The third argument is passed as Nothing, the same as in Update.
                        Return eBOOK.DataLayer.Functions.InsertinBook(p.a(-941406267), FieldValuesArr, Nothing)
                    End With
                Else
                    ' Update uses this same message for a Nothing argument.
                    Throw New Exception(p.a(-941375909))
                End If
            Catch ex As Exception
                Dim msg As String = String.Format(p.a(-941375860), ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function

        ''' <summary>
        ''' Builds the same column list as Insert with Id added as the first pair. It then passes Id
        ''' again, as a Long, to tell the helper which record to change.
        ''' </summary>
        Public Shared Function Update(ByVal GeneralCfg As EntityObjects.CLS_GeneralConfigInfo) As Integer
            Try
                If GeneralCfg IsNot Nothing Then
                    With GeneralCfg
                        Dim FieldValuesArr As New List(Of Common.DataLayer.CLS_FieldValues)

                        FieldValuesArr.Add(New Common.DataLayer.CLS_FieldValues(p.a(-941370214), CStr(.Id), eBOOK.DataLayer.ModEnums.FieldType.Numero))
                        FieldValuesArr.Add(New Common.DataLayer.CLS_FieldValues(p.a(-941407213), CStr(.Db_CapctBookId), eBOOK.DataLayer.ModEnums.FieldType.Numero))
                        FieldValuesArr.Add(New Common.DataLayer.CLS_FieldValues(p.a(-941407130), CStr(.Db_DatosBookId), eBOOK.DataLayer.ModEnums.FieldType.Numero))
                        FieldValuesArr.Add(New Common.DataLayer.CLS_FieldValues(p.a(-941407159), CStr(.Tab_EstBookId), eBOOK.DataLayer.ModEnums.FieldType.Numero))
                        FieldValuesArr.Add(New Common.DataLayer.CLS_FieldValues(p.a(-941407139), CStr(.Tabcia73BookId), eBOOK.DataLayer.ModEnums.FieldType.Numero))
                        FieldValuesArr.Add(New Common.DataLayer.CLS_FieldValues(p.a(-941407072), CStr(.Tab_htBookId), eBOOK.DataLayer.ModEnums.FieldType.Numero))
                        FieldValuesArr.Add(New Common.DataLayer.CLS_FieldValues(p.a(-941407051), CStr(.Tab_tcBookId), eBOOK.DataLayer.ModEnums.FieldType.Numero))
                        FieldValuesArr.Add(New Common.DataLayer.CLS_FieldValues(p.a(-941407078), CStr(.TabConfBookId), eBOOK.DataLayer.ModEnums.FieldType.Numero))
                        FieldValuesArr.Add(New Common.DataLayer.CLS_FieldValues(p.a(-941406994), CStr(.FR240010BookId), eBOOK.DataLayer.ModEnums.FieldType.Numero))

                        ' The CLng widening cannot fail, because Id is an Integer.
                        Return eBOOK.DataLayer.Functions.UpdateinBook(p.a(-941406267), FieldValuesArr, Nothing, CLng(.Id))
                    End With
                Else
                    Throw New Exception(p.a(-941375909))
                End If
            Catch ex As Exception
                Dim msg As String = String.Format(p.a(-941375772), ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function

#End Region

    End Class


    Public Class CLS_StatisticReportsDAL

        ''' <summary>
        ''' StatCode1 is required and StatCode2 is optional. An empty StatCode2 gives a report that
        ''' filters on the first code alone.
        ''' </summary>
        Public Shared Function GetStatisticReport(ByVal CloseDate As Date, ByVal HotelId As Integer, ByVal StatCode1 As String, ByVal StatCode2 As String) As DataTable
            Try

                If Not String.IsNullOrEmpty(StatCode1) Then

                    Dim FR240010Table As String = String.Empty
                    Dim TabConfTable As String = String.Empty
                    Dim TabEstTable As String = String.Empty

                    Dim StatCodeId1 As Object
                    ' Starting StatCodeId2 at 0 makes the check at 170 fail when StatCode2 is
                    ' empty, so no second-code fragments are added.
                    Dim StatCodeId2 As Object = 0

                    ' The configuration is reloaded on every report call. Its failures arrive here
                    ' already wrapped once.
                    Dim GeneralConfig As EntityObjects.CLS_GeneralConfigInfo = CLS_GeneralConfigDAL.GetEntityObject

                    ' A default object from an empty configuration table ends the report with the
                    ' exception below.
                    If GeneralConfig.Id > 0 Then

                        TabConfTable = eBOOK.DataLayer.Functions.GetHeaderTableName(GeneralConfig.TabConfBookId)
                        FR240010Table = eBOOK.DataLayer.Functions.GetHeaderTableName(GeneralConfig.FR240010BookId)
                        TabEstTable = eBOOK.DataLayer.Functions.GetHeaderTableName(GeneralConfig.Tab_EstBookId)

                        ' A missing configuration table and a missing data table both raise the
                        ' same message.
                        If Not String.IsNullOrEmpty(TabConfTable) Then

                            If Not String.IsNullOrEmpty(FR240010Table) Then

                                ' Doubling single quotes keeps the code text inside a quoted SQL
                                ' literal. HotelId is written into the command as a plain integer.
                                StatCodeId1 = Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteScalar(String.Format(p.a(-941406920), TabConfTable, StatCode1.Replace("'", "''"), HotelId), PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

                                If Not String.IsNullOrEmpty(StatCode2) Then
                                    ' The second code is resolved with the same format, table and
                                    ' hotel as the first.
                                    StatCodeId2 = Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteScalar(String.Format(p.a(-941406920), TabConfTable, StatCode2.Replace("'", "''"), HotelId), PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                                End If

                                ' ExecuteScalar gives Nothing when no row matches, and IsNumeric
                                ' is False for DBNull. For example, a scalar of 12 passes, while
                                ' Nothing, 0 or a negative id leads to the exception at 209.
                                If StatCodeId1 IsNot Nothing AndAlso IsNumeric(StatCodeId1) AndAlso CInt(StatCodeId1) > 0 Then
                                    ' Both ids go through the same format, so the first-code and
                                    ' second-code fragments have matching shapes.
                                    Dim CodIdS1 As String = String.Format(p.a(-941406904), StatCodeId1)

                                    Dim CodIdS2 As String = String.Empty
                                    If Not StatCodeId2 Is Nothing AndAlso IsNumeric(StatCodeId2) AndAlso CInt(StatCodeId2) > 0 Then
                                        CodIdS2 = String.Format(p.a(-941406904), StatCodeId2)
                                    End If

                                    ' DataWhere is reused in the field list, the select lines and
                                    ' the hotel filter, so all three refer to the first code the
                                    ' same way.
                                    Dim DataWhere As String = String.Format(p.a(-941406882), FR240010Table, CodIdS1)
                                    Dim Data_Cod2Where As String = String.Empty

                                    Dim DataFields As New StringBuilder(String.Format(p.a(-941406801), DataWhere))
                                    ' This builder begins with the same text as DataWhere but is a
                                    ' separate builder. Only it gets the join fragment for the
                                    ' second code.
                                    Dim DataJoinFields As New StringBuilder(String.Format(p.a(-941406882), FR240010Table, CodIdS1))

                                    ' Both second-code additions depend on CodIdS2 being
                                    ' non-empty, so they are either both present or both absent.
                                    If Not String.IsNullOrEmpty(CodIdS2) Then
                                        Data_Cod2Where = String.Format(p.a(-941406882), FR240010Table, CodIdS2)
                                        DataFields.Append(String.Format(p.a(-941406788), Data_Cod2Where))
                                        DataJoinFields.Append(String.Format(p.a(-941406842), FR240010Table, CodIdS2))
                                    End If

                                    ' Each fragment is added with AppendLine, so every piece of
                                    ' the statement ends on its own line.
                                    Dim SQLStr As New StringBuilder

                                    SQLStr.AppendLine(String.Format(p.a(-941406826), TabEstTable))
                                    SQLStr.AppendLine(String.Format(p.a(-941406724), DataWhere, TabEstTable))
                                    ' Every date fragment formats CloseDate with the same format
                                    ' string, so the date comparisons all see the same text.
                                    SQLStr.AppendLine(String.Format(p.a(-941406764), FR240010Table, Format(CloseDate, p.a(-941359493))))
                                    SQLStr.AppendLine(String.Format(p.a(-941409706), FR240010Table, Format(CloseDate, p.a(-941359493))))
                                    SQLStr.AppendLine(String.Format(p.a(-941409582), FR240010Table, Format(CloseDate, p.a(-941359493))))
                                    SQLStr.AppendLine(String.Format(p.a(-941409456), FR240010Table, Format(CloseDate, p.a(-941359493))))
                                    SQLStr.AppendLine(String.Format(p.a(-941409326), FR240010Table, Format(CloseDate, p.a(-941359493))))
                                    ' These lines use only the data table name, with no date or
                                    ' code values.
                                    SQLStr.AppendLine(String.Format(p.a(-941410222), FR240010Table))
                                    SQLStr.AppendLine(String.Format(p.a(-941410124), FR240010Table))
                                    SQLStr.AppendLine(String.Format(p.a(-941410072), FR240010Table))
                                    SQLStr.AppendLine(String.Format(p.a(-941410106), FR240010Table))
                                    SQLStr.AppendLine(String.Format(p.a(-941409992), FR240010Table))
                                    SQLStr.AppendLine(String.Format(p.a(-941375056), FR240010Table))
                                    SQLStr.AppendLine(String.Format(p.a(-941410031), TabEstTable))
                                    ' The hotel filter combines the statistics table, the
                                    ' first-code fragment and HotelId.
                                    SQLStr.AppendLine(String.Format(p.a(-941409922), TabEstTable, DataWhere, HotelId))
                                    SQLStr.AppendLine(String.Format(p.a(-941409864), FR240010Table, Format(CloseDate, p.a(-941359493))))
                                    SQLStr.AppendLine(String.Format(p.a(-941409847), FR240010Table, HotelId))
                                    ' The join fragment receives everything accumulated in
                                    ' DataJoinFields, including the second code when present.
                                    SQLStr.AppendLine(String.Format(p.a(-941409836), TabEstTable, DataJoinFields.ToString, FR240010Table))

                                    ' The result table is returned as the helper produces it, with
                                    ' no check for empty results.
                                    Return Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(SQLStr.ToString, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                                Else
                                    ' This is reached when the first stat code is not found or its
                                    ' id is not positive.
                                    Throw New Exception(p.a(-941408768))
                                End If
                            Else
                                Throw New Exception(p.a(-941408698))
                            End If
                        Else
                            Throw New Exception(p.a(-941408698))
                        End If
                    Else
                        ' This is reached when the configuration record is missing.
                        Throw New Exception(p.a(-941408519))
                    End If
                Else
                    ' An empty or Nothing StatCode1 fails before any database access.
                    Throw New Exception(p.a(-941408501))
                End If

            Catch ex As Exception
                ' A failure that started inside GetEntityObject reaches the caller wrapped twice,
                ' once with each message format.
                Dim msg As String = String.Format(p.a(-941408433), ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function

    End Class


End Namespace
