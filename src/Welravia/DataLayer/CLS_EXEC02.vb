' Reads and writes rows of table RE0040 and maps each row to and from CLS_OptionTypeInfo, using
' its Id, OptionType, Path and Icon. Every statement is built as SQL text, with string values
' passed through sqlEscape and then Quoted, and runs on the connection string stored at
' construction. GetEntityObject(DataRow) turns a row into an entity, and both single-row lookups
' and FindBy call it. Most methods catch any failure, write it to the console and rethrow a new
' Exception that carries only the prefixed message text.
Imports System.Text

Namespace Welravia.DataLayer
Public Class CLS_EXEC02
    ''' <summary>
    ''' Takes the connection string from the global CONFIG when one is loaded; otherwise it stays
    ''' Nothing until the ConnectionString property is set.
    ''' </summary>
    Public Sub New()
        If Not LORVAVEX.EVRERA.[GLOBAL].CONFIG Is Nothing Then
            _ConnectionString = LORVAVEX.EVRERA.[GLOBAL].CONFIG.WelraviaConnectionString
        End If
    End Sub
    Public Sub New(ByVal ConnectionString As String)
        _ConnectionString = ConnectionString
    End Sub

    ''' <summary>
    ''' Auto-implemented, so the _ConnectionString read by other methods is this property's backing
    ''' field, and Me.ConnectionString returns the same value.
    ''' </summary>
    Public Property ConnectionString As String
    Public Function Insert(ExeConfig As EntityObjects.CLS_OptionTypeInfo) As Integer
        Try
            If Not ExeConfig Is Nothing Then
                With ExeConfig
                    ' SCOPE_IDENTITY() returns the identity value created by the INSERT in the
                    ' same batch, so the result is the new row's generated key.
                    Return CInt(LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteScalar("INSERT INTO [RE0040] ([TIPO_DE_OPCION], [RUTA_DEL_ARCHIVO], [ICONO]) VALUES (" & Quoted(LORVAVEX.EVRERA.Funciones.sqlEscape(.OptionType)) & "," & Quoted(LORVAVEX.EVRERA.Funciones.sqlEscape(.Path)) & "," & Quoted(LORVAVEX.EVRERA.Funciones.sqlEscape(.Icon)) & "); SELECT SCOPE_IDENTITY();", _ConnectionString))
                End With
            Else
                ' Thrown inside the Try, so the Catch below handles it and rethrows it with the
                ' prefixed message like any other failure.
                Throw New Exception("El Parametro ExeConfig no puede ser nulo.")
            End If
        Catch ex As Exception
            Console.WriteLine(String.Format("No se pudo insertar el registro : {0}", ex.Message))
            Throw New Exception(String.Format("No se pudo insertar el registro : {0}", ex.Message))
        End Try
    End Function

    Public Function Update(ByVal ExeConfig As EntityObjects.CLS_OptionTypeInfo) As Integer
        Try
            If Not ExeConfig Is Nothing Then
                With ExeConfig
                    ' The row is matched by Id alone, and all three text columns are overwritten,
                    ' so the entity must be fully filled before this is called.
                    Return CInt(LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteScalar(String.Format("UPDATE [RE0040] SET [TIPO_DE_OPCION]={0}, [RUTA_DEL_ARCHIVO]={1}, [ICONO]={2} WHERE [ID_DE_OPCION]={3}", Quoted(LORVAVEX.EVRERA.Funciones.sqlEscape(.OptionType)), Quoted(LORVAVEX.EVRERA.Funciones.sqlEscape(.Path)), Quoted(LORVAVEX.EVRERA.Funciones.sqlEscape(.Icon)), .Id), _ConnectionString))
                End With
            Else
                Throw New Exception("El Parametro ExeConfig no puede ser nulo.")
            End If
        Catch ex As Exception
            Console.WriteLine(String.Format("No se pudo actualizar el registro. {0}", ex.Message))
            Throw New Exception(String.Format("No se pudo actualizar el registro. {0}", ex.Message))
        End Try
    End Function

    Public Function Delete(ByVal ExeConfig As EntityObjects.CLS_OptionTypeInfo) As Integer
        Try
            If Not ExeConfig Is Nothing Then
                With ExeConfig
                    ' SELECT @@ROWCOUNT after the DELETE yields the number of rows removed: 0 when
                    ' no row has that Id, 1 when the key matches.
                    Return CInt(LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteScalar(String.Format("DELETE [RE0040] WHERE [ID_DE_OPCION]={0}; SELECT @@ROWCOUNT", .Id), _ConnectionString))
                End With
            Else
                Throw New Exception("El Parametro ExeConfig no puede ser nulo.")
            End If
        Catch ex As Exception
            Console.WriteLine(String.Format("No se pudo eliminar el registro. {0}", ex.Message))
            Throw New Exception(String.Format("No se pudo eliminar el registro. {0}", ex.Message))
        End Try
    End Function

    Public Function GetEntityObject(ByVal Id As Integer) As EntityObjects.CLS_OptionTypeInfo
        Dim Result As EntityObjects.CLS_OptionTypeInfo = Nothing
        Try
            ' Id is an Integer, so it is formatted into the SQL without quoting.
            Dim dt As DataTable = LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format("SELECT [ID_DE_OPCION], [TIPO_DE_OPCION], [RUTA_DEL_ARCHIVO], [ICONO] FROM [RE0040] WHERE [ID_DE_OPCION]={0}", Id), _ConnectionString)
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                ' If several rows matched, only the first is mapped.
                Result = GetEntityObject(dt.Rows(0))
            Else
                ' A miss returns a default-constructed entity rather than Nothing, so callers
                ' cannot test for Nothing to detect an absent row.
                Result = New EntityObjects.CLS_OptionTypeInfo
            End If
        Catch ex As Exception
            Console.WriteLine(String.Format("No se pudo obtener la entidad. {0}", ex.Message))
            Throw New Exception(String.Format("No se pudo obtener la entidad. {0}", ex.Message))
        End Try
        Return Result
    End Function
    Public Function GetEntityObject(ByVal OptionType As String) As EntityObjects.CLS_OptionTypeInfo
        Dim Result As EntityObjects.CLS_OptionTypeInfo = Nothing
        Try
            ' Unlike the Id lookup, the text value is escaped and quoted. If more than one row has
            ' this option type, only the first returned row is used.
            Dim dt As DataTable = LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format("SELECT [ID_DE_OPCION], [TIPO_DE_OPCION], [RUTA_DEL_ARCHIVO], [ICONO] FROM [RE0040] WHERE [TIPO_DE_OPCION]={0}", Quoted(LORVAVEX.EVRERA.Funciones.sqlEscape(OptionType))), _ConnectionString)
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                Result = GetEntityObject(dt.Rows(0))
            Else
                Result = New EntityObjects.CLS_OptionTypeInfo
            End If
        Catch ex As Exception
            Console.WriteLine(String.Format("No se pudo obtener la entidad. {0}", ex.Message))
            Throw New Exception(String.Format("No se pudo obtener la entidad. {0}", ex.Message))
        End Try
        Return Result
    End Function

    Public Function GetEntityObject(ByVal Row As DataRow) As EntityObjects.CLS_OptionTypeInfo
        Dim Result As EntityObjects.CLS_OptionTypeInfo = Nothing
        Try
            If Not Row Is Nothing Then
                Dim Instance As EntityObjects.CLS_OptionTypeInfo = New EntityObjects.CLS_OptionTypeInfo
                With Instance
                    ' A DBNull Id leaves the entity's default Id. DBNull in a text column becomes
                    ' an empty string through ToString, and the Trim removes padding from the
                    ' stored values.
                    If Not IsDBNull(Row("ID_DE_OPCION")) Then .Id = CInt(Row("ID_DE_OPCION"))
                    .OptionType = Row("TIPO_DE_OPCION").ToString.Trim
                    .Path = Row("RUTA_DEL_ARCHIVO").ToString.Trim
                    .Icon = Row("ICONO").ToString.Trim
                End With
                Result = Instance
            Else
                Throw New Exception("El parametro Row no puede ser nulo.")
            End If
        Catch ex As Exception
            Console.WriteLine(String.Format("No se pudo obtener la entidad. {0}", ex.Message))
            Throw New Exception(String.Format("No se pudo obtener la entidad. {0}", ex.Message))
        End Try
        Return Result
    End Function

    Public Function GetId(ByVal OptionType As String) As Integer
        ' Goes through SqlHelper instead of the helper used by the other methods, and has no Try,
        ' so its failures reach the caller unwrapped.
        Return CInt(LORVAVEX.EVRERA.DataAccess.SqlHelper.ExecuteScalar(String.Format("SELECT [ID_DE_OPCION] FROM [RE0040] WHERE [TIPO_DE_OPCION]={0}", Quoted(LORVAVEX.EVRERA.Funciones.sqlEscape(OptionType))), Me.ConnectionString))
    End Function
    Public Function GetOptionTypeTable() As DataTable
        Return LORVAVEX.EVRERA.DataAccess.SqlHelper.ExecuteDatatable("SELECT [ID_DE_OPCION], [TIPO_DE_OPCION], [RUTA_DEL_ARCHIVO], [ICONO] FROM [RE0040]", Me.ConnectionString)
    End Function

    Public Function FindBy(ByVal Executable As EntityObjects.CLS_OptionTypeInfo) As List(Of EntityObjects.CLS_OptionTypeInfo)
        Dim Result As List(Of EntityObjects.CLS_OptionTypeInfo) = Nothing
        Try
            If Not Executable Is Nothing Then
                Dim Base As EntityObjects.CLS_OptionTypeInfo = New EntityObjects.CLS_OptionTypeInfo()
                Dim SQLWhere As New StringBuilder
                With Executable
                    ' Each field is compared with a fresh default instance, ignoring case and
                    ' surrounding spaces, and only fields that differ become conditions. For
                    ' example, with Icon "a.ico", Id 7 and the other fields at their defaults, the
                    ' clause is ICONO=… AND ID_DE_OPCION=…. Icon, Path and OptionType on both
                    ' instances must be non-null, because Trim is called on them.
                    If .Icon.Trim.ToUpper <> Base.Icon.Trim.ToUpper Then SQLWhere.Append(AppendCondition(SQLWhere.ToString, "ICONO", .Icon))
                    ' The Id also goes through CStr, sqlEscape and Quoted, so it is compared as a
                    ' quoted value.
                    If .Id <> Base.Id Then SQLWhere.Append(AppendCondition(SQLWhere.ToString, "ID_DE_OPCION", CStr(.Id)))
                    If .Path.Trim.ToUpper <> Base.Path.Trim.ToUpper Then SQLWhere.Append(AppendCondition(SQLWhere.ToString, "RUTA_DEL_ARCHIVO", .Path))
                    If .OptionType.Trim.ToUpper <> Base.OptionType.Trim.ToUpper Then SQLWhere.Append(AppendCondition(SQLWhere.ToString, "TIPO_DE_OPCION", .OptionType))
                End With
                ' WHERE is added only when at least one condition was built. A probe equal to the
                ' defaults therefore returns every row.
                If SQLWhere.ToString.Trim <> String.Empty Then SQLWhere = New StringBuilder(String.Format(" WHERE {0}", SQLWhere.ToString))
                Dim Data As DataTable = LORVAVEX.EVRERA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT [ID_DE_OPCION], [TIPO_DE_OPCION], [RUTA_DEL_ARCHIVO], [ICONO] FROM [RE0040] {0}", SQLWhere), _ConnectionString)
                ' When no rows match, Result stays Nothing, not an empty list.
                If Not Data Is Nothing AndAlso Data.Rows.Count > 0 Then
                    Dim ObjectList As New List(Of EntityObjects.CLS_OptionTypeInfo)
                    For Each R As DataRow In Data.Rows
                        ObjectList.Add(GetEntityObject(R))
                    Next
                    Result = ObjectList
                End If
            Else
                ' A Nothing probe only writes this message and returns Nothing; it throws nothing.
                Console.WriteLine("No existen registros con el criterio indicado.")
            End If
        Catch ex As Exception
            Console.WriteLine(String.Format("No se pudo obtener la lista de registros. {0}", ex.Message))
            Throw New Exception(String.Format("No se pudo obtener la lista de registros. {0}", ex.Message))
        End Try
        Return Result
    End Function

    Private Function AppendCondition(ByVal SQLWhereClause As String, ByVal ColumnName As String, ByVal Value As String) As String
        Dim myStringBuilder As New StringBuilder
        ' The clause built so far decides the separator: the first condition gets no prefix, and
        ' later ones get " AND ". For example, "" then "ICONO='x'" become "ICONO='x' AND
        ' ID_DE_OPCION='7'".
        If Not String.IsNullOrEmpty(SQLWhereClause) Then
            myStringBuilder.Append(" AND ")
        End If
        myStringBuilder.Append(String.Format("{0}={1}", ColumnName, Quoted(LORVAVEX.EVRERA.Funciones.sqlEscape(Value))))
        Return myStringBuilder.ToString
    End Function
End Class
End Namespace
