' Reads and writes rows of the configuration book named iIntegradorConfig. Every query first asks
' CLS_MAESTRA for the physical header table behind a book (by BookName, or by a book id in
' GetViewTableIntegradorBook), then builds SQL text against that table and runs it with the
' SqlHelper functions and the ConnectionString property. The Id and Code lookups hand the first
' matching row to the DataRow overload, which maps columns onto a CLS_IntegradorConfigInfo. Insert
' and Update go the other way, flattening that object into CLS_FieldValues for InsertinBook and
' UpdateinBook. ConnectionString is the only instance state, and every method except GetId
' rethrows failures as a new Exception with a prefixed message after writing it to the console.
Imports LORVAVEX.PROCNASA.DataAccess.SqlHelper
Imports LORVAVEX.PROCNASA.DataAccess.Helpers.cls_Helper_Entities
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer

Namespace eBOOK.DataLayer.InternalBooks
''' <summary>
''' Clase que representa el negocio de la tabla iIntegradorConfig
''' </summary>
Public Class CLS_IntegradorConfigDAL
    ''' <summary>
    ''' Nombre del libro asociado
    ''' </summary>
    Public Const BookName As String = "iIntegradorConfig"

    ''' <summary>
    ''' Cadena de conexión a la base de datos
    ''' </summary>
    Public Property ConnectionString As String

    ''' <summary>
    ''' Constructor de la clase
    ''' </summary>
    Public Sub New()
        ' ConnectionString is copied only when the global config exists and holds a non-empty
        ' system connection string; otherwise it stays Nothing and the caller must set it before
        ' calling any method, since every query passes it along.
        If PROCNASA.[GLOBAL].CONFIG IsNot Nothing Then
            If Not String.IsNullOrEmpty(PROCNASA.[GLOBAL].CONFIG.SystemConnectionString) Then
                Me.ConnectionString = PROCNASA.[GLOBAL].CONFIG.SystemConnectionString
            End If
        End If

    End Sub

    ''' <summary>
    ''' Obtiene una instancia de la clase CLS_IntegradorConfigInfo a partir de un Id dado
    ''' </summary>
    ''' <param name="Id">Id del libro a buscar</param>
    ''' <returns>Un objeto de tipo CLS_IntegradorConfigInfo con los datos del libro solicitado</returns>
    Public Function GetEntityObject(ByVal Id As Integer) As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_IntegradorConfigInfo
        Dim Entity As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_IntegradorConfigInfo = Nothing

        Try

            ' The header table name is resolved on each call rather than cached, so a change in
            ' the master configuration is seen by the next lookup.
            Dim BllHeader As New CLS_MAESTRA With {
                .ConnectionString = ConnectionString
            }
            Dim HeaderTableName As String = BllHeader.GetHeaderTableName(BookName)


            ' An empty or missing table name is thrown inside the Try, so it reaches the caller
            ' wrapped as "ERROR EN CAPA DE DATOS: iIntegradorConfig: NO EXISTE ...".
            If Not String.IsNullOrEmpty(HeaderTableName) Then
                ' Id is an Integer, so it is formatted as a bare number; for table T and Id 7 the
                ' text is "SELECT * FROM T WHERE id= 7".
                Dim Table As DataTable = ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE id= {1}", HeaderTableName, Id), ConnectionString)

                If Table IsNot Nothing Then
                    ' No matching row is not an error: Entity stays Nothing and the method returns
                    ' Nothing.
                    If Table.Rows.Count > 0 Then
                        ' Only the first row is mapped; if several rows share the id, the rest are
                        ' ignored. An exception from the DataRow overload is already prefixed and
                        ' gets prefixed again here, giving "ERROR EN CAPA DE DATOS: ERROR EN CAPA
                        ' DE DATOS: ...".
                        Entity = GetEntityObject(Table.Rows(0))
                    End If
                End If
            Else
                Throw New Exception(String.Format("{0}: NO EXISTE NINGÚN APUNTE BIBLIOGRÁFICO CONFIGURADO PARA ESTE TIPO DE OPERACIÓN", BookName))
            End If

        Catch ex As Exception
            Dim ErrorMessage As String = String.Format("ERROR EN CAPA DE DATOS: {0}", ex.Message)
            Console.WriteLine(ErrorMessage)
            ' The new Exception keeps only the message text; the original exception type and inner
            ' exception are not carried to the caller.
            Throw New Exception(ErrorMessage)
        End Try

        Return Entity
    End Function

    ''' <summary>
    ''' Obtiene una instancia de la clase CLS_IntegradorConfigInfo a partir de un código de libro dado
    ''' </summary>
    ''' <param name="Code">Código del libro a buscar</param>
    ''' <returns>Un objeto de tipo CLS_IntegradorConfigInfo con los datos del libro solicitado</returns>
    Public Function GetEntityObject(ByVal Code As String) As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_IntegradorConfigInfo
        Dim Entity As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_IntegradorConfigInfo = Nothing

        Try

            Dim BllHeader As New CLS_MAESTRA With {
                .ConnectionString = ConnectionString
            }
            Dim HeaderTableName As String = BllHeader.GetHeaderTableName(BookName)


            If Not String.IsNullOrEmpty(HeaderTableName) Then
                ' A Nothing code is treated as an empty string, and each single quote is doubled
                ' so the value stays inside the literal; for Code "A'B" the condition becomes
                ' clave= 'A''B'.
                Dim Table As DataTable = ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {1}= '{2}'", HeaderTableName, "clave", If(Code, String.Empty).Replace("'", "''")), ConnectionString)

                If Table IsNot Nothing Then
                    If Table.Rows.Count > 0 Then
                        ' As with the Id overload, only the first row with that clave is mapped,
                        ' and Nothing is returned when none matches.
                        Entity = GetEntityObject(Table.Rows(0))
                    End If
                End If
            Else
                Throw New Exception(String.Format("{0}: NO EXISTE NINGÚN APUNTE BIBLIOGRÁFICO CONFIGURADO PARA ESTE TIPO DE OPERACIÓN", BookName))
            End If

        Catch ex As Exception
            Dim ErrorMessage As String = String.Format("ERROR EN CAPA DE DATOS: {0}", ex.Message)
            Console.WriteLine(ErrorMessage)
            Throw New Exception(ErrorMessage)
        End Try

        Return Entity
    End Function

    ''' <summary>
    ''' Carga la información del libro dado a partir de una fila de datos.
    ''' </summary>
    ''' <param name="Row">Un objeto tipo DataRow</param>
    ''' <returns>Retorna un objeto de CLS_IntegradorConfigInfo con la información recibida</returns>
    Public Function GetEntityObject(ByVal Row As DataRow) As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_IntegradorConfigInfo
        ' Row is the only input. Columns are read by name, so a table missing any of them (for
        ' example ViewId) raises an ArgumentException that is wrapped below.
        Dim entity As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_IntegradorConfigInfo

        Try

            ' A Nothing row is rejected here rather than returning Nothing, unlike the two lookups
            ' above, which return Nothing when they find no row.
            If Row IsNot Nothing Then
                Dim book As New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_IntegradorConfigInfo

                With book
                    If Not IsDBNull(Row("id")) Then .Id = Row("id")
                    ' Text columns are not checked for DBNull: DBNull.ToString gives an empty
                    ' string, so a null clave, nombre or descripcion becomes "" after Trim.
                    .Clave = Row("clave").ToString.Trim
                    .Nombre = Row("nombre").ToString.Trim
                    .Descripcion = Row("descripcion").ToString.Trim

                    ' Only a stored value equal to 1 turns on UsarAgenda; 0, 2 or any other number
                    ' gives False. This matches Insert and Update, which write 1 or 0.
                    If Not IsDBNull(Row("Usaragenda")) Then .UsarAgenda = IIf(Row("Usaragenda") = 1, True, False)

                    ' For these guarded columns a DBNull leaves the property at whatever value the
                    ' newly created info object already holds, instead of overwriting it.
                    If Not IsDBNull(Row("BookId")) Then .BookId = Row("BookId")
                    If Not IsDBNull(Row("ViewId")) Then .ViewId = Row("ViewId")
                    If Not IsDBNull(Row("ScheduleId")) Then .ScheduleId = Row("ScheduleId")
                    If Not IsDBNull(Row("ShowEmailButton")) Then .ShowEmailButton = Row("ShowEmailButton")

                    If Not IsDBNull(Row("SysAdd")) Then .SysAdd = Row("SysAdd")
                    If Not IsDBNull(Row("NoAdd")) Then .NoAdd = Row("NoAdd")
                    If Not IsDBNull(Row("SysEdit")) Then .SysEdit = Row("SysEdit")
                    If Not IsDBNull(Row("NoEdit")) Then .NoEdit = Row("NoEdit")

                    If Not IsDBNull(Row("SysDelete")) Then .SysDelete = Row("SysDelete")
                    If Not IsDBNull(Row("NoDelete")) Then .NoDelete = Row("NoDelete")

                    If Not IsDBNull(Row("SysTracing")) Then .SysTracing = Row("SysTracing")
                    If Not IsDBNull(Row("NoTracing")) Then .NoTracing = Row("NoTracing")

                    If Not IsDBNull(Row("SysTools")) Then .SysTools = Row("SysTools")
                    If Not IsDBNull(Row("NoTools")) Then .NoTools = Row("NoTools")

                    If Not IsDBNull(Row("AutoSummaryTypeNum")) Then .AutoSummaryTypeNum = Row("AutoSummaryTypeNum")

                End With

                entity = book
            Else
                Throw New Exception("NO EXISTE INFORMACIÓN PARA EL " & BookName)
            End If

        Catch ex As Exception
            Dim errString As String = String.Format("ERROR EN CAPA DE DATOS: {0}", ex.Message)

            Console.WriteLine(errString)
            Throw New Exception(errString)
        End Try

        Return entity
    End Function

    ''' <summary>
    ''' Obtiene el Id de un libro a partir de su código
    ''' </summary>
    ''' <param name="Code">Código del libro</param>
    ''' <returns>Un número con el Id identificado</returns>
    Public Function GetId(ByVal Code As String) As Integer
        ' GetId has no Try block, so lookup and query errors reach the caller without the
        ' data-layer prefix or console output.
        Dim BllHeader As New CLS_MAESTRA With {
                .ConnectionString = ConnectionString
        }

        Dim HeaderTableName As String = BllHeader.GetHeaderTableName(BookName)

        If Not String.IsNullOrEmpty(HeaderTableName) Then
            ' Uses the same quote doubling as the Code lookup and returns only the ID column of
            ' the first row the scalar query yields, converted implicitly to Integer.
            Return ExecuteScalar(String.Format("SELECT ID FROM {0} WHERE {1}= '{2}'", HeaderTableName, "clave", If(Code, String.Empty).Replace("'", "''")), ConnectionString)
        Else
            Throw New Exception(String.Format("{0}: NO EXISTE NINGÚN APUNTE BIBLIOGRÁFICO CONFIGURADO PARA ESTE TIPO DE OPERACIÓN", BookName))
        End If
    End Function

    ''' <summary>
    ''' Inserta un registro en la tabla iIntegradorConfig
    ''' </summary>
    ''' <param name="Additional">Un objeto CLS_IntegradorConfigInfo con la información del nuevo libro</param>
    ''' <returns>Un número entero con el Id del libro insertado.</returns>
    Public Function Insert(ByVal Additional As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_IntegradorConfigInfo) As Integer

        Try
            ' A Nothing argument is thrown inside the Try, so the caller sees "AL INSERTAR
            ' iIntegradorConfig: iIntegradorConfig: DEBE INSTANCIAR EL OBJETO".
            If Additional IsNot Nothing Then
                With Additional

                    ' Each entry pairs a column name with a value and a FieldType. Column names
                    ' must match those read by the DataRow overload so that a saved object loads
                    ' back the same way.
                    Dim Fields As New List(Of CLS_FieldValues)

                    ' The id column is left out of the insert field list; the method returns
                    ' whatever InsertinBook returns for the book.
                    Fields.Add(New CLS_FieldValues("clave", .Clave, FieldType.Texto))
                    Fields.Add(New CLS_FieldValues("nombre", .Nombre, FieldType.Texto))
                    Fields.Add(New CLS_FieldValues("descripcion", .Descripcion, FieldType.Texto))

                    Fields.Add(New CLS_FieldValues("BookId", .BookId, FieldType.Numero))
                    Fields.Add(New CLS_FieldValues("ViewId", .ViewId, FieldType.Numero))

                    ' UsarAgenda is stored as 1 or 0, the same numbers the DataRow overload
                    ' compares against when loading.
                    Fields.Add(New CLS_FieldValues("Usaragenda", IIf(.UsarAgenda, 1, 0), FieldType.Numero))
                    Fields.Add(New CLS_FieldValues("ScheduleId", .ScheduleId, FieldType.Numero))
                    ' ShowEmailButton and AutoSummaryTypeNum are sent with FieldType.SiNo rather
                    ' than Numero, so InsertinBook formats them by that type.
                    Fields.Add(New CLS_FieldValues("ShowEmailButton", .ShowEmailButton, FieldType.SiNo))

                    Fields.Add(New CLS_FieldValues("SysAdd", .SysAdd, FieldType.Numero))
                    Fields.Add(New CLS_FieldValues("NoAdd", .NoAdd, FieldType.Numero))
                    Fields.Add(New CLS_FieldValues("SysEdit", .SysEdit, FieldType.Numero))
                    Fields.Add(New CLS_FieldValues("NoEdit", .NoEdit, FieldType.Numero))

                    Fields.Add(New CLS_FieldValues("SysDelete", .SysDelete, FieldType.Numero))
                    Fields.Add(New CLS_FieldValues("NoDelete", .NoDelete, FieldType.Numero))
                    Fields.Add(New CLS_FieldValues("SysTracing", .SysTracing, FieldType.Numero))
                    Fields.Add(New CLS_FieldValues("NoTracing", .NoTracing, FieldType.Numero))

                    Fields.Add(New CLS_FieldValues("SysTools", .SysTools, FieldType.Numero))
                    Fields.Add(New CLS_FieldValues("NoTools", .NoTools, FieldType.Numero))

                    Fields.Add(New CLS_FieldValues("AutoSummaryTypeNum", .AutoSummaryTypeNum, FieldType.SiNo))

                    ' Insert identifies the target by BookName rather than by a resolved table
                    ' name; the Nothing argument is passed in the third position of InsertinBook.
                    Return InsertinBook(BookName, Fields, Nothing, ConnectionString)

                End With
            Else
                Throw New Exception(BookName & ": DEBE INSTANCIAR EL OBJETO")
            End If
        Catch ex As Exception
            Dim ErrorMessage As String = String.Format("AL INSERTAR " & BookName & ": {0}", ex.Message)
            Console.WriteLine(ErrorMessage)
            Throw New Exception(ErrorMessage)
        End Try
    End Function

    ''' <summary>
    ''' Actualiza en la base de datos la información de un libro dado
    ''' </summary>
    ''' <param name="Additional">Objeto del tipo CLS_IntegradorConfigInfo con la información a actualizar</param>
    ''' <returns>Un número entero con las filas afectadas</returns>
    Public Function Update(ByVal Additional As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_IntegradorConfigInfo) As Integer
        Try
            If Additional IsNot Nothing Then
                With Additional

                    Dim Fields As New List(Of CLS_FieldValues)

                    ' Unlike Insert, the field list here starts with id, and the same .Id is also
                    ' passed to UpdateinBook as its own argument.
                    Fields.Add(New CLS_FieldValues("id", .Id, FieldType.Numero))
                    Fields.Add(New CLS_FieldValues("clave", .Clave, FieldType.Texto))
                    Fields.Add(New CLS_FieldValues("nombre", .Nombre, FieldType.Texto))
                    Fields.Add(New CLS_FieldValues("descripcion", .Descripcion, FieldType.Texto))
                    Fields.Add(New CLS_FieldValues("BookId", .BookId, FieldType.Numero))

                    Fields.Add(New CLS_FieldValues("ViewId", .ViewId, FieldType.Numero))

                    ' Same 1/0 encoding as Insert, so a round trip through Update and the DataRow
                    ' overload keeps UsarAgenda unchanged.
                    Fields.Add(New CLS_FieldValues("Usaragenda", IIf(.UsarAgenda, 1, 0), FieldType.Numero))
                    Fields.Add(New CLS_FieldValues("ScheduleId", .ScheduleId, FieldType.Numero))
                    Fields.Add(New CLS_FieldValues("ShowEmailButton", .ShowEmailButton, FieldType.SiNo))

                    Fields.Add(New CLS_FieldValues("SysAdd", .SysAdd, FieldType.Numero))
                    Fields.Add(New CLS_FieldValues("NoAdd", .NoAdd, FieldType.Numero))
                    Fields.Add(New CLS_FieldValues("SysEdit", .SysEdit, FieldType.Numero))
                    Fields.Add(New CLS_FieldValues("NoEdit", .NoEdit, FieldType.Numero))

                    Fields.Add(New CLS_FieldValues("SysDelete", .SysDelete, FieldType.Numero))
                    Fields.Add(New CLS_FieldValues("NoDelete", .NoDelete, FieldType.Numero))
                    Fields.Add(New CLS_FieldValues("SysTracing", .SysTracing, FieldType.Numero))
                    Fields.Add(New CLS_FieldValues("NoTracing", .NoTracing, FieldType.Numero))

                    Fields.Add(New CLS_FieldValues("SysTools", .SysTools, FieldType.Numero))
                    Fields.Add(New CLS_FieldValues("NoTools", .NoTools, FieldType.Numero))

                    Fields.Add(New CLS_FieldValues("AutoSummaryTypeNum", .AutoSummaryTypeNum, FieldType.SiNo))

                    ' The result is whatever UpdateinBook returns for the row with this Id.
                    Return UpdateinBook(BookName, Fields, Nothing, .Id, ConnectionString)

                End With
            Else
                Throw New Exception(BookName & ": DEBE INSTANCIAR EL OBJETO")
            End If
        Catch ex As Exception
            ' The message is prefixed with "AL ACTUALIZAR iIntegradorConfig:" instead of the
            ' generic data-layer prefix, so callers can tell updates from inserts.
            Dim ErrorMessage As String = String.Format("AL ACTUALIZAR " & BookName & ": {0}", ex.Message)
            Console.WriteLine(ErrorMessage)
            Throw New Exception(ErrorMessage)
        End Try

    End Function

    ''' <summary>
    ''' Retorna una tabla con un reporte simple de los libros del tipo
    ''' </summary>
    ''' <returns>Un objeto de tipo DataTable con el reporte</returns>
    Public Function GetSimpleReport() As System.Data.DataTable
        Dim Table As DataTable

        Try

            Dim BllHeader As New CLS_MAESTRA With {
                .ConnectionString = ConnectionString
            }
            Dim HeaderTableName As String = BllHeader.GetHeaderTableName(BookName)

            If Not String.IsNullOrEmpty(HeaderTableName) Then

                ' The query is built line by line; for table T it reads "select id", ", clave as
                ' Clave, nombre as Descripcion ...", "from T", "order by id", each ending in a
                ' line break.
                Dim Commando As New Text.StringBuilder

                Commando.AppendLine(String.Format("select {0}", "id"))
                ' The aliases give the report capitalised column names Clave, Nombre and
                ' Descripcion, while id keeps its own name.
                Commando.AppendLine(String.Format("    , {0} as Clave, {1} as Nombre, {2} as Descripcion", "clave", "nombre", "descripcion"))
                Commando.AppendLine(String.Format("from {0}", HeaderTableName))
                Commando.AppendLine(String.Format("order by {0}", "id"))

                ' Table is assigned only on this path; every other path throws, so the Return
                ' below is reached only after a query result.
                Table = ExecuteDatatable(Commando.ToString, ConnectionString)

            Else
                Throw New Exception(String.Format("{0}: NO EXISTE NINGÚN APUNTE BIBLIOGRÁFICO CONFIGURADO PARA ESTE TIPO DE OPERACIÓN", BookName))
            End If


        Catch ex As Exception
            Dim ErrorMessage As String = String.Format("ERROR EN CAPA DE DATOS: {0}", ex.Message)
            Console.WriteLine(ErrorMessage)
            Throw New Exception(ErrorMessage)
        End Try

        Return Table

    End Function

    Public Function GetViewTableIntegradorBook(ByVal IntegradorBookId As Integer) As DataTable
        Dim Table As DataTable

        Table = Nothing

        Try
            Dim BllHeader As New CLS_MAESTRA With {
                .ConnectionString = ConnectionString
            }

            'Es la tabla del libro especificado para la vista
            Dim HeaderTableName As String = BllHeader.GetHeaderTableName(IntegradorBookId)

            If Not String.IsNullOrEmpty(HeaderTableName) Then
                ' TOP 1 returns the full column set of that book's table with at most one row; an
                ' empty table still yields its columns and no rows.
                Table = ExecuteDatatable(String.Format("SELECT TOP 1 * FROM {0}", HeaderTableName), ConnectionString)
            Else
                ' The message names this class's BookName even though the failed lookup was for
                ' IntegradorBookId.
                Throw New Exception(String.Format("{0}: NO EXISTE NINGÚN APUNTE BIBLIOGRÁFICO CONFIGURADO PARA ESTE TIPO DE OPERACIÓN", BookName))
            End If

        Catch ex As Exception
            Dim ErrorMessage As String = String.Format("ERROR EN CAPA DE DATOS: {0}", ex.Message)
            Console.WriteLine(ErrorMessage)
            Throw New Exception(ErrorMessage)
        End Try

        Return Table
    End Function
    Public Function GetSimpleIntegradorActualizarProyectobyBiblioteca() As System.Data.DataTable
        Dim Table As DataTable

        Try

            Dim BllHeader As New CLS_MAESTRA With {
                .ConnectionString = ConnectionString
            }
            Dim HeaderTableName As String = BllHeader.GetHeaderTableName(BookName)

            If Not String.IsNullOrEmpty(HeaderTableName) Then

                Dim Commando As New Text.StringBuilder

                With Commando

                    .AppendLine(String.Format("select {0}", "id"))
                    ' Same report as GetSimpleReport plus the BookId column exposed as
                    ' IdBiblioteca, still ordered by id.
                    .AppendLine(String.Format("    , {0} as Clave, {1} as Nombre, {2} as Descripcion, {3} as IdBiblioteca", "clave", "nombre", "descripcion", "BookId"))
                    .AppendLine(String.Format("from {0}", HeaderTableName))
                    .AppendLine(String.Format("order by {0}", "id"))
                End With

                ' As in GetSimpleReport, Table is assigned only here; a missing header table
                ' throws before the Return is reached.
                Table = ExecuteDatatable(Commando.ToString, ConnectionString)

            Else
                Throw New Exception(String.Format("{0}: NO EXISTE NINGÚN APUNTE BIBLIOGRÁFICO CONFIGURADO PARA ESTE TIPO DE OPERACIÓN", BookName))
            End If


        Catch ex As Exception
            Dim ErrorMessage As String = String.Format("ERROR EN CAPA DE DATOS: {0}", ex.Message)
            Console.WriteLine(ErrorMessage)
            Throw New Exception(ErrorMessage)
        End Try

        Return Table

    End Function
End Class
End Namespace
