' Reads and writes document signature records of the "iFirmaDelDocumento" book. The constructor
' resolves the physical table name once through CLS_MAESTRA, and the lookups and the delete format
' that name into their SQL text. GetEntityObject(Row) maps a single row to
' CLS_FirmaDelDocumentoInfo and is reused by the Id and cycle/document/group-order lookups; the
' other lookups return the DataTable itself. Inserts and updates build lists of CLS_FieldValues
' for Functions.InsertinBook/UpdateinBook instead of SQL. The trigger methods query
' iTriggers_Config and iTriggers by fixed names and fall back to False or a default trigger header
' on any error.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.[GLOBAL]
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums

Namespace eBook.DataLayer.InternalBooks

Public Class CLS_FirmaDelDocumentoDAL

    Public Const BookName As String = "iFirmaDelDocumento"
    ''' <summary>
    ''' Physical table name used by the lookups and Delete; it stays empty unless the constructor
    ''' resolved it, and setting ConnectionString afterwards does not fill it in.
    ''' </summary>
    Dim tableName As String = String.Empty
    Dim _ConnectionString As String

#Region " Class Properties "
    Public Property ConnectionString() As String
        Get
            Return _ConnectionString
        End Get
        Set(ByVal Value As String)
            Me._ConnectionString = Value
        End Set
    End Property
