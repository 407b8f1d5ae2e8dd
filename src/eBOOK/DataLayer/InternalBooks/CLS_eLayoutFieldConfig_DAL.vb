' Loads and saves per-field layout entries as CLS_eLayoutFieldConfig_Info objects, each holding a
' field name, a value index, a length, a mandatory flag and an eLayoutBookConfigId. The connection
' string comes from global configuration at construction and can be replaced through
' ConnectionString before use. Lookups find the table for BookName through CLS_MAESTRA and map the
' first row that matches the Id. Inserts and updates send a typed field list to Functions. Each
' data method rethrows its failures as a new Exception that carries the original message.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Namespace eBook.DataLayer.InternalBooks

	Public Class CLS_eLayoutFieldConfig_DAL
        ''' <summary>
        ''' This book key selects both the table used by lookups and the book written by Functions.
        ''' </summary>
        Public Const BookName As String = "eLayoutFieldConfig"

        ''' <summary>
        ''' When no non-empty system connection string is configured, ConnectionString is left
        ''' Nothing.
        ''' </summary>
        Public Sub New()
            If Not [GLOBAL].CONFIG Is Nothing AndAlso Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
                ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
            End If
        End Sub

        Public Property ConnectionString As String

        ''' <summary>
        ''' Funcion que devuelve un objeto del tipo EntityObject.
        ''' </summary>
        ''' <returns>CLS_eLayoutFieldConfig_Info</returns>
        Public Function GetEntityObject(ByVal Id As Integer) As CLS_eLayoutFieldConfig_Info
            Try
                ' The table name is resolved with this instance's connection string. A blank
                ' result is thrown, then caught and rewrapped by the Catch below.
                Dim tableName As String = (New CLS_MAESTRA() With {.ConnectionString = ConnectionString}).GetHeaderTableName(BookName)
                If String.IsNullOrWhiteSpace(tableName) Then
                    Throw New Exception(String.Format("No se encontro el libro '{0}'", BookName))
                End If
                ' Reads from the resolved name. For Id 12 the filter is (Id = 12).
                Dim dt = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE (Id = {1})", tableName, Id), ConnectionString)
                ' No rows gives Nothing, not an exception, so callers must check the result.
                If Not dt Is Nothing Then
                    If dt.Rows.Count > 0 Then
                        Return GetEntityObject(dt.Rows(0))
                    End If
                End If
                Return Nothing
            Catch ex As Exception
                Throw New Exception(String.Format("Error al Obtener un Objeto '{0}'", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Maps one row into a new entity. A DBNull column leaves its property at the default, so a
        ''' null IsMandatory reads as False and a null ValueIndex as 0. Missing columns or failed
        ''' conversions end in the wrapped error below.
        ''' </summary>
        Private Function GetEntityObject(dr As DataRow) As CLS_eLayoutFieldConfig_Info
            Try
                If dr Is Nothing Then
                    Return Nothing
                End If
                Dim ObjEntity As New CLS_eLayoutFieldConfig_Info
                With ObjEntity
                    If Not IsDBNull(dr("Id")) Then
                        .Id = dr("Id")
                    End If
                    If Not IsDBNull(dr("eLayoutBookConfigId")) Then
                        .eLayoutBookConfigId = dr("eLayoutBookConfigId")
                    End If
                    If Not IsDBNull(dr("FieldName")) Then
                        .FieldName = dr("FieldName")
                    End If
                    If Not IsDBNull(dr("ValueIndex")) Then
                        .ValueIndex = dr("ValueIndex")
                    End If
                    If Not IsDBNull(dr("ValueLenght")) Then
                        .ValueLenght = dr("ValueLenght")
                    End If
                    If Not IsDBNull(dr("IsMandatory")) Then
                        .IsMandatory = dr("IsMandatory")
                    End If
                End With
                Return ObjEntity
            Catch ex As Exception
                Throw New Exception(String.Format("Error al Obtener los datos desde el DataRow '{0}'", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' The result is the integer returned by Functions.InsertinBook. The entity's Id is not
        ''' part of the field list.
        ''' </summary>
        Public Function Insert(EntityObject As CLS_eLayoutFieldConfig_Info) As Integer
            Try
                If Not EntityObject Is Nothing Then
                    Return Functions.InsertinBook(BookName, GetFieldValues(EntityObject), Nothing, ConnectionString)
                Else
                    ' The same Catch handles this null check, so the message is written to the
                    ' console and rethrown inside Error al Insertar un Objeto '...'.
                    Throw New Exception("El objeto a ingresar no puede ser un objeto Nulo.")
                End If
            Catch ex As Exception
                Console.WriteLine(String.Format("Error al Insertar un Objeto '{0}'", ex.Message))
                Throw New Exception(String.Format("Error al Insertar un Objeto '{0}'", ex.Message))
            End Try
        End Function

        Public Function Update(EntityObject As CLS_eLayoutFieldConfig_Info) As Integer
            Try
                If Not EntityObject Is Nothing Then
                    ' EntityObject.Id picks the row to update, and all five other columns are
                    ' rewritten from the entity.
                    Return Functions.UpdateinBook(BookName, GetFieldValues(EntityObject), Nothing, EntityObject.Id, ConnectionString)
                Else
                    Throw New Exception("El objeto a modificar no puede ser un objeto Nulo.")
                End If
            Catch ex As Exception
                Console.WriteLine(String.Format("Error al Modificar un Objeto '{0}'", ex.Message))
                Throw New Exception(String.Format("Error al Modificar un Objeto '{0}'", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' eLayoutBookConfigId, ValueIndex and ValueLenght are tagged Numero, FieldName is tagged
        ''' Texto and IsMandatory SiNo. Insert and Update both send this list.
        ''' </summary>
        Private Function GetFieldValues(EntityObject As CLS_eLayoutFieldConfig_Info) As List(Of CLS_FieldValues)
            Try
                Dim list As New List(Of CLS_FieldValues)
                Dim tempDate As New Date(1753, 1, 1)
                With EntityObject
                    list.Add(New CLS_FieldValues("eLayoutBookConfigId", .eLayoutBookConfigId, DataLayer.ModEnums.FieldType.Numero))
                    list.Add(New CLS_FieldValues("FieldName", .FieldName, DataLayer.ModEnums.FieldType.Texto))
                    list.Add(New CLS_FieldValues("ValueIndex", .ValueIndex, DataLayer.ModEnums.FieldType.Numero))
                    list.Add(New CLS_FieldValues("ValueLenght", .ValueLenght, DataLayer.ModEnums.FieldType.Numero))
                    list.Add(New CLS_FieldValues("IsMandatory", .IsMandatory, DataLayer.ModEnums.FieldType.SiNo))
                End With
                Return list
            Catch ex As Exception
                Throw New Exception(String.Format("Error al capturar los datos desde el objeto ModuloDocumental '{0}'", ex.Message))
            End Try
        End Function

    End Class

End Namespace
