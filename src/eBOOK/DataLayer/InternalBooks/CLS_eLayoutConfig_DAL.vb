' Loads and saves file layout settings (extension, separation type, separator, line ending,
' decimal separator) as CLS_eLayoutConfig_Info objects. The constructor seeds ConnectionString
' from global configuration, and every data call uses it afterwards. A read resolves the physical
' table for BookName through CLS_MAESTRA, selects by Id and maps the first row into an entity.
' Insert and Update turn the entity into a list of named, typed field values and pass it to
' Functions for this book. The three data methods catch any failure and rethrow a new Exception
' whose text embeds the original message.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Namespace eBook.DataLayer.InternalBooks

	Public Class CLS_eLayoutConfig_DAL
        ''' <summary>
        ''' Key passed to CLS_MAESTRA to resolve the table name and to Functions for inserts and
        ''' updates.
        ''' </summary>
        Public Const BookName As String = "eLayoutConfig"

        ''' <summary>
        ''' Copies the system connection string only when the global configuration exists and the
        ''' string is not empty. Otherwise ConnectionString stays Nothing until a caller sets it.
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
        ''' <returns>CLS_eLayoutConfig_Info</returns>
        Public Function GetEntityObject(ByVal Id As Integer) As CLS_eLayoutConfig_Info
            Try
                ' The lookup helper gets this instance's ConnectionString, so overriding that
                ' property also changes where the table name is resolved.
                Dim tableName As String = (New CLS_MAESTRA() With {.ConnectionString = ConnectionString}).GetHeaderTableName(BookName)
                If String.IsNullOrWhiteSpace(tableName) Then
                    ' The Catch below catches this throw, so the caller sees Error al Obtener un
                    ' Objeto 'No se encontro el libro 'eLayoutConfig''.
                    Throw New Exception(String.Format("No se encontro el libro '{0}'", BookName))
                End If
                ' The table queried is the resolved name. For Id 7 the filter reads
                ' (Id = 7).
                Dim dt = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE (Id = {1})", tableName, Id), ConnectionString)
                ' A missing table result or no matching row both return Nothing rather than
                ' raising an error. If several rows match, only the first is mapped.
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
        ''' Reads each column by name into a new entity and skips DBNull values, so those properties
        ''' keep their defaults. A row without one of these columns raises an error, which is
        ''' rewrapped below.
        ''' </summary>
        Private Function GetEntityObject(dr As DataRow) As CLS_eLayoutConfig_Info
            Try
                If dr Is Nothing Then
                    Return Nothing
                End If
                Dim ObjEntity As New CLS_eLayoutConfig_Info
                With ObjEntity
                    If Not IsDBNull(dr("Id")) Then
                        .Id = dr("Id")
                    End If
                    If Not IsDBNull(dr("Name")) Then
                        .Name = dr("Name")
                    End If
                    If Not IsDBNull(dr("Description")) Then
                        .Description = dr("Description")
                    End If
                    If Not IsDBNull(dr("FileExtention")) Then
                        .FileExtention = dr("FileExtention")
                    End If
                    If Not IsDBNull(dr("SeparationType")) Then
                        .SeparationType = dr("SeparationType")
                    End If
                    If Not IsDBNull(dr("Separator")) Then
                        .Separator = dr("Separator")
                    End If
                    If Not IsDBNull(dr("EndLine")) Then
                        .EndLine = dr("EndLine")
                    End If
                    If Not IsDBNull(dr("DecimalSeparator")) Then
                        .DecimalSeparator = dr("DecimalSeparator")
                    End If
                End With
                Return ObjEntity
            Catch ex As Exception
                Throw New Exception(String.Format("Error al Obtener los datos desde el DataRow '{0}'", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Returns whatever Functions.InsertinBook returns. Id is not among the values sent,
        ''' because GetFieldValues leaves it out.
        ''' </summary>
        Public Function Insert(EntityObject As CLS_eLayoutConfig_Info) As Integer
            Try
                If Not EntityObject Is Nothing Then
                    Return Functions.InsertinBook(BookName, GetFieldValues(EntityObject), Nothing, ConnectionString)
                Else
                    ' The Catch below catches this rejection, logs it to the console, and rethrows
                    ' it as Error al Insertar un Objeto 'El objeto a ingresar no puede ser un
                    ' objeto Nulo.'.
                    Throw New Exception("El objeto a ingresar no puede ser un objeto Nulo.")
                End If
            Catch ex As Exception
                Console.WriteLine(String.Format("Error al Insertar un Objeto '{0}'", ex.Message))
                Throw New Exception(String.Format("Error al Insertar un Objeto '{0}'", ex.Message))
            End Try
        End Function

        Public Function Update(EntityObject As CLS_eLayoutConfig_Info) As Integer
            Try
                If Not EntityObject Is Nothing Then
                    ' The entity's Id is passed on its own to select the row to change. The other
                    ' columns come from GetFieldValues.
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
        ''' Builds the column list shared by Insert and Update. Each entry pairs a column name with
        ''' the entity's value and a type tag. SeparationType is tagged Numero and every other
        ''' column Texto.
        ''' </summary>
        Private Function GetFieldValues(EntityObject As CLS_eLayoutConfig_Info) As List(Of CLS_FieldValues)
            Try
                Dim list As New List(Of CLS_FieldValues)
                Dim tempDate As New Date(1753, 1, 1)
                With EntityObject
                    list.Add(New CLS_FieldValues("Name", .Name, DataLayer.ModEnums.FieldType.Texto))
                    list.Add(New CLS_FieldValues("Description", .Description, DataLayer.ModEnums.FieldType.Texto))
                    list.Add(New CLS_FieldValues("FileExtention", .FileExtention, DataLayer.ModEnums.FieldType.Texto))
                    list.Add(New CLS_FieldValues("SeparationType", .SeparationType, DataLayer.ModEnums.FieldType.Numero))
                    list.Add(New CLS_FieldValues("Separator", .Separator, DataLayer.ModEnums.FieldType.Texto))
                    list.Add(New CLS_FieldValues("EndLine", .EndLine, DataLayer.ModEnums.FieldType.Texto))
                    list.Add(New CLS_FieldValues("DecimalSeparator", .DecimalSeparator, DataLayer.ModEnums.FieldType.Texto))
                End With
                Return list
            Catch ex As Exception
                Throw New Exception(String.Format("Error al capturar los datos desde el objeto ModuloDocumental '{0}'", ex.Message))
            End Try
        End Function

    End Class

End Namespace
