' Reads and writes validation rule records for the book named by BookName through the shared
' data-access helpers. The connection string is taken from global configuration when the object is
' built and must be set before any call. A read resolves the table name through CLS_MAESTRA,
' selects the row by Id and maps the first row with FillEntityObject. Insert and Update turn the
' entity into a field/value list with AddParameters and pass it to Functions.InsertinBook or
' UpdateinBook. Apart from the constructor, each method wraps any failure in a new Exception that
' keeps only the inner message.
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.Common.EntityObjects
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer

Namespace eBook.DataLayer.InternalBooks
    Public Class CLS_eLayoutFieldValidation_DAL
        ''' <summary>
        ''' Used both to look up the physical table name and to identify the book for the insert and
        ''' update helpers.
        ''' </summary>
        Public Const BookName As String = "eLayoutFieldValidation"

        ''' <summary>
        ''' Property to get/set the ConnectionString
        ''' </summary>   
        Public Property ConnectionString As String

        ''' <summary>
        ''' Default constructor
        ''' </summary>   
        Public Sub New()
            ' If the configuration is missing or its connection string is empty, ConnectionString
            ' stays Nothing and the caller must assign it before using the class.
            If [GLOBAL].CONFIG IsNot Nothing Then
                If Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
                    Me.ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns the entity information for a given entity ID
        ''' </summary>        
        Public Function GetEntityObject(Id As Integer) As CLS_eLayoutFieldValidation_Info
            Try


                Dim objMaestra As New CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
                ' The table name is looked up again on every call, not cached.
                Dim TableName As String = objMaestra.GetHeaderTableName(BookName)

                ' A blank name means the book is not registered; the catch below rewraps this as
                ' "Error GetEntityObject: The Table for Book eLayoutFieldValidation does not
                ' exist.".
                If String.IsNullOrWhiteSpace(TableName) Then
                    Throw New Exception(String.Format("The Table for Book {0} does not exist", BookName))
                End If

                ' Id is an Integer, so it is written into the text as a plain number, e.g. Id 5
                ' gives "WHERE Id = 5".
                Dim dt As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE Id = {1}", TableName, Id), Me.ConnectionString)

                If dt IsNot Nothing Then
                    ' Only the first row is mapped; no matching row gives Nothing rather than an
                    ' error.
                    If dt.Rows.Count > 0 Then
                        Return Me.FillEntityObject(dt.Rows(0))
                    End If
                End If

                Return Nothing

            Catch ex As Exception
                ' The new exception keeps only the message, so the original type and stack trace
                ' are not passed on to callers.
                Throw New Exception(String.Format("Error GetEntityObject: {0}.", ex.Message))
            End Try
        End Function

        Private Function FillEntityObject(oRow As DataRow) As CLS_eLayoutFieldValidation_Info
            Try
                ' Guards against a null row so callers get Nothing instead of an error.
                If (oRow Is Nothing) Then
                    Return Nothing
                End If

                Dim info As New CLS_eLayoutFieldValidation_Info()

                With info

                    ' A DBNull column is skipped and its property keeps its default; a column
                    ' missing from the row, or a value CType cannot convert, raises an error that
                    ' the catch rewraps.
                    If Not IsDBNull(oRow("Id")) Then
                        .Id = CType(oRow("Id"), Integer)
                    End If

                    If Not IsDBNull(oRow("eLayoutFieldConfigId")) Then
                        .eLayoutFieldConfigId = CType(oRow("eLayoutFieldConfigId"), Integer)
                    End If

                    If Not IsDBNull(oRow("LevelRisk")) Then
                        .LevelRisk = CType(oRow("LevelRisk"), Double)
                    End If

                    If Not IsDBNull(oRow("MessageAlert")) Then
                        .MessageAlert = CType(oRow("MessageAlert"), String)
                    End If

                    If Not IsDBNull(oRow("ComparatorType")) Then
                        .ComparatorType = CType(oRow("ComparatorType"), Integer)
                    End If

                    If Not IsDBNull(oRow("ComparatorValue")) Then
                        .ComparatorValue = CType(oRow("ComparatorValue"), String)
                    End If

                    If Not IsDBNull(oRow("Regex")) Then
                        .Regex = CType(oRow("Regex"), String)
                    End If
                End With

                Return info
            Catch ex As Exception
                Throw New Exception(String.Format("Error FillEntityObject: {0}.", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Insert an entity
        ''' </summary>
        ''' <param name="EntityObject"/>
        ''' <returns>Return the entity ID</returns>
        Public Function Insert(EntityObject As CLS_eLayoutFieldValidation_Info) As Integer
            Try
                If Not EntityObject Is Nothing Then
                    ' Id is not among the parameters; the returned value is whatever InsertinBook
                    ' gives back, documented as the new entity ID.
                    Return Functions.InsertinBook(BookName, Me.AddParameters(EntityObject), Nothing, Me.ConnectionString)
                Else
                    ' Thrown inside the Try, so the caller sees it inside the "Error inserting"
                    ' message.
                    Throw New Exception("An invalid object was passed in.")
                End If
            Catch ex As Exception
                Dim msg = String.Format("Error inserting the object of type eLayoutFieldValidation. Detail Error: {0}.", ex.Message)
                ' The message is written to the console before it is rethrown.
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function

        ''' <summary>
        ''' Update an entity
        ''' </summary> 
        ''' <param name="EntityObject"/>
        Public Function Update(EntityObject As CLS_eLayoutFieldValidation_Info) As Integer
            Try
                If Not EntityObject Is Nothing Then
                    ' Id is passed separately from the field list to select the row to update; the
                    ' helper's result is returned unchanged.
                    Return Functions.UpdateinBook(BookName, Me.AddParameters(EntityObject), Nothing, EntityObject.Id, Me.ConnectionString)
                Else
                    Throw New Exception("An invalid object was passed in.")
                End If
            Catch ex As Exception
                Dim msg = String.Format("Error updating the object of type eLayoutFieldValidation. Detail Error: {0}.", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function

        Private Function AddParameters(entObject As CLS_eLayoutFieldValidation_Info) As List(Of CLS_FieldValues)
            Try
                Dim ColParams As New List(Of CLS_FieldValues)
                Dim DefaultDateTime As New DateTime(1753, 1, 1)
                With entObject
                    ' CStr formats numbers with the current culture, so LevelRisk 2.5 may become
                    ' "2,5" under a culture that uses a decimal comma.
                    ColParams.Add(New CLS_FieldValues("eLayoutFieldConfigId", CStr(.eLayoutFieldConfigId), ModEnums.FieldType.Numero))
                    ColParams.Add(New CLS_FieldValues("LevelRisk", CStr(.LevelRisk), ModEnums.FieldType.Numero))
                    ' Text values are passed as they are, including Nothing.
                    ColParams.Add(New CLS_FieldValues("MessageAlert", .MessageAlert, ModEnums.FieldType.Texto))
                    ColParams.Add(New CLS_FieldValues("ComparatorType", CStr(.ComparatorType), ModEnums.FieldType.Numero))
                    ColParams.Add(New CLS_FieldValues("ComparatorValue", .ComparatorValue, ModEnums.FieldType.Texto))
                    ColParams.Add(New CLS_FieldValues("Regex", .Regex, ModEnums.FieldType.Texto))
                End With

                Return ColParams

            Catch ex As Exception
                Throw New Exception(String.Format("Error AddParameters: {0}.", ex.Message))
            End Try
        End Function
    End Class

End Namespace
