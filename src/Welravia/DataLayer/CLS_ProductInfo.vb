' Reads and writes the product version record kept in the welravia_version table. GetEntityObject
' fetches the first row and hands it to LoadDataRow to build the entity. Insert and Update build
' SQL text from an entity and return the scalar result. All three run against ConnectionString, so
' it must be set before any call. Each method logs its error text to the console and rethrows it
' as a new Exception carrying only that message.
Imports System.Text
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects

Namespace Welravia.DataLayer
Public Class CLS_ProductInfo
    Public Sub New()
        ' The connection string is copied only when the global config exists and holds a non-empty
        ' value; otherwise it stays Nothing until a caller assigns the property.
        If (Not LORVAVEX.PROCNASA.GLOBAL.CONFIG Is Nothing) AndAlso Not String.IsNullOrEmpty(LORVAVEX.PROCNASA.GLOBAL.CONFIG.WelraviaConnectionString) Then
            _ConnectionString = LORVAVEX.PROCNASA.GLOBAL.CONFIG.WelraviaConnectionString
        End If

    End Sub

    Property ConnectionString As String

    Public Function GetEntityObject() As LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects.CLS_ProductInfo
        Dim dt As DataTable, oeObj As LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects.CLS_ProductInfo = Nothing
        Try
            ' Takes whichever single row the query returns first, so at most one version record is
            ' read.
            dt = DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT TOP(1) * FROM {0}", "welravia_version"), ConnectionString)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                oeObj = Me.LoadDataRow(dt.Rows(0))

            Else
                ' An empty or missing table still yields an entity, with an empty version and Id
                ' left at its default.
                oeObj = New LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects.CLS_ProductInfo With {
                    .WelraviaVersion = String.Empty
                }

            End If

        Catch ex As Exception

            Dim strMensaje As String = String.Format("Error al cargar la informacion del producto: {0}", ex.Message)
            Console.WriteLine(strMensaje)

            Throw New Exception(strMensaje)

        End Try

        Return oeObj
    End Function

    Private Function LoadDataRow(dr As DataRow) As LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects.CLS_ProductInfo
        Dim oeObj As LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects.CLS_ProductInfo
        Try
            oeObj = New LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects.CLS_ProductInfo()
            ' A Nothing row returns a blank entity rather than failing.
            If dr IsNot Nothing Then
                With oeObj
                    ' Id is set only when the column holds a value, so a NULL id leaves the
                    ' entity's default in place.
                    If Not IsDBNull(dr.Item("ID_product_info")) Then
                        .Id = CLng(dr.Item("ID_product_info"))
                    End If
                    ' A NULL version becomes an empty string, because DBNull converts to an empty
                    ' string. Surrounding spaces are trimmed, so " 2.1 " loads as "2.1".
                    .WelraviaVersion = dr.Item("welravia_version").ToString().Trim()

                End With

            End If

        Catch ex As Exception

            Dim strMensaje As String = String.Format("Error al cargar la informacion del producto: {0}", ex.Message)
            Console.WriteLine(strMensaje)

            Throw New Exception(strMensaje)

        End Try

        Return oeObj
    End Function

    Public Function Insert(ProductInfo As LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects.CLS_ProductInfo) As Integer
        Dim intOut As Integer, strSql As StringBuilder

        Try
            If ProductInfo IsNot Nothing Then
                With ProductInfo
                    strSql = New StringBuilder
                    strSql.Append(String.Format("INSERT INTO {0}", "welravia_version"))
                    ' The statement has no column list and supplies one escaped value. For version
                    ' "2.1" it produces INSERT INTO welravia_version VALUES ('2.1').
                    strSql.Append(String.Format(" VALUES ('{0}')", LORVAVEX.PROCNASA.Funciones.sqlEscape(.WelraviaVersion)))
                    ' SCOPE_IDENTITY in the same batch returns the identity created by this
                    ' insert, which CInt turns into the returned id.
                    strSql.Append("; SELECT SCOPE_IDENTITY()")

                    intOut = CInt(DataAccess.SqlHelper.ExecuteScalar(strSql.ToString, ConnectionString))

                End With

            Else
                Throw New Exception("No pudo determinarse la informacion a insertar")
            End If

        Catch ex As Exception

            Dim strMensaje As String = String.Format("Error al insertar la informacion del producto: {0}", ex.Message)
            Console.WriteLine(strMensaje)

            Throw New Exception(strMensaje)

        End Try

        Return intOut
    End Function

    Public Function Update(ProductInfo As LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects.CLS_ProductInfo) As Integer
        Dim intOut As Integer, strSql As StringBuilder

        Try
            If ProductInfo IsNot Nothing Then
                With ProductInfo
                    strSql = New StringBuilder
                    strSql.Append(String.Format("UPDATE {0} SET welravia_version='{1}'", "welravia_version", LORVAVEX.PROCNASA.Funciones.sqlEscape(.WelraviaVersion)))
                    ' Id is written unquoted into the filter. For Id 5 and version "2.1" this
                    ' gives UPDATE welravia_version SET welravia_version='2.1' WHERE
                    ' ID_product_info=5.
                    strSql.Append(String.Format(" WHERE {0}={1}", "ID_product_info", .Id))

                    intOut = CInt(DataAccess.SqlHelper.ExecuteScalar(strSql.ToString, ConnectionString))

                End With

            Else
                Throw New Exception("No pudo determinarse la informacion a insertar")
            End If

        Catch ex As Exception

            Dim strMensaje As String = String.Format("Error al actualizar la informacion del producto: {0}", ex.Message)
            Console.WriteLine(strMensaje)

            Throw New Exception(strMensaje)

        End Try

        Return intOut
    End Function

End Class
End Namespace
