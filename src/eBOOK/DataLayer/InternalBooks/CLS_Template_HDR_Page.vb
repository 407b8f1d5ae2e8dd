' Reads and writes template header pages in the book named by BookName, turning each row into a
' CLS_TemplateHeaderPageInfo. Reads get the table name from Functions.GetHeaderTableName and run
' SELECT text. They then pass every row through GetEntityObject(Row), so the column-to-property
' mapping lives in one place. Writes build a list of CLS_FieldValues and hand it to
' Functions.InsertinBook or UpdateinBook, which take the book name rather than the table. Each
' public method catches any failure, writes the message to the console and throws a new exception
' whose message is prefixed with a method label.
Imports System.Text
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL

Namespace eBook.DataLayer.InternalBooks

Public Class CLS_Template_HDR_Page

    ''' <summary>
    ''' Used by the read methods to look up the header table and passed to the insert and update
    ''' helpers as the book name, so changing it moves reads and writes together.
    ''' </summary>
    Public Const BookName As String = "TemplatePages_Sist"

#Region "GetEntityObject"

    ''' <summary>
    ''' Loads one page by its key and returns Nothing when no row matches. An empty table name
    ''' throws 'Table not found', which the catch below wraps, so callers see for example
    ''' 'GetEntityObject: Table not found: '.
    ''' </summary>
    Public Overloads Shared Function GetEntityObject(PageId As Integer) As CLS_TemplateHeaderPageInfo

        Dim result As CLS_TemplateHeaderPageInfo = Nothing

        Try

            Dim _Dt As DataTable
            Dim _SQL As String
            Dim _TemplatePages As String = Functions.GetHeaderTableName(BookName)
            If Not String.IsNullOrEmpty(_TemplatePages) Then

                ' PageId is an Integer, so it is formatted straight into the text without quotes.
                _SQL = String.Format("SELECT * FROM {0} WHERE {1} = {2}",
                                     _TemplatePages,
                                     Semantica.KEY_ID,
                                     PageId)

                _Dt = SQLDisconectedSchema.ExecuteDatatable(_SQL, CONFIG.SystemConnectionString)

                If Not _Dt Is Nothing AndAlso _Dt.Rows.Count > 0 Then
                    ' Only the first row is used. Mapping goes to the DataRow overload, whose
                    ' failures arrive here already prefixed, which gives messages like
                    ' 'GetEntityObject: GetEntityObject: Page is nothing'.
                    result = GetEntityObject(_Dt.Rows(0))
                End If
            Else
                Throw New Exception(String.Format("Table not found: {0}", _TemplatePages))
            End If
        Catch ex As Exception
            ' Only the message is carried over: the new exception has no inner exception, so the
            ' original exception type and stack trace are not passed on.
            Dim msg As String = String.Format("GetEntityObject: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Maps a single row to an entity. The key column is required, while the template and order
    ''' columns may be DBNull and then keep whatever a new CLS_TemplateHeaderPageInfo starts with.
    ''' </summary>
    Public Overloads Shared Function GetEntityObject(Row As DataRow) As CLS_TemplateHeaderPageInfo

        Dim result As CLS_TemplateHeaderPageInfo = Nothing

        Try

            If Row IsNot Nothing Then

                Dim Page As New CLS_TemplateHeaderPageInfo

                With Page

                    ' CInt on a DBNull key throws, so a row without a key fails the whole mapping
                    ' instead of producing a partial entity.
                    .Id = CInt(Row(Semantica.KEY_ID))

                    If Not IsDBNull(Row(Semantica.KEY_ID_Template)) Then
                        .TemplateId = CInt(Row(Semantica.KEY_ID_Template))
                    End If

                    ' DBNull.ToString gives an empty string, so these two text columns need no
                    ' null check. Name comes from Nombre_Pagina and Description from
                    ' Numero_Pagina_Txt.
                    .Name = Row(Semantica.Nombre_Pagina).ToString.Trim
                    .Description = Row(Semantica.Numero_Pagina_Txt).ToString.Trim

                    If Not IsDBNull(Row(Semantica.numero_pagina)) Then
                        .Order = CInt(Row(Semantica.numero_pagina))
                    End If

                End With

                result = Page

            Else
                Throw New Exception("Page is nothing")
            End If

        Catch ex As Exception
            Dim msg As String = String.Format("GetEntityObject: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try

        Return result

    End Function

#End Region

#Region "Insert"

    ''' <summary>
    ''' Adds a page and returns whatever Functions.InsertinBook gives back. The key column is not
    ''' among the fields sent, so any Id already on the entity plays no part here.
    ''' </summary>
    Public Shared Function Insert(Page As CLS_TemplateHeaderPageInfo) As Integer

        Dim result As Integer

        Try

            If Page IsNot Nothing Then

                Dim listEnt As New List(Of CLS_FieldValues)
                With Page
                    listEnt.Add(New CLS_FieldValues(Semantica.Numero_Pagina_Txt, .Description, ModEnums.FieldType.Texto))
                    listEnt.Add(New CLS_FieldValues(Semantica.Nombre_Pagina, .Name, ModEnums.FieldType.Texto))
                    ' Order and TemplateId are always sent, even when still at their defaults, so
                    ' an unset order or template is written as that default value.
                    listEnt.Add(New CLS_FieldValues(Semantica.numero_pagina, .Order, ModEnums.FieldType.Numero))
                    listEnt.Add(New CLS_FieldValues(Semantica.KEY_ID_Template, .TemplateId, ModEnums.FieldType.Numero))
                End With

                result = Functions.InsertinBook(BookName, listEnt, Nothing)

            Else
                Throw New Exception("Page is nothing")
            End If

        Catch ex As Exception
            Dim msg As String = String.Format("Insert: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try

        Return result

    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Sends every field of the page, the key included, and returns the result of
    ''' Functions.UpdateinBook.
    ''' </summary>
    Public Shared Function Update(Page As CLS_TemplateHeaderPageInfo) As Integer

        Dim result As Integer

        Try

            If Page IsNot Nothing Then

                Dim listEnt As New List(Of CLS_FieldValues)
                With Page

                    listEnt.Add(New CLS_FieldValues(Semantica.KEY_ID,
                                                    .Id,
                                                    ModEnums.FieldType.Numero))

                    listEnt.Add(New CLS_FieldValues(Semantica.Numero_Pagina_Txt,
                                                    .Description,
                                                    ModEnums.FieldType.Texto))

                    listEnt.Add(New CLS_FieldValues(Semantica.Nombre_Pagina,
                                                    .Name,
                                                    ModEnums.FieldType.Texto))

                    listEnt.Add(New CLS_FieldValues(Semantica.numero_pagina,
                                                    .Order,
                                                    ModEnums.FieldType.Numero))

                    listEnt.Add(New CLS_FieldValues(Semantica.KEY_ID_Template,
                                                    .TemplateId,
                                                    ModEnums.FieldType.Numero))

                End With

                ' The row is chosen by the absolute value of Id, so a page with Id -7 updates row
                ' 7 while the KEY_ID entry in the field list still holds -7.
                result = Functions.UpdateinBook(BookName,
                                                listEnt,
                                                Nothing,
                                                Math.Abs(Page.Id))

            Else
                Throw New Exception("Page is nothing")
            End If

        Catch ex As Exception
            Dim msg As String = String.Format("Insert: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try

        Return result

    End Function

#End Region

#Region "FindBy"

    ''' <summary>
    ''' Works as query by example: each property whose value differs from a newly built
    ''' CLS_TemplateHeaderPageInfo becomes an equality filter, and properties left at their defaults
    ''' add no filter. Returns Nothing, not an empty list, when no row matches or the table name is
    ''' empty; unlike the key lookup, an empty table name does not throw here.
    ''' </summary>
    Public Overloads Shared Function FindBy(Page As CLS_TemplateHeaderPageInfo) As List(Of CLS_TemplateHeaderPageInfo)

        Dim result As List(Of CLS_TemplateHeaderPageInfo) = Nothing

        Try

            If Page IsNot Nothing Then

                Dim _TemplatePages As String = Functions.GetHeaderTableName(BookName)
                If Not String.IsNullOrEmpty(_TemplatePages) Then

                    Dim Pg As New CLS_TemplateHeaderPageInfo

                    ' Starting with 1=1 lets each condition below begin with AND whether or not an
                    ' earlier one was added; when no property differs, every page is returned.
                    Dim WHERE As New StringBuilder("WHERE 1=1 ")

                    With Page

                        ' Text is compared ignoring case and surrounding spaces, so a value that
                        ' differs from the default only in those ways adds no filter. When it does
                        ' differ, the untrimmed value goes through sqlEscape.
                        If Not Pg.Description.Trim.ToUpper = .Description.Trim.ToUpper Then
                            WHERE.Append(String.Format(" AND {0} = '{1}'", Semantica.Numero_Pagina_Txt, sqlEscape(Page.Description)))
                        End If

                        If Not Pg.Id = .Id Then
                            WHERE.Append(String.Format(" AND {0} = {1}", Semantica.KEY_ID, sqlEscape(CStr(Page.Id))))
                        End If

                        If Not Pg.Name.Trim.ToUpper = .Name.Trim.ToUpper Then
                            WHERE.Append(String.Format(" AND {0} = '{1}'", Semantica.Nombre_Pagina, sqlEscape(Page.Name)))
                        End If

                        If Not Pg.Order = .Order Then
                            WHERE.Append(String.Format(" AND {0} = {1}", Semantica.numero_pagina, sqlEscape(CStr(Page.Order))))
                        End If

                        If Not Pg.TemplateId = .TemplateId Then
                            WHERE.Append(String.Format(" AND {0} = {1}", Semantica.KEY_ID_Template, sqlEscape(CStr(Page.TemplateId))))
                        End If

                    End With

                    Dim _Dt As DataTable

                    Dim SQL As String
                    ' For example, a probe with only TemplateId set to 5 selects the rows whose
                    ' KEY_ID_Template column equals 5, sorted by the numero_pagina column, so
                    ' pages come back in page order.
                    SQL = String.Format("SELECT * FROM {0} {1} ORDER BY {2}",
                                        _TemplatePages,
                                        WHERE.ToString,
                                        Semantica.numero_pagina)

                    _Dt = SqlHelper.ExecuteDatatable(SQL, CONFIG.SystemConnectionString)
                    If Not _Dt Is Nothing AndAlso _Dt.Rows.Count > 0 Then
                        Dim _List As New List(Of CLS_TemplateHeaderPageInfo)
                        For Each Row As DataRow In _Dt.Rows
                            ' Every row goes through the DataRow overload, so one row that cannot
                            ' be mapped makes the whole search fail.
                            _List.Add(GetEntityObject(Row))
                        Next
                        result = _List
                    End If

                End If
            Else
                Throw New Exception("Page is nothing")
            End If

        Catch ex As Exception
            ' This prefix is added on top of any 'GetEntityObject:' prefix raised while mapping
            ' rows.
            Dim msg As String = String.Format("FindBy: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try

        Return result

    End Function

#End Region

End Class
End Namespace
