' Maps rows of the special-event book to BookSpecialEventInfo objects and back. Reads resolve the
' book name to a header table through Functions.GetHeaderTableName, run a SELECT on the system
' connection string, and pass each DataRow to the row overload of GetEntityObject, which FindBy
' also uses for every match. Writes build a list of CLS_FieldValues from the entity and hand it,
' with the book name, to Functions.InsertinBook or Functions.UpdateinBook. The column-name
' constants tie the SQL text, the row mapping and the write lists together, so a column rename is
' made in its constant.
Imports System.Text
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.Common
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess

Namespace eBOOK.DataLayer.InternalBooks
    Public Class CLS_BookSpecialEvent

        ''' <summary>
        ''' Logical book name, not a table name; every read turns it into the physical header table
        ''' before querying, and writes pass it as it stands.
        ''' </summary>
        Public Const BookName As String = "iSpecialEvent_Sist"
        ''' <summary>
        ''' Key column: used as the lookup filter in GetEntityObject(Id), as an optional filter in
        ''' FindBy, and always required to be non-null in FindBy.
        ''' </summary>
        Public Const IdField As String = "num_doc"
        Public Const BookIdField As String = "BookId"
        Public Const ViewIdField As String = "ViewId"
        Public Const EventTypeIdField As String = "EventTypeId"
        Public Const xBookDelegateNameField As String = "xBookDelegateName"
        Public Const InParameters As String = "InParameters"
        Public Const OutParameters As String = "OutParameters"

        ''' <summary>
        ''' Returns the first row whose key equals Id, or Nothing when the table name is blank or no
        ''' row matches. Any failure is written to the console and thrown again.
        ''' </summary>
        Public Shared Function GetEntityObject(ByVal Id As Long) As BookSpecialEventInfo
            Try
                Dim HeaderTableName As String = Functions.GetHeaderTableName(BookName)
                Dim obj As BookSpecialEventInfo = Nothing
                ' Si Existe la Tabla 
                If HeaderTableName IsNot Nothing AndAlso HeaderTableName.Trim <> String.Empty Then
                    ' Obtenemos el Documento
                    Dim dt As DataTable = SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format("Select * From {0} Where {1}={2}", HeaderTableName, IdField, Id), PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                    If dt IsNot Nothing Then
                        If dt.Rows.Count > 0 Then
                            ' Only the first row is mapped; if more than one row shared the key,
                            ' the rest would be ignored.
                            obj = GetEntityObject(dt.Rows(0))
                        End If
                    End If
                End If
                Return obj
            Catch ex As Exception
                Console.WriteLine(String.Format("BookInfo.DataLayer.CLS_BookSpecialEvent.GetEntityObject(Id) {0}.", ex.Message))
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Copies one row into a new entity; a column holding DBNull leaves that property at
        ''' whatever the parameterless constructor set. The row must contain every column named by
        ''' the constants, or the indexer throws and the error is logged and rethrown.
        ''' </summary>
        Public Shared Function GetEntityObject(ByVal Row As DataRow) As BookSpecialEventInfo
            Try
                Dim obj As New BookSpecialEventInfo
                If Row Is Nothing Then Throw New Exception("El Registro no puede ser Nulo.")
                With obj
                    If Not IsDBNull(Row(IdField)) Then .Id = Row(IdField)
                    If Not IsDBNull(Row(BookIdField)) Then .BookId = Row(BookIdField)
                    If Not IsDBNull(Row(ViewIdField)) Then .ViewId = Row(ViewIdField)
                    If Not IsDBNull(Row(EventTypeIdField)) Then .EventTypeId = Row(EventTypeIdField)
                    ' No DBNull check is needed here because DBNull.ToString returns an empty
                    ' string, so a null delegate name becomes "" after Trim.
                    .xBookDelegateName = Row(xBookDelegateNameField).ToString.Trim
                    If Not IsDBNull(Row(InParameters)) Then .InParameters = Row(InParameters)
                    If Not IsDBNull(Row(OutParameters)) Then .OutParameters = Row(OutParameters)
                End With
                Return obj
            Catch ex As Exception
                Console.WriteLine(String.Format("BookInfo.DataLayer.CLS_BookSpecialEvent.GetEntityObject(Id) {0}.", ex.Message))
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Sends all six data columns with their type tags; the key is not included, so its value
        ''' is left to InsertinBook. The integer result of InsertinBook is returned unchanged.
        ''' </summary>
        Public Shared Function Insert(ByVal SpecialEventInfo As BookSpecialEventInfo) As Integer
            Try
                Dim Campos As New List(Of CLS_FieldValues)
                With SpecialEventInfo
                    Campos.Add(New CLS_FieldValues(BookIdField, .BookId, FieldType.Numero))
                    Campos.Add(New CLS_FieldValues(ViewIdField, .ViewId, FieldType.Numero))
                    Campos.Add(New CLS_FieldValues(EventTypeIdField, .EventTypeId, FieldType.Numero))
                    Campos.Add(New CLS_FieldValues(xBookDelegateNameField, .xBookDelegateName, FieldType.Texto))
                    Campos.Add(New CLS_FieldValues(InParameters, .InParameters, FieldType.Texto))
                    Campos.Add(New CLS_FieldValues(OutParameters, .OutParameters, FieldType.Texto))
                End With
                Return Functions.InsertinBook(BookName, Campos, Nothing)
            Catch ex As Exception
                Console.WriteLine(String.Format("BookInfo.DataLayer.CLS_BookSpecialEvent.Insert(SpecialEventInfo) {0}.", ex.Message))
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Sends only BookId, ViewId, EventTypeId and the delegate name, keyed by
        ''' SpecialEventInfo.Id; InParameters and OutParameters are not in the list. On any
        ''' exception the message is printed and -1 is returned instead of throwing, so callers must
        ''' check for -1.
        ''' </summary>
        Public Shared Function Update(ByVal SpecialEventInfo As BookSpecialEventInfo) As Long
            Try
                Dim Campos As New List(Of CLS_FieldValues)
                With SpecialEventInfo
                    Campos.Add(New CLS_FieldValues(BookIdField, .BookId, FieldType.Numero))
                    Campos.Add(New CLS_FieldValues(ViewIdField, .ViewId, FieldType.Numero))
                    Campos.Add(New CLS_FieldValues(EventTypeIdField, .EventTypeId, FieldType.Numero))
                    Campos.Add(New CLS_FieldValues(xBookDelegateNameField, .xBookDelegateName, FieldType.Texto))
                End With
                Return Functions.UpdateinBook(BookName, Campos, Nothing, SpecialEventInfo.Id)
            Catch ex As Exception
                Console.WriteLine(String.Format("BookInfo.DataLayer.CLS_BookSpecialEvent.Update(SpecialEventInfo) {0}.", ex.Message))
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' Query by example: each field of SpecialEvent that differs from a freshly constructed
        ''' entity becomes an equality filter, joined with AND. A null argument or an unresolved
        ''' table name throws, and every exception is replaced by a new Exception carrying the
        ''' formatted message.
        ''' </summary>
        Public Shared Function FindBy(ByVal SpecialEvent As BookSpecialEventInfo) As List(Of BookSpecialEventInfo)
            Try
                If SpecialEvent IsNot Nothing Then
                    Dim HeaderTableName As String = Functions.GetHeaderTableName(BookName)
                    ' Si Existe la Tabla 
                    If Not String.IsNullOrEmpty(HeaderTableName) Then
                        ' Reference instance whose constructor defaults mark a field as unset; a
                        ' caller cannot filter for a value equal to that default.
                        Dim cf As BookSpecialEventInfo = New BookSpecialEventInfo()
                        Dim sbWhere As New StringBuilder

                        'Aqui va cada campo con el que se va a buscar
                        Dim Definicion As BookSpecialEventInfo = SpecialEvent

                        If Definicion.BookId <> cf.BookId Then
                            ' Prefixes AND only once a previous condition exists, so the first
                            ' filter never starts with AND.
                            If sbWhere.ToString().Trim() <> String.Empty Then sbWhere.Append(" AND ")
                            sbWhere.Append(String.Format("{0}={1}", BookIdField, Definicion.BookId))
                        End If
                        If Definicion.ViewId <> cf.ViewId Then
                            If sbWhere.ToString().Trim() <> String.Empty Then sbWhere.Append(" AND ")
                            sbWhere.Append(String.Format("{0}={1}", ViewIdField, Definicion.ViewId))
                        End If
                        If Definicion.EventTypeId <> cf.EventTypeId Then
                            If sbWhere.ToString().Trim() <> String.Empty Then sbWhere.Append(" AND ")
                            sbWhere.Append(String.Format("{0}={1}", EventTypeIdField, Definicion.EventTypeId))
                        End If
                        If Definicion.Id <> cf.Id Then
                            If sbWhere.ToString().Trim() <> String.Empty Then sbWhere.Append(" AND ")
                            sbWhere.Append(String.Format("{0}={1}", IdField, Definicion.Id))
                        End If
                        If Definicion.xBookDelegateName <> cf.xBookDelegateName Then
                            If sbWhere.ToString().Trim() <> String.Empty Then sbWhere.Append(" AND ")
                            ' Text is quoted and passed through sqlEscape; the numeric filters are
                            ' formatted directly.
                            sbWhere.Append(String.Format("{0}='{1}'", xBookDelegateNameField, PROCNASA.Funciones.sqlEscape(Definicion.xBookDelegateName)))
                        End If

                        Dim obj As BookSpecialEventInfo = Nothing

                        ' Example: with BookId 5 and EventTypeId 2 set and the rest left at
                        ' defaults, the clause becomes "BookId=5 AND EventTypeId=2 AND  num_doc Is
                        ' Not Null"; with nothing set it is only the key check, matching every row
                        ' with a key.
                        If sbWhere.ToString().Trim <> String.Empty Then sbWhere.Append(" AND ")
                        sbWhere.Append(String.Format(" {0} Is Not Null", IdField))

                        ' Obtenemos el Documento
                        Dim dt As DataTable = SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format("Select * From {0} Where {1}", HeaderTableName, sbWhere.ToString), PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                            Dim Specialevents As New List(Of BookSpecialEventInfo)
                            For Each row As DataRow In dt.Rows
                                obj = GetEntityObject(row)
                                ' Rows whose key maps to zero or a negative number are skipped, so
                                ' the list can be empty even though rows were found.
                                If obj IsNot Nothing AndAlso obj.Id > 0 Then
                                    Specialevents.Add(obj)
                                End If

                            Next
                            Return Specialevents
                        End If

                    Else
                        Throw New Exception(String.Format("No se Pudo Obtener el Nombre de la Tabla del Sistema Para el Libro: {0} ", BookName))
                    End If

                Else
                    Throw New Exception("El Evento Especial no puede ser Nulo.")
                End If

            Catch ex As Exception
                Dim Mensaje As String = String.Format("FindBy Error Obteniendo el Libro. Ex.Message{0}.", ex.Message)
                Console.WriteLine(Mensaje)
                Throw New Exception(Mensaje)
            End Try
            ' Reached only when the query returns no table or no rows, so callers get Nothing
            ' rather than an empty list in that case.
            Return Nothing
        End Function

    End Class
End Namespace
