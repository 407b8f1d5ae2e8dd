' Reads and writes records holding Clave, Descripcion and CuentaContable in a book whose header
' table is resolved by name through CLS_MAESTRA on each call. Reads format a query around that
' table name and map the first returned row into a CLS_CuentaPagoInfo. Writes pass field/value
' lists to Functions.InsertinBook and UpdateinBook under the same book name. The methods react
' differently when the header table cannot be resolved: the lookup returns Nothing, the record
' check returns False, and the help table throws.
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.Facturak
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.PROCNASA.FactoraExt
Imports System.Data.SqlClient
Imports System.Text

Namespace eBook.DataLayer.Facturak
    Public Class CLS_CuentaPagoDAL

        ''' <summary>
        ''' When CONFIG supplies no system connection string, ConnectionString stays Nothing until a
        ''' caller sets it.
        ''' </summary>
        Public Sub New()
            If Not CONFIG Is Nothing AndAlso Not String.IsNullOrEmpty(CONFIG.SystemConnectionString) Then
                ConnectionString = CONFIG.SystemConnectionString
            End If
        End Sub

#Region "Constanes"

        Public Const BookName As String = "RecepcionPagosCuenta"

#End Region

#Region "Propiedades"

        Public Property ConnectionString As String

#End Region

#Region "Metodos Generales"

        ''' <summary>
        ''' Returns Nothing when the header table name is empty or no row matches Code.
        ''' </summary>
        Public Function GetEntityObject(ByVal Code As String) As CLS_CuentaPagoInfo
            GetEntityObject = Nothing
            Dim HeaderTableName As String = New CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}.GetHeaderTableName(p.a(-941553102))
            Dim Table As String = HeaderTableName
            Dim FilterField As String = p.a(-941371494)
            If String.IsNullOrEmpty(Table) Then Exit Function
            ' Quotes in Code are doubled, so O'Neil becomes O''Neil; a Nothing Code is passed
            ' unchanged, and String.Format renders it as empty text.
            Dim dt As DataTable = SqlHelper.ExecuteDatatable(String.Format(p.a(-941477631), Table, FilterField, If(Code Is Nothing, Code, Code.Replace("'", "''"))), Me.ConnectionString)
            If dt IsNot Nothing Then
                ' Only the first returned row is mapped, so duplicate codes resolve to whichever
                ' row the query returns first.
                If dt.Rows.Count > 0 Then GetEntityObject = Me.FillEntity(dt.Rows(0))
            End If

        End Function

        ''' <summary>
        ''' A Nothing row yields Nothing. Text columns are trimmed, and Id is assigned only when its
        ''' column is not DBNull, so otherwise the entity keeps its default Id.
        ''' </summary>
        Private Function FillEntity(ByVal Table As DataRow) As CLS_CuentaPagoInfo
            FillEntity = Nothing
            If Table IsNot Nothing Then
                Dim Obj As New CLS_CuentaPagoInfo
                With Obj
                    .Clave = Table(p.a(-941371494)).ToString.Trim
                    .CuentaContable = Table(p.a(-941553121)).ToString.Trim
                    .Descripcion = Table(p.a(-941373851)).ToString.Trim
                    If Not IsDBNull(Table(p.a(-941372147))) Then .Id = Table(p.a(-941372147))
                End With
                Return Obj
            End If

        End Function

        ''' <summary>
        ''' When the header table name is empty no Return runs, so the result defaults to False.
        ''' Otherwise the scalar is converted with CInt and compared to zero.
        ''' </summary>
        Public Function TieneRegistros() As Boolean
            Dim HeaderTableName As String = New CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}.GetHeaderTableName(p.a(-941553102))
            If String.IsNullOrEmpty(HeaderTableName) = False Then
                Return CInt(SqlHelper.ExecuteScalar(String.Format(p.a(-941553054), HeaderTableName), Me.ConnectionString)) > 0
            End If
        End Function

        ''' <summary>
        ''' No return type is declared, so the result is Object. On a match it is the first row's
        ''' column value, which may be DBNull. When nothing matches, or when any exception occurs,
        ''' it is String.Empty, because the empty Catch swallows every error.
        ''' </summary>
        Public Function GetCuentaByDescripcion(ByVal Descripcion As String)
            Try
                Dim sql As New System.Text.StringBuilder
                sql.AppendLine(String.Format(p.a(-941553072)))
                sql.AppendLine(String.Format(p.a(-941552926), If(Descripcion Is Nothing, Descripcion, Descripcion.Replace("'", "''"))))
                sql.AppendLine(String.Format(p.a(-941552955)))
                ' This query runs through SQLDisconectedSchema.ExecuteDatatable rather than
                ' SqlHelper, unlike the other methods here.
                Dim dtCuentaContable As DataTable = LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(sql.ToString, ConnectionString)

                If dtCuentaContable IsNot Nothing AndAlso dtCuentaContable.Rows.Count > 0 Then Return dtCuentaContable.Rows(0)(p.a(-941552864))

            Catch
            End Try

            Return String.Empty

        End Function

        ''' <summary>
        ''' Clave and CuentaContable are sent as key-type fields and Descripcion as text, and the
        ''' integer from InsertinBook is returned unchanged.
        ''' </summary>
        Public Function Insert(ByVal CuentaPagoInfo As CLS_CuentaPagoInfo) As Integer
            Dim ListValues As New List(Of CLS_FieldValues)
            With CuentaPagoInfo
                ListValues.Add(New CLS_FieldValues(p.a(-941371494), .Clave, ModEnums.FieldType.Clave))
                ListValues.Add(New CLS_FieldValues(p.a(-941373851), .Descripcion, ModEnums.FieldType.Texto))
                ListValues.Add(New CLS_FieldValues(p.a(-941553121), .CuentaContable, ModEnums.FieldType.Clave))
            End With
            Return Functions.InsertinBook(p.a(-941553102), ListValues, Nothing, Me.ConnectionString)

        End Function

        ''' <summary>
        ''' Clave is left out of the field list, so an update never changes the key. The record is
        ''' located by CuentaPagoInfo.Id, which must already be set, for example from
        ''' GetEntityObject.
        ''' </summary>
        Public Function Update(ByVal CuentaPagoInfo As CLS_CuentaPagoInfo) As Integer
            Dim ListValues As New List(Of CLS_FieldValues)
            With CuentaPagoInfo
                ListValues.Add(New CLS_FieldValues(p.a(-941373851), .Descripcion, ModEnums.FieldType.Texto))
                ListValues.Add(New CLS_FieldValues(p.a(-941553121), .CuentaContable, ModEnums.FieldType.Clave))
            End With
            Return Functions.UpdateinBook(p.a(-941553102), ListValues, Nothing, CuentaPagoInfo.Id, Me.ConnectionString)

        End Function

        Public Function GetSimpleHelpTable() As DataTable
            Dim HeaderTableName As String = New CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}.GetHeaderTableName(p.a(-941553102))
            If Not String.IsNullOrEmpty(HeaderTableName) Then
                ' The four column names and then the resolved table name fill the format string's
                ' five arguments, in that order.
                Return SqlHelper.ExecuteDatatable(String.Format(p.a(-941552885),
                                                                p.a(-941372147),
                                                                p.a(-941371494),
                                                                p.a(-941373851),
                                                                p.a(-941553121),
                                                                HeaderTableName), Me.ConnectionString)
            Else
                ' Unlike GetEntityObject and TieneRegistros, this method treats a missing header
                ' table as an error and puts the book name in the message.
                Throw New System.Exception(String.Format(p.a(-941552829), p.a(-941553102)))
            End If
        End Function

#End Region

    End Class
End Namespace
