' Reads and writes field configuration records (caption, field name, width, cube id, format
' string, format type, area) in a book's header table through shared methods. GetEntityObject(Id)
' resolves the table name, queries it by id using the system connection string, and passes the
' first row to GetEntityObject(Row), which maps the columns onto a CLS_OLAPCubeFieldsCfgInfo.
' FindBy builds a filter from the properties of a probe object that differ from a freshly
' constructed instance, runs the query, and maps each returned row the same way. Insert and Update
' pack the entity's properties into CLS_FieldValues lists and hand them to Functions.InsertinBook
' or Functions.UpdateinBook. Every method catches any exception, writes a message to the console
' and throws again.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.PROCNASA.GLOBAL
Imports System.Text
Imports LORVAVEX.PROCNASA

Namespace eBOOK.DataLayer.InternalBooks
Public Class CLS_OLAPCubeFieldCfg
    Public Const BookName As String = "eOLAPCubeField_Sist"
    ''' <summary>
    '''   Retorna el EntityObject de la consulta generada con el ID suministrado.
    ''' </summary>
    ''' <param name="Id">Identificador a usar en la consulta.</param>
    ''' <returns>EntityObject</returns>
    ''' <remarks>
    '''   Id: NASALAB-645
    ''' </remarks>
    Public Shared Function GetEntityObject(ByVal [Id] As Long) As CLS_OLAPCubeFieldsCfgInfo
        ' Nothing is the result when the table name cannot be resolved or no row matches, so
        ' callers must check for Nothing before using the entity.
        GetEntityObject = Nothing

        Try
            ' An empty table name skips the query and leaves the result Nothing instead of raising
            ' an error, unlike FindBy.
            Dim strTableName As String = Functions.GetHeaderTableName(p.a(-941511597))
            Dim datTable As DataTable

            If Not String.IsNullOrEmpty(strTableName) Then
                ' The query format receives the table name, the id column name and the Id value,
                ' in that order.
                datTable = Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format(p.a(-941483517), strTableName, p.a(-941370214), Id), CONFIG.SystemConnectionString)

                If Not datTable Is Nothing Then
                    ' Only the first matching row is mapped through the DataRow overload; any
                    ' further rows are ignored.
                    If datTable.Rows.Count > 0 Then GetEntityObject = GetEntityObject(datTable.Rows(0))
                End If
            End If
        Catch ex As Exception
            Console.WriteLine(String.Format(p.a(-941511495), ex.Message))

            ' The same exception object is rethrown after logging, so callers still receive its
            ' type and message.
            Throw ex
        End Try
    End Function

    ''' <summary>
    '''   Crear y devolver un EntityObject por cada resultado que se genere
    '''   en la consulta.
    ''' </summary>
    ''' <param name="Row">Fila obtenida desde la base de datos.</param>
    ''' <returns>EntityObject</returns>
    ''' <remarks>
    '''   Id: NASALAB-645
    ''' </remarks>
    Public Shared Function GetEntityObject( _
        ByVal [Row] As DataRow _
    ) As CLS_OLAPCubeFieldsCfgInfo
        Try
            ' A new entity starts with its default values, so a guarded numeric column that holds
            ' DBNull leaves the default in place.
            Dim [_object] As New CLS_OLAPCubeFieldsCfgInfo

            If Not [Row] Is Nothing Then
                With [_object]
                    ' Numeric columns are checked for DBNull first because CInt cannot convert
                    ' DBNull and would throw.
                    If Not IsDBNull(Row(p.a(-941370214))) Then .Id = CInt(Row(p.a(-941370214)))
                    ' Text columns are not checked: DBNull.ToString returns an empty string, which
                    ' Trim leaves empty.
                    .Caption = Row(p.a(-941511447)).ToString.Trim
                    .FieldName = Row(p.a(-941462164)).ToString.Trim
                    If Not IsDBNull(Row(p.a(-941444079))) Then .Width = CInt(Row(p.a(-941444079)))
                    If Not IsDBNull(Row(p.a(-941511429))) Then .OLAPCubeId = CInt(Row(p.a(-941511429)))
                    .formatString = Row(p.a(-941511478)).ToString.Trim
                    If Not IsDBNull(Row(p.a(-941511457))) Then .formatType = CInt(Row(p.a(-941511457)))
                    If Not IsDBNull(Row(p.a(-941511378))) Then .area = CInt(Row(p.a(-941511378)))
                End With
                GetEntityObject = [_object]
            Else
                ' A Nothing row counts as an error rather than producing an empty entity; the
                ' catch below logs it and rethrows it.
                Throw New Exception(p.a(-941361783))
            End If
        Catch ex As Exception
            Console.WriteLine(String.Format(p.a(-941511495), ex.Message))

            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Inserta un registro de configuración de campo del cubo OLAP.
    ''' </summary>
    ''' <param name="FieldCfgInfo">Configuración del campo a insertar.</param>
    Public Shared Function Insert( _
        ByVal FieldCfgInfo As Entityobjects.InternalBooks.CLS_OLAPCubeFieldsCfgInfo _
    ) As Integer
        Try
            ' Insert sends every mapped column except Id, while Update adds Id as its first
            ' column.
            Dim columnValues As New List(Of CLS_FieldValues)


            With FieldCfgInfo
                columnValues.Add(New CLS_FieldValues(p.a(-941511447), .Caption, FieldType.Texto))
                columnValues.Add(New CLS_FieldValues(p.a(-941462164), .FieldName, FieldType.Texto))
                columnValues.Add(New CLS_FieldValues(p.a(-941511429), .OLAPCubeId, FieldType.Numero))
                columnValues.Add(New CLS_FieldValues(p.a(-941444079), .Width, FieldType.Numero))
                columnValues.Add(New CLS_FieldValues(p.a(-941511478), .formatString, FieldType.Texto))
                columnValues.Add(New CLS_FieldValues(p.a(-941511457), .formatType, FieldType.Numero))
                columnValues.Add(New CLS_FieldValues(p.a(-941511378), .area, FieldType.Numero))

                Return Functions.InsertinBook(p.a(-941511597), columnValues, Nothing)
            End With
        Catch ex As Exception
            ' The new exception carries only the formatted message, so the caught exception is not
            ' attached as its inner exception.
            Dim strError As String = String.Format(p.a(-941511365), ex.Message)
            Console.WriteLine(strError)
            Throw New Exception(strError)
        End Try

    End Function
    ''' <summary>
    ''' Actualiza un registro de configuración de campo del cubo OLAP.
    ''' </summary>
    ''' <param name="FieldCfgInfo">Configuración del campo a actualizar.</param>
    Public Shared Function Update(ByVal FieldCfgInfo As Entityobjects.InternalBooks.CLS_OLAPCubeFieldsCfgInfo) As Long
        Try
            Dim columnValues As New List(Of CLS_FieldValues)


            With FieldCfgInfo
                ' Id is sent as a column value and is also passed separately to UpdateinBook as
                ' the key of the record to update.
                columnValues.Add(New CLS_FieldValues(p.a(-941370214), .Id, FieldType.Numero))
                columnValues.Add(New CLS_FieldValues(p.a(-941511447), .Caption, FieldType.Texto))
                columnValues.Add(New CLS_FieldValues(p.a(-941462164), .FieldName, FieldType.Texto))
                columnValues.Add(New CLS_FieldValues(p.a(-941511429), .OLAPCubeId, FieldType.Numero))
                columnValues.Add(New CLS_FieldValues(p.a(-941444079), .Width, FieldType.Numero))
                columnValues.Add(New CLS_FieldValues(p.a(-941511478), .formatString, FieldType.Texto))
                columnValues.Add(New CLS_FieldValues(p.a(-941511457), .formatType, FieldType.Numero))
                columnValues.Add(New CLS_FieldValues(p.a(-941511378), .area, FieldType.Numero))


                Return Functions.UpdateinBook(p.a(-941511597), columnValues, Nothing, .Id)
            End With
        Catch ex As Exception
            Dim strError As String = String.Format(p.a(-941511325), ex.Message)
            Console.WriteLine(strError)
            Throw New Exception(strError)
        End Try


    End Function

    ''' <summary>
    '''   Buscar registros relacionados con los criterios suministrados.
    ''' </summary>
    ''' <param name="FieldCfgInfo">CLS_OLAPCubeFieldsCfgInfo.</param>
    ''' <returns>List(Of CLS_OLAPCubeFieldsCfgInfo)</returns>
    Public Shared Function FindBy( _
        ByVal FieldCfgInfo As CLS_OLAPCubeFieldsCfgInfo _
    ) As List(Of CLS_OLAPCubeFieldsCfgInfo)
        ' Stays Nothing when the query returns no rows, so the method gives either Nothing or a
        ' non-empty list, never an empty one.
        FindBy = Nothing

        Try
            If Not FieldCfgInfo Is Nothing Then
                Dim strTableName As String = Functions.GetHeaderTableName(p.a(-941511597))
                Dim datTable As DataTable
                ' A missing table name raises an error here, whereas GetEntityObject(Id) quietly
                ' returns Nothing in the same case.
                If String.IsNullOrEmpty(strTableName) Then Throw New Exception(String.Format(p.a(-941379094), p.a(-941511597)))

                ' current is a default instance used as a baseline: a property becomes a filter
                ' term only if its value differs from the default. For example, a probe with only
                ' OLAPCubeId set to 7 yields a single term on the cube id column. Caption and
                ' FieldName are compared after trimming and upper-casing.
                Dim current As New CLS_OLAPCubeFieldsCfgInfo
                Dim strFilter As New StringBuilder
                With FieldCfgInfo
                    If .Caption.Trim.ToUpper <> current.Caption.Trim.ToUpper Then
                        ' The separator is added only when the filter already has text, so the
                        ' first term never starts with a separator.
                        If strFilter.ToString.Trim <> String.Empty Then strFilter.Append(p.a(-941363866))
                        ' Text values pass through Funciones.sqlEscape and use a different format
                        ' from the numeric terms below.
                        strFilter.Append(String.Format(p.a(-941366891), p.a(-941511447), Funciones.sqlEscape(.Caption)))
                    End If
                    If .FieldName.Trim.ToUpper <> current.FieldName.Trim.ToUpper Then
                        If strFilter.ToString.Trim <> String.Empty Then strFilter.Append(p.a(-941363866))
                        strFilter.Append(String.Format(p.a(-941366891), p.a(-941462164), Funciones.sqlEscape(.FieldName)))
                    End If
                    ' formatString, formatType and area are never turned into filter terms, so
                    ' they have no effect on the search.
                    If .Id <> current.Id Then
                        If strFilter.ToString.Trim <> String.Empty Then strFilter.Append(p.a(-941363866))
                        strFilter.Append(String.Format(p.a(-941363854), p.a(-941370214), .Id))
                    End If
                    If .OLAPCubeId <> current.OLAPCubeId Then
                        If strFilter.ToString.Trim <> String.Empty Then strFilter.Append(p.a(-941363866))
                        strFilter.Append(String.Format(p.a(-941363854), p.a(-941511429), .OLAPCubeId))
                    End If
                    If .Width <> current.Width Then
                        If strFilter.ToString.Trim <> String.Empty Then strFilter.Append(p.a(-941363866))
                        strFilter.Append(String.Format(p.a(-941363854), p.a(-941444079), .Width))
                    End If
                End With
                ' An id-column term is always appended last, after a separator when earlier terms
                ' exist, so the filter text is never empty, even for an all-default probe.
                If strFilter.ToString.Trim <> String.Empty Then strFilter.Append(p.a(-941363866))
                strFilter.Append(String.Format(p.a(-941501585), p.a(-941370214)))
                ' The query format receives the table name and the built filter text.
                datTable = Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format(p.a(-941359867), strTableName, strFilter.ToString), CONFIG.SystemConnectionString)

                If Not datTable Is Nothing Then
                    If datTable.Rows.Count > 0 Then
                        Dim tmpReturn As New List(Of CLS_OLAPCubeFieldsCfgInfo)

                        For Each [Row] As DataRow In datTable.Rows
                            ' Each row goes through GetEntityObject(Row), so a mapping failure on
                            ' any row aborts the whole search through the catch below.
                            tmpReturn.Add(GetEntityObject([Row]))
                        Next

                        FindBy = tmpReturn
                    End If
                End If
            Else
                ' A Nothing probe is rejected; the catch below wraps the message in a new
                ' exception.
                Throw New Exception(p.a(-941502142))
            End If
        Catch ex As Exception
            Dim strErrorReturn As String = String.Format(p.a(-941511343), ex.Message)

            Console.WriteLine(strErrorReturn)

            Throw New Exception(strErrorReturn)
        End Try
    End Function

End Class
End Namespace