#End Region

    'Methods
    Public Sub New()
        ' The connection string and the table name are set only when CONFIG carries a non-empty
        ' system connection string; otherwise the caller has to assign ConnectionString.
        If CONFIG Is Nothing = False Then
            If String.IsNullOrEmpty(CONFIG.SystemConnectionString) = False Then
                Me._ConnectionString = CONFIG.SystemConnectionString
                Dim Dao As New eBOOK.DataLayer.CLS_MAESTRA()
                Me.tableName = Dao.GetHeaderTableName(BookName)
            End If
        End If

    End Sub
    ''' <summary>
    ''' A Nothing row yields a new entity with default values. A DBNull column leaves its property
    ''' at the default, so a missing date comes back as the default Date, which Insert and Update
    ''' then treat as no date.
    ''' </summary>
    Public Function GetEntityObject(ByVal Row As DataRow) As CLS_FirmaDelDocumentoInfo
        Dim Result As New CLS_FirmaDelDocumentoInfo
        If Row Is Nothing = False Then
            With Result

                If Not IsDBNull(Row("Id")) Then .Id = Row("Id")
                If Not IsDBNull(Row("FechaFirmado")) Then .FechaFirmado = row("FechaFirmado")
                If Not IsDBNull(Row("GrupoFirmante")) Then .GrupoFirmante = row("GrupoFirmante")
                ' Iniciales and FirmaEncriptada need no DBNull check because DBNull converts to an
                ' empty string, so these come back as empty text rather than Nothing.
                .Iniciales = Row("Iniciales").ToString.Trim
                If Not IsDBNull(Row("DocId")) Then .DocId = Row("DocId")
                If Not IsDBNull(Row("Ciclo")) Then .Ciclo = Row("Ciclo")
                .FirmaEncriptada = Row("FirmaEncriptada").ToString.Trim
                If (Not IsDBNull(Row("Cancelada"))) Then .Cancelada = row("Cancelada")
                If Not IsDBNull(Row("FechaCancelacion")) Then .FechaCancelacion = row("FechaCancelacion")
                If Not IsDBNull(Row("GrupoOrden")) Then .GrupoOrden = row("GrupoOrden")
                If Not IsDBNull(Row("DocumentoBookId")) Then .DocumentoBookId = row("DocumentoBookId")
                If Not IsDBNull(Row("Devuelto")) Then .Devuelto = row("Devuelto")
                If Not IsDBNull(Row("FechaDevolucion")) Then .FechaDevolucion = row("FechaDevolucion")

            End With
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Returns every record of the book, with no filter or order.
    ''' </summary>
    Public Function GetEntityObject() As DataTable

        Dim sql As String = "SELECT *  FROM {0}"
        Dim Result As DataTable = SqlHelper.ExecuteDatatable(String.Format(sql, Me.tableName), ConnectionString)
        Return Result
    End Function

    Public Function GetEntityObject(ByVal Id As Integer) As CLS_FirmaDelDocumentoInfo

        Dim sql As String = "SELECT *  From {0} Where Id={1}"
        Dim Table As DataTable = SqlHelper.ExecuteDatatable(String.Format(sql, Me.tableName, Id), ConnectionString)
        ' Expects the Id to exist: when nothing matches, Rows(0) raises an exception instead of
        ' returning Nothing.
        Return GetEntityObject(Table.Rows(0))

    End Function

    ''' <summary>
    ''' Each column carries a FieldType so InsertinBook can format its value, and that helper's
    ''' result is returned. When the argument is Nothing no Return runs, so the caller gets 0.
    ''' </summary>
    Public Function Insert(ByVal FirmaDelDocumentoInfo As CLS_FirmaDelDocumentoInfo) As Integer
        If FirmaDelDocumentoInfo Is Nothing = False Then
            With FirmaDelDocumentoInfo
                Dim Values As New List(Of CLS_FieldValues)
                Values.Add(New CLS_FieldValues("FechaFirmado", .FechaFirmado, FieldType.Fecha))
                Values.Add(New CLS_FieldValues("GrupoFirmante", .GrupoFirmante, FieldType.Numero))
                Values.Add(New CLS_FieldValues("Iniciales", .Iniciales, FieldType.Texto))
                Values.Add(New CLS_FieldValues("DocId", .DocId, FieldType.Numero))
                Values.Add(New CLS_FieldValues("Ciclo", .Ciclo, FieldType.Numero))
                Values.Add(New CLS_FieldValues("FirmaEncriptada", .FirmaEncriptada, FieldType.Texto))
                Values.Add(New CLS_FieldValues("Cancelada", .Cancelada, FieldType.SiNo))
                ' A date equal to Nothing (the default Date) is left out of the list instead of
                ' being sent, so an unset cancellation date is not passed on; FechaDevolucion
                ' below follows the same rule.
                If .FechaCancelacion <> Nothing Then
                    Values.Add(New CLS_FieldValues("FechaCancelacion", .FechaCancelacion, FieldType.Fecha))
                End If
                Values.Add(New CLS_FieldValues("GrupoOrden", .GrupoOrden, FieldType.Numero))
                Values.Add(New CLS_FieldValues("DocumentoBookId", .DocumentoBookId, FieldType.Numero))
                Values.Add(New CLS_FieldValues("Devuelto", .Devuelto, FieldType.SiNo))


                If .FechaDevolucion <> Nothing Then
                    Values.Add(New CLS_FieldValues("FechaDevolucion", .FechaDevolucion, FieldType.Fecha))
                End If

                Return Functions.InsertinBook(BookName, Values, Nothing, ConnectionString)
            End With
        End If
    End Function

    ''' <summary>
    ''' Sends the same columns as Insert except FirmaEncriptada, keyed by the entity's Id; a Nothing
    ''' argument likewise returns 0.
    ''' </summary>
    Public Function Update(ByVal FirmaDelDocumentoInfo As CLS_FirmaDelDocumentoInfo) As Integer

        If FirmaDelDocumentoInfo Is Nothing = False Then
            With FirmaDelDocumentoInfo
                Dim Values As New List(Of CLS_FieldValues)
                Values.Add(New CLS_FieldValues("FechaFirmado", .FechaFirmado, FieldType.Fecha))
                Values.Add(New CLS_FieldValues("GrupoFirmante", .GrupoFirmante, FieldType.Numero))
                Values.Add(New CLS_FieldValues("Iniciales", .Iniciales, FieldType.Texto))
                Values.Add(New CLS_FieldValues("DocId", .DocId, FieldType.Numero))
                Values.Add(New CLS_FieldValues("Ciclo", .Ciclo, FieldType.Numero))
                Values.Add(New CLS_FieldValues("Cancelada", .Cancelada, FieldType.SiNo))
                If .FechaCancelacion <> Nothing Then
                    Values.Add(New CLS_FieldValues("FechaCancelacion", .FechaCancelacion, FieldType.Fecha))
                End If
                Values.Add(New CLS_FieldValues("GrupoOrden", .GrupoOrden, FieldType.Numero))
                Values.Add(New CLS_FieldValues("DocumentoBookId", .DocumentoBookId, FieldType.Numero))
                Values.Add(New CLS_FieldValues("Devuelto", .Devuelto, FieldType.SiNo))


                If .FechaDevolucion <> Nothing Then
                    Values.Add(New CLS_FieldValues("FechaDevolucion", .FechaDevolucion, FieldType.Fecha))
                End If

                Return Functions.UpdateinBook(BookName, Values, Nothing, .Id, ConnectionString)
            End With
        End If

    End Function


    ''' <summary>
    ''' Returns whatever ExecuteScalar yields for this DELETE, converted to Integer.
    ''' </summary>
    Public Function Delete(ByVal Id As Integer) As Integer
        Dim sql As String = "Delete From {0} Where Id = {1}"
        Dim Result As Integer = SqlHelper.ExecuteScalar(String.Format(sql, Me.tableName, Id), ConnectionString)

        Return Result


    End Function

    Public Function GetEntityObjectByGrupo(ByVal GroupCode As Integer) As DataTable
        Dim sql As String = "select *  FROM {0} where {1}={2}"

        Dim result As DataTable = SqlHelper.ExecuteDatatable(String.Format(sql, Me.tableName, "GrupoFirmante", GroupCode), ConnectionString)

        Return result
    End Function


    Public Function getEntityObjectByCicloDocumentoDataTable(ByVal CicloId As Integer, ByVal DocId As Integer) As DataTable
        Dim sql As String = "SELECT * FROM {0} Where {1}={2} and {3}={4} "

        Dim result As DataTable = SqlHelper.ExecuteDatatable(String.Format(sql, Me.tableName, "Ciclo", CicloId, "DocId", DocId), ConnectionString)
        Return result
    End Function

    ''' <summary>
    ''' Returns an entity only when exactly one row matches the cycle, document and group order; no
    ''' match, several matches or a Nothing table give Nothing. For example, two rows with Ciclo 3,
    ''' DocId 10 and GrupoOrden 1 return Nothing rather than either row.
    ''' </summary>
    Public Function getEntityObjectByCicloDocumentoCancelar(ByVal CicloId As Integer, ByVal DocId As Integer, ByVal GrupoOrden As Integer) As CLS_FirmaDelDocumentoInfo
        Dim sql = "SELECT *  FROM {0} Where {1}={2} and {3}={4} and {5}= {6} "

        Dim Table = SqlHelper.ExecuteDatatable(String.Format(sql, Me.tableName, "Ciclo", CicloId, "DocId", DocId, "GrupoOrden", GrupoOrden), ConnectionString)
        If Table Is Nothing = False Then
            If Table.Rows.Count = 1 Then
                getEntityObjectByCicloDocumentoCancelar = GetEntityObject(Table.Rows(0))
            Else
                Return Nothing
            End If

        Else
            getEntityObjectByCicloDocumentoCancelar = Nothing
        End If

    End Function

    Public Function getEntityObjectsbyCicloGrupo(ByVal CicloId As Integer, ByVal GrupoId As Integer) As DataTable
        Dim sql = "SELECT *  FROM {0} Where {1}={2} and {3}={4} "

        Dim result = SqlHelper.ExecuteDatatable(String.Format(sql, Me.tableName, "Ciclo", CicloId, "GrupoFirmante", GrupoId), ConnectionString)
        Return result
    End Function

    ''' <summary>
    ''' Rows come ordered by GrupoOrden. Only Cancelado = 1 adds AND (Cancelada&lt;&gt;1), which
    ''' drops cancelled signatures; any other value, such as 0, fills {5} with an empty string and
    ''' returns every signature of the document in that cycle.
    ''' </summary>
    Public Function getEntityObjectByIdDoc(ByVal IdCiclo As Integer, ByVal IdDoc As Integer, ByVal Cancelado As Integer) As DataTable
        Dim sql As String = "SELECT *  FROM {0} Where {1}={2} and {3}={4} {5} Order by GrupoOrden "
        Dim DocumentoBookName As String = String.Empty

        Dim Dao As New CLS_MAESTRA()
        DocumentoBookName = Dao.GetHeaderTableName(CLS_DocumentoDAL.BookName)

        Dim Result As DataTable = SqlHelper.ExecuteDatatable(String.Format(sql, Me.tableName, "Ciclo", IdCiclo, "DocId", IdDoc, If(Cancelado = 1, "AND (Cancelada<>1)", String.Empty)), ConnectionString)
        Return Result
    End Function

    ''' <summary>
    ''' Trigger 0 looks up 'trDOCUMENTO' and any other value 'trCICLOS'. Errors are caught and give
    ''' False, so False alone does not separate a missing entry from a query that failed.
    ''' </summary>
    Public Function ExistsDefaultTrigger_Config(ByVal trigger As Integer) As Boolean
        Try
            Dim dtTrigger As DataTable
            dtTrigger = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM iTriggers_Config WHERE TriggerTable={0}", If(trigger = 0, "'trDOCUMENTO'", "'trCICLOS'")), _ConnectionString)
            If Not dtTrigger Is Nothing Then
                If dtTrigger.Rows.Count > 0 Then
                    Return True
                End If
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same lookup as ExistsDefaultTrigger_Config, but matched against iTriggers.ObjectTable.
    ''' </summary>
    Public Function ExistsBookTrigger(ByVal trigger As Integer) As Boolean
        Try
            Dim dtTrigger As DataTable
            dtTrigger = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM iTriggers WHERE ObjectTable={0}", If(trigger = 0, "'trDOCUMENTO'", "'trCICLOS'")), _ConnectionString)
            If Not dtTrigger Is Nothing Then
                If dtTrigger.Rows.Count > 0 Then
                    Return True
                End If
            End If
            Return False
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds trigger text from the Settings rows of the named trigger, read in autoid order. A
    ''' Nothing name becomes empty and single quotes are doubled before it goes into the query. When
    ''' nothing is collected, no rows come back or any error occurs, the fixed CREATE TRIGGER header
    ''' is returned.
    ''' </summary>
    Public Function getTriggerData(ByVal trigger As String) As String
        Dim defaultTrigger As String = "CREATE TRIGGER [dbo].[iTrigger] ON [dbo].[iTriggers] FOR INSERT,UPDATE AS"
        Dim tri As String
        Dim add As Boolean = True
        Try
            Dim row As Integer
            Dim tTrigger As DataTable
            Dim result As String = String.Empty
            tTrigger = SqlHelper.ExecuteDatatable(String.Format("select * FROM iTriggers WHERE TriggerName='{0}' order by autoid ASC", If(trigger, String.Empty).Replace("'", "''")), _ConnectionString)
            If tTrigger IsNot Nothing AndAlso tTrigger.Rows.Count > 0 Then
                row = 0
                ' row always equals the index of the current row because it grows on every pass.
                ' Rows before the first one whose trimmed Settings equals the header are skipped;
                ' from that row on, add stays False and the untrimmed Settings of indexes 5
                ' through Count-2 are appended. For example, with 10 rows and the header at index
                ' 0, indexes 5 to 8 are appended; with the header at index 7, only 7 and 8.
                For Each r As DataRow In tTrigger.Rows
                    tri = r("Settings").ToString().Trim()
                    If add AndAlso tri <> "CREATE TRIGGER [dbo].[iTrigger] ON [dbo].[iTriggers] FOR INSERT,UPDATE AS" Then
                        row = row + 1
                    Else
                        add = False
                        If (row > 4 And row <= tTrigger.Rows.Count - 2) Then
                            result += tTrigger.Rows(row)("Settings")
                        End If
                        row = row + 1
                    End If
                Next
                getTriggerData = If(Not String.IsNullOrEmpty(result), result, defaultTrigger)
            Else
                getTriggerData = defaultTrigger
            End If
        Catch
            getTriggerData = defaultTrigger
        End Try
    End Function

End Class
End Namespace
