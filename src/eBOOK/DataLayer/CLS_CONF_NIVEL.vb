' Reads configuration rows from the t_cfg_nivel table into CLS_CONF_NIVEL objects. The Id
' constructor loads one row by id_nivel. FindBy builds a WHERE clause from the fields of a sample
' object that differ from a fresh instance's defaults, then queries the matching rows ordered by
' tablero. It builds each result through the Id constructor, so every match costs one more query.
' Errors in both paths are written to the console and then thrown again.
Option Strict On
Option Explicit On
Imports Oracle.ManagedDataAccess.Client
Imports Oracle.ManagedDataAccess.Types

Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.PROCNASA
Imports Funciones = LORVAVEX.MINETRA.CoreFoundation.eBOOK.QuotingFunciones

Namespace eBOOK.DataLayer
Public Class CLS_CONF_NIVEL
    ''' <summary>
    ''' Holds the id_nivel column, not the tablero column, which goes in Tablero.
    ''' </summary>
    Public Property IdTablero As Integer
    Public Property Columna As String = String.Empty
    Public Property Col_Descri As String = String.Empty
    Public Property Tipo As String = String.Empty
    Public Property Orden As Integer
    Public Property Tablero As Integer
    Public Property Estatus As String = String.Empty
    Public Property Ocultar As Boolean
    Public Property ShowPercentage As Boolean

    Public Sub New()

    End Sub
    ''' <summary>
    ''' If no row matches Id, no error is raised and every property keeps its default: empty
    ''' strings, zero and False.
    ''' </summary>
    Public Sub New(ByVal Id As Integer)
        Me.Load(Id)
    End Sub
    Private Sub Load(Id As Integer)
        Try
            ' Id is an Integer, so its text can only be a numeric literal in the query.
            Dim dta = LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable("Select * from t_cfg_nivel where id_nivel = " & Id.ToString & "", LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            If dta IsNot Nothing Then
                If dta.Rows.Count > 0 Then
                    Dim dtr As DataRow = dta.Rows(0)
                    If Not IsDBNull(dtr("id_nivel")) Then IdTablero = CInt(dtr("id_nivel"))
                    ' A DBNull column turns into an empty string through ToString, so these four
                    ' string columns need no null check.
                    Columna = dtr("columna").ToString.Trim
                    Col_Descri = dtr("col_descri").ToString.Trim
                    ' Tipo is upper-cased but not trimmed, unlike the other string columns.
                    Tipo = dtr("tipo").ToString.ToUpper
                    Estatus = dtr("estatus").ToString.Trim
                    If (Not IsDBNull(dtr("orden"))) Then Orden = CInt(dtr("orden"))
                    If (Not IsDBNull(dtr("tablero"))) Then Tablero = CInt(dtr("tablero"))
                    ' CBool turns any non-zero number into True and accepts the strings "True" and
                    ' "False".
                    If (Not IsDBNull(dtr("ocultar"))) Then Ocultar = CBool(dtr("ocultar"))
                    If (Not IsDBNull(dtr("ShowPercentage"))) Then ShowPercentage = CBool(dtr("ShowPercentage"))
                End If
            End If
        Catch ex As Exception
            ' Callers get a plain Exception that carries only the original message, not the
            ' original exception type.
            Dim msg As String = "Ocurrieron errores al cargar el nivel. Exception: " & ex.Message
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Sub
    Public Shared Function FindBy(ByVal ColumnCfg As CLS_CONF_NIVEL) As List(Of CLS_CONF_NIVEL)
        Dim ls As New List(Of CLS_CONF_NIVEL)
        Dim lsf As List(Of CLS_CONF_NIVEL) = Nothing
        Dim x As CLS_CONF_NIVEL = Nothing
        Dim dtr As DataRow
        Dim ColumnCfgItm As CLS_CONF_NIVEL = Nothing
        Dim whr As String = String.Empty
        Dim dta As DataTable
        Try
            If Not ColumnCfg Is Nothing Then
                ' x is a fresh instance used only as the baseline of defaults: a field of the
                ' sample becomes a filter only when it differs from its default. So a filter for
                ' zero or an empty string can't be expressed, and Ocultar and ShowPercentage never
                ' filter. Example: a sample with Tablero = 3 and Tipo = "a" yields " tablero = 3
                ' and tipo = " followed by the escaped text.
                x = New CLS_CONF_NIVEL
                ColumnCfgItm = ColumnCfg
                With ColumnCfgItm
                    ' String fields are compared ignoring case and outer spaces to decide whether
                    ' to filter, but the value sent keeps its case and is only trimmed.
                    If (x.Col_Descri.Trim.ToUpper <> .Col_Descri.Trim.ToUpper) Then
                        ' The first condition is added without "and"; every later one is prefixed
                        ' with it.
                        If (whr.Trim = String.Empty) Then
                            whr = whr & " col_descri = " & funciones.sqlescape(ColumnCfgItm.Col_Descri.Trim) & " "
                        Else
                            whr = whr & " and col_descri = " & Funciones.sqlEscape(ColumnCfgItm.Col_Descri.Trim) & " "
                        End If
                    End If
                    If (x.Columna.Trim.ToUpper <> .Columna.Trim.ToUpper) Then
                        If (whr.Trim = String.Empty) Then
                            whr = whr & " columna = " & funciones.sqlescape(ColumnCfgItm.Columna.Trim) & " "
                        Else
                            whr = whr & " and columna = " & funciones.sqlescape(ColumnCfgItm.Columna.Trim) & " "
                        End If
                    End If
                    If (x.Estatus.Trim.ToUpper <> .Estatus.Trim.ToUpper) Then
                        If (whr.Trim = String.Empty) Then
                            whr = whr & " estatus = " & funciones.sqlescape(ColumnCfgItm.Estatus.Trim) & " "
                        Else
                            whr = whr & " and estatus = " & funciones.sqlescape(ColumnCfgItm.Estatus.Trim) & " "
                        End If
                    End If
                    If (x.IdTablero <> .IdTablero) Then
                        If (whr.Trim = String.Empty) Then
                            whr = whr & " id_nivel = " & ColumnCfgItm.IdTablero.ToString
                        Else
                            whr = whr & " and id_nivel = " & ColumnCfgItm.IdTablero.ToString
                        End If
                    End If
                    If (x.Orden <> .Orden) Then
                        If (whr.Trim = String.Empty) Then
                            whr = whr & " orden = " & ColumnCfgItm.Orden.ToString
                        Else
                            whr = whr & " and orden = " & ColumnCfgItm.Orden.ToString
                        End If
                    End If
                    If (x.Tablero <> .Tablero) Then
                        If (whr.Trim = String.Empty) Then
                            whr = whr & " tablero = " & ColumnCfgItm.Tablero.ToString
                        Else
                            whr = whr & " and tablero = " & ColumnCfgItm.Tablero.ToString
                        End If
                    End If
                    If (x.Tipo.Trim.ToUpper <> .Tipo.Trim.ToUpper) Then
                        If (whr.Trim = String.Empty) Then
                            whr = whr & " tipo = " & funciones.sqlescape(ColumnCfgItm.Tipo.Trim) & " "
                        Else
                            whr = whr & " and tipo = " & funciones.sqlescape(ColumnCfgItm.Tipo.Trim) & " "
                        End If
                    End If
                    ' With no filters whr stays empty, so the query returns every row of the
                    ' table.
                    If whr.Trim() <> String.Empty Then
                        whr = " where" + whr
                    End If
                    dta = LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable("Select * from t_cfg_nivel" & whr & " order by tablero", LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                    If dta IsNot Nothing AndAlso dta.Rows.Count > 0 Then
                        ls = New List(Of CLS_CONF_NIVEL)
                        For Each dtr In dta.Rows
                            ' Rows with a null id_nivel are skipped. Each kept id is loaded again
                            ' through the Id constructor rather than read from this row.
                            If Not IsDBNull(dtr("id_nivel")) Then ls.Add(New CLS_CONF_NIVEL(CInt(dtr("id_nivel"))))
                        Next
                        ' lsf is set only when rows were found, so the caller gets Nothing, not an
                        ' empty list, when there are no matches.
                        lsf = ls
                    End If
                End With
            Else
                ' A Nothing argument raises this exception, which the handler below logs and
                ' throws again.
                Throw New Exception("No se envió parametro.")
            End If
        Catch ex As Exception
            Console.WriteLine("Ocurrió un error: " & ex.Message)
            Throw ex
        End Try
        Return lsf
    End Function

End Class
End Namespace
