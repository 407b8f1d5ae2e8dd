' Reads and writes signature-batch records for the iFirmasPorLote book, which keeps a header table
' with one row per batch and a detail table of documents. The constructor resolves both table
' names and the connection string from the global configuration, and every other method builds its
' SQL from those fields. An instance created while that configuration is missing or empty
' therefore holds empty table names and no connection string. Reads map header columns onto
' CLS_FirmaPorLoteInfo and detail rows onto its Detalle list, while Insert and update flatten the
' same object into field/value lists for the shared book functions. Deletion sets Estado instead
' of removing rows.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.EVRERA
Imports LORVAVEX.EVRERA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.Common

Namespace eBOOK.DataLayer.InternalBooks

Public Class CLS_FirmasPorLoteDAL

    ''' <summary>
    ''' Key used both to look up the physical table names through CLS_MAESTRA and to identify the
    ''' book for InsertinBook and UpdateinBook.
    ''' </summary>
    Public Const BookName As String = "iFirmasPorLote"
    ''' <summary>
    ''' Nombre de la tabla donde se guarda la informaciòn de los libros
    ''' </summary>
    ''' <remarks></remarks>
    Private strHeaderTableName As String = String.Empty
    Private strDetailTableName As String = String.Empty

    Public Sub New()

        ' Both checks must pass before anything is assigned. Otherwise ConnectionString stays
        ' Nothing and both table names stay empty, so later queries are built against an empty
        ' table name.
        If Not [GLOBAL].CONFIG Is Nothing Then
            If Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
                ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
                Dim system_eBook As New CLS_MAESTRA
                strHeaderTableName = system_eBook.GetHeaderTableName(BookName)
                strDetailTableName = system_eBook.GetDetailTableName(BookName)
            End If
        End If

    End Sub

    Public Property ConnectionString As String

    ''' <summary>
    ''' Returns the current highest folio without adding one to it. The subquery takes MAX(Folio)
    ''' over all rows, and the outer query keeps that row only if its ESTADO is 1. For example,
    ''' folios 5 (Estado 1) and 7 (Estado 0) give no row, so the result is 0, not 5.
    ''' </summary>
    Public Function GetNextFolio() As Integer
        Try
            Dim dtFolio As New DataTable
            dtFolio = SqlHelper.ExecuteDatatable(String.Format("Select Folio From {0} Where Folio = (Select MAX(Folio) FROM {0}) and ESTADO = 1", strHeaderTableName), ConnectionString)
            If Not dtFolio Is Nothing Then
                If dtFolio.Rows.Count > 0 Then
                    ' If several rows share the maximum folio, the last row read is used. The
                    ' value is converted implicitly to Integer.
                    Return dtFolio.Rows(dtFolio.Rows.Count - 1).Item(COL_Folio)
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Maps one header row to an entity. Any column holding DBNull leaves the entity's default
    ''' value in place. The row must contain every column referenced here, because indexing a column
    ''' that is not present throws.
    ''' </summary>
    Public Function GetEntityObject(ByVal Row As DataRow) As CLS_FirmaPorLoteInfo
        If Row Is Nothing Then
            Throw New Exception("No existen datos disponibles para obtener el objeto de datos ")
        End If
        Dim NewEntity As New CLS_FirmaPorLoteInfo

        With NewEntity
            If Not IsDBNull(Row(COL_Id)) Then
                .Id = CType(Row(COL_Id), Integer)
            End If
            If Not IsDBNull(Row(COL_ClaveLote)) Then
                .ClaveLote = CType(Row(COL_ClaveLote), String)
            End If
            If Not IsDBNull(Row(COL_DescripcionLote)) Then
                .DescripcionLote = CType(Row(COL_DescripcionLote), String)
            End If
            If Not IsDBNull(Row(COL_FechaFirmado)) Then
                .FechaFirmado = CType(Row(COL_FechaFirmado), Date)
            End If
            If Not IsDBNull(Row(COL_Folio)) Then
                .FolioLote = CType(Row(COL_Folio), Integer)
            End If
            If Not IsDBNull(Row(COL_CicloFirmaId)) Then
                .CicloFirmaId = CType(Row(COL_CicloFirmaId), Integer)
            End If
            If Not IsDBNull(Row(COL_Paso)) Then
                .Paso = CType(Row(COL_Paso), Integer)
            End If
        End With

        Return NewEntity
    End Function

    ''' <summary>
    ''' Returns the raw header rows whose Estado is not 0, not entity objects.
    ''' </summary>
    Public Function GetEntityObject() As DataTable

        Return SQLHelper.ExecuteDatatable(String.Format("Select * from {0} WHERE ESTADO <> 0", strHeaderTableName), ConnectionString)

    End Function

    ''' <summary>
    ''' Builds the entity from the first header row with that ID. If no header row exists, a blank
    ''' entity is still returned, carrying whatever detail rows match. Detail rows are selected by
    ''' the detail table's ID column equal to the same Id. Any failure is rethrown as a new
    ''' exception that carries only the original message.
    ''' </summary>
    Public Function GetEntityObject(ByVal Id As Integer) As CLS_FirmaPorLoteInfo

        Try

            Dim HeaderTable As DataTable = SQLHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE ID = {1}", strHeaderTableName, Id), ConnectionString)
            Dim newObject As New CLS_FirmaPorLoteInfo

            If Not HeaderTable Is Nothing Then
                If HeaderTable.Rows.Count > 0 Then
                    With newObject
                        ' IIf evaluates both branches. The current property value is kept whenever
                        ' the column is DBNull.
                        .Id = IIf(IsDBNull(HeaderTable.Rows(0).Item(COL_Id)), .Id, HeaderTable.Rows(0).Item(COL_Id))
                        .ClaveLote = IIf(IsDBNull(HeaderTable.Rows(0).Item(COL_ClaveLote)), .ClaveLote, HeaderTable.Rows(0).Item(COL_ClaveLote))
                        .DescripcionLote = IIf(IsDBNull(HeaderTable.Rows(0).Item(COL_DescripcionLote)), .DescripcionLote, HeaderTable.Rows(0).Item(COL_DescripcionLote))
                        .FechaFirmado = IIf(IsDBNull(HeaderTable.Rows(0).Item(COL_FechaFirmado)), .FechaFirmado, HeaderTable.Rows(0).Item(COL_FechaFirmado))
                        .FolioLote = IIf(IsDBNull(HeaderTable.Rows(0).Item(COL_Folio)), .FolioLote, HeaderTable.Rows(0).Item(COL_Folio))
                        .CicloFirmaId = IIf(IsDBNull(HeaderTable.Rows(0).Item(COL_CicloFirmaId)), .CicloFirmaId, HeaderTable.Rows(0).Item(COL_CicloFirmaId))
                        .Paso = IIf(IsDBNull(HeaderTable.Rows(0).Item(COL_Paso)), .Paso, HeaderTable.Rows(0).Item(COL_Paso))
                    End With
                End If
            End If

            Dim DetailTable As DataTable = SQLHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE ID = {1}", strDetailTableName, Id), ConnectionString)
            If Not DetailTable Is Nothing Then
                If DetailTable.Rows.Count > 0 Then
                    For Each row As DataRow In DetailTable.Rows
                        Dim newDETObject As New CLS_FirmasPorLoteDETInfo
                        With newDETObject
                            ' The If operator evaluates only the chosen branch. DBNull becomes 0
                            ' for the ids and False for Devuelto.
                            .IdLote = If(IsDBNull(row(COL_IdLote)), 0, row(COL_IdLote))
                            .IdDocumento = If(IsDBNull(row(COL_IdDocumento)), 0, row(COL_IdDocumento))
                            .Devuelto = If(IsDBNull(row(COL_Devuelto)), False, row(COL_Devuelto))
                        End With

                        newObject.Detalle.Add(newDETObject)
                    Next
                End If
            End If

            Return newObject

        Catch ex As Exception
            Dim msg As String = String.Format("No se pudo traer el objeto de datos. {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

    ''' <summary>
    ''' Header Id is not sent, only the batch fields. Each Detalle item becomes its own field list,
    ''' in list order. The return value is whatever InsertinBook produces for these lists on this
    ''' connection.
    ''' </summary>
    Public Function Insert(ByVal FirmasPorLote As CLS_FirmaPorLoteInfo) As Integer

        If FirmasPorLote Is Nothing Then
            Throw New Exception("Vacio")
        End If

        Dim ListOfParameters As New List(Of CLS_FieldValues)

        With FirmasPorLote
            ListOfParameters.Add(New CLS_FieldValues(COL_ClaveLote, .ClaveLote))
            ListOfParameters.Add(New CLS_FieldValues(COL_DescripcionLote, .DescripcionLote))
            ListOfParameters.Add(New CLS_FieldValues(COL_FechaFirmado, .FechaFirmado, ModEnums.FieldType.Fecha))
            ListOfParameters.Add(New CLS_FieldValues(COL_Folio, .FolioLote, ModEnums.FieldType.Numero))
            ListOfParameters.Add(New CLS_FieldValues(COL_CicloFirmaId, .CicloFirmaId, ModEnums.FieldType.Numero))
            ListOfParameters.Add(New CLS_FieldValues(COL_Paso, .Paso, ModEnums.FieldType.Numero))
        End With

        Dim ListOfDetailParameters As New List(Of List(Of CLS_FieldValues))

        For Each detail In FirmasPorLote.Detalle
            Dim workingDetailList As New List(Of CLS_FieldValues)
            With detail
                workingDetailList.Add(New CLS_FieldValues(COL_IdLote, .IdLote, ModEnums.FieldType.Numero))
                workingDetailList.Add(New CLS_FieldValues(COL_IdDocumento, .IdDocumento, ModEnums.FieldType.Numero))
                workingDetailList.Add(New CLS_FieldValues(COL_Devuelto, .Devuelto, ModEnums.FieldType.SiNo))
            End With
            ListOfDetailParameters.Add(workingDetailList)
        Next

        Return Functions.InsertinBook(BookName, ListOfParameters, ListOfDetailParameters, ConnectionString)

    End Function

    ''' <summary>
    ''' Builds the same header and detail lists as Insert. However, it has no Nothing check, so a
    ''' null argument fails on the first property access. It passes the entity Id and no connection
    ''' string to UpdateinBook.
    ''' </summary>
    Public Function update(ByVal FirmasPorLote As CLS_FirmaPorLoteInfo) As Integer
        Dim ListOfParameters As New List(Of CLS_FieldValues)

        With FirmasPorLote
            ListOfParameters.Add(New CLS_FieldValues(COL_ClaveLote, .ClaveLote))
            ListOfParameters.Add(New CLS_FieldValues(COL_DescripcionLote, .DescripcionLote))
            ListOfParameters.Add(New CLS_FieldValues(COL_FechaFirmado, .FechaFirmado, ModEnums.FieldType.Fecha))
            ListOfParameters.Add(New CLS_FieldValues(COL_Folio, .FolioLote, ModEnums.FieldType.Numero))
            ListOfParameters.Add(New CLS_FieldValues(COL_CicloFirmaId, .CicloFirmaId, ModEnums.FieldType.Numero))
            ListOfParameters.Add(New CLS_FieldValues(COL_Paso, .Paso, ModEnums.FieldType.Numero))
        End With

        Dim ListOfDetailParameters As New List(Of List(Of CLS_FieldValues))

        For Each detail In FirmasPorLote.Detalle
            Dim workingDetailList As New List(Of CLS_FieldValues)
            With detail
                workingDetailList.Add(New CLS_FieldValues(COL_IdLote, .IdLote, ModEnums.FieldType.Numero))
                workingDetailList.Add(New CLS_FieldValues(COL_IdDocumento, .IdDocumento, ModEnums.FieldType.Numero))
                workingDetailList.Add(New CLS_FieldValues(COL_Devuelto, .Devuelto, ModEnums.FieldType.SiNo))
            End With
            ListOfDetailParameters.Add(workingDetailList)
        Next

        Return Functions.UpdateinBook(BookName, ListOfParameters, ListOfDetailParameters, FirmasPorLote.Id)

    End Function

    ''' <summary>
    ''' Soft delete: the header row is kept and its Estado is set to 0, which hides it from the list
    ''' and help queries. True is returned whether or not any row matched.
    ''' </summary>
    Public Function Delete(ByVal Id As Integer) As Boolean
        SqlHelper.ExecuteNonQuery(String.Format("Update {0} SET Estado = 0 WHERE ID = {1}", strHeaderTableName, Id), ConnectionString)
        Return True
    End Function

    ''' <summary>
    ''' Sets Estado to 2 on the detail rows matching Id, CicloId and Paso. The format string
    ''' references placeholders 1 to 4, so it targets the detail table. Returns False when no row
    ''' was changed.
    ''' </summary>
    Public Function DeleteDET(ByVal Id As Integer, ByVal CicloId As Integer, ByVal Paso As Integer) As Boolean
        If (SqlHelper.ExecuteNonQuery(String.Format("Update {1} SET Estado = 2 WHERE Id = {2} AND CicloId = {3} AND Paso = {4}", strHeaderTableName, strDetailTableName, Id, CicloId, Paso), ConnectionString) <= 0) Then
            Return False
        End If
        Return True
    End Function

    Public Function MarcarDevueltoLoteDet(ByVal Id As Integer, ByVal CicloId As Integer, ByVal Paso As Integer) As Boolean
        ' Marks matching detail rows as returned. It clears their folio, sets Estado to 0, and
        ' stamps FechaDevuelto with the database server's current time from getdate(). Returns
        ' False when no row matched.
        If (SqlHelper.ExecuteNonQuery(String.Format("Update {1} SET Devuelto = 1, Folio = 0, Estado = 0, FechaDevuelto = getdate() WHERE Id = {2} AND CicloId = {3} AND Paso = {4}", strHeaderTableName, strDetailTableName, Id, CicloId, Paso), ConnectionString) <= 0) Then
            Return False
        End If
        Return True
    End Function

    Public Function GetSimpleHelpTable() As DataTable
        ' Returns only Id and description pairs for lookup lists, newest Id first, excluding rows
        ' with Estado 0.
        Return SqlHelper.ExecuteDatatable(String.Format("SELECT {0}, {1} FROM {2} WHERE Estado <> 0 ORDER BY Id DESC", COL_Id, COL_DescripcionLote, strHeaderTableName), ConnectionString)
    End Function

End Class

End Namespace
