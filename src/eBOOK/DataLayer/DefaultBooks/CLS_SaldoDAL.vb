' Runs balance ("Saldo") and trial-balance queries against the system database, whose connection
' string comes from [GLOBAL].CONFIG. Constructors resolve the book's id, name and header table
' through CLS_Conf_Bloq.GetBook, from either an id or a name; the parameterless one only sets the
' connection string. The trial-balance method first counts the parameters its stored procedure
' declares and then builds a matching parameter set. Object names placed into SQL text pass
' through QuoteObjectName.
#Region "Imports"

Imports LORVAVEX.PROCNASA.DataAccess.SqlHelper
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.DefaultBooks
#End Region
#Region "Namespace"
Namespace eBOOK.DataLayer.DefaultBooks
Public Class CLS_SaldoDAL
    Public Const BookName As String = "eSaldo"
    Public Const HeaderTableName As String = "eSaldo"
    Public Property ConnectionString As String
    Public Property IdBookSaldos As Integer
    Public Property eSaldosBookName As String
    Public Property eSaldosHeaderTableName As String
    ''' <summary>
    ''' The book is looked up only for a positive id; otherwise the book name and header table stay
    ''' Nothing. ConnectionString also stays Nothing when the config or its connection string is
    ''' missing.
    ''' </summary>
    Public Sub New(pIdBookPolizas As Integer)
        IdBookSaldos = pIdBookPolizas
        If [GLOBAL].CONFIG IsNot Nothing Then
            If Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
                ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
            End If
        End If
        If IdBookSaldos > 0 Then
            Dim eBookBL As New CLS_Conf_Bloq With {.ConnectionString = ConnectionString}
            With eBookBL.GetBook(IdBookSaldos)
                eSaldosBookName = .Name
                eSaldosHeaderTableName = .HeaderTableName
            End With
        End If
    End Sub

    Public Sub New(SaldosBookName As String)
        If [GLOBAL].CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
            ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
        End If
        If Not String.IsNullOrEmpty(SaldosBookName) Then
            With New CLS_Conf_Bloq With {.ConnectionString = ConnectionString}
                ' Any name containing "_AC" gets "_AC" appended, so "eSaldo_AC" is looked up as
                ' "eSaldo_AC_AC", and that modified name is what eSaldosBookName keeps.
                If SaldosBookName.IndexOf("_AC") > -1 Then
                    SaldosBookName = String.Format("{0}_{1}", SaldosBookName, "AC")
                End If
                With .GetBook(SaldosBookName)
                    IdBookSaldos = .Id
                    eSaldosBookName = SaldosBookName
                    eSaldosHeaderTableName = .HeaderTableName
                End With
            End With
        End If
    End Sub

    Public Sub New()
        If [GLOBAL].CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
            ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
        End If
    End Sub

    Public Function BalanzaDeComprobacion(Mes As Integer, Anio As Integer, Sp_BalanzaComprobacion As String) As DataTable

        Dim contador As Integer = 0
        Dim dtCount As DataTable
        ' Single quotes are doubled so the procedure name stays inside the SQL literal; the number
        ' of returned rows is the procedure's declared parameter count.
        dtCount = ExecuteDatatable("SELECT * FROM INFORMATION_SCHEMA.PARAMETERS WHERE OBJECT_ID(SPECIFIC_SCHEMA + '.' + SPECIFIC_NAME) = OBJECT_ID('" & Replace(Sp_BalanzaComprobacion, "'", "''") & "')", [GLOBAL].CONFIG.SystemConnectionString)
        If Not dtCount Is Nothing Then
            contador = dtCount.Rows.Count
        End If

        Dim ht As New Hashtable
        'PARAMETROS
        ht.Add("Mes", Mes)
        ht.Add("Anio", Anio)
        ht.Add("Ejecutar", String.Empty)
        ht.Add("Edo", 0)
        ht.Add("SHCP", 0)
        ht.Add("Concepto", String.Empty)
        ht.Add("CtaContable", String.Empty)
        ' The Catalogo parameter is added only when the procedure takes 8 parameters.
        If (contador = 8) Then
            ht.Add("Catalogo", String.Empty)
        End If
        ' An empty name falls back to SP_BalanzaComprobacion without EXEC. IIf evaluates both
        ' branches, so QuoteObjectName runs even then, and returns the empty name unchanged.
        Return GetTableFromStoredProcedure(IIf(Sp_BalanzaComprobacion = String.Empty, "SP_BalanzaComprobacion", String.Format("EXEC {0}", QuoteObjectName(Sp_BalanzaComprobacion))), ht,
                               [GLOBAL].CONFIG.SystemConnectionString)
    End Function
    ''' <summary>
    ''' Unlike BalanzaDeComprobacion, this always runs sp_Arma_Restructura with only the month and
    ''' year.
    ''' </summary>
    Public Function BalanzaDeComprobacionCierre(Mes As Integer, Anio As Integer) As DataTable
        Dim ht As New Hashtable
        'PARAMETROS
        ht.Add("Mes", Mes)
        ht.Add("Anio", Anio)
        Return GetTableFromStoredProcedure("EXEC sp_Arma_Restructura", ht,
                               [GLOBAL].CONFIG.SystemConnectionString)
    End Function

    ''' <summary>
    ''' No return type is declared, so the result is typed Object. The BookName parameter hides the
    ''' class constant of the same name.
    ''' </summary>
    Public Function GetSaldosInvert(ByVal BookName As String, ByVal anioPoliza As Integer)
        Return ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE [Año] = {1}", QuoteObjectName(BookName), anioPoliza), ConnectionString)
    End Function

    ''' <summary>
    ''' Each dot-separated part is trimmed, stripped of surrounding brackets with doubled "]]"
    ''' undone, then rewrapped with any "]" doubled. Example: "dbo.[My]]Tab]" gives "dbo" and
    ''' "My]Tab", which become "[dbo].[My]]Tab]". Empty parts, as in "db..t", stay empty.
    ''' </summary>
    Private Shared Function QuoteObjectName(name As String) As String
        If String.IsNullOrEmpty(name) Then
            Return name
        End If
        Dim parts As String() = name.Split("."c)
        For i As Integer = 0 To parts.Length - 1
            Dim part As String = parts(i).Trim()
            If part.Length >= 2 AndAlso part.StartsWith("[") AndAlso part.EndsWith("]") Then
                part = part.Substring(1, part.Length - 2).Replace("]]", "]")
            End If
            If part.Length > 0 Then
                parts(i) = "[" & part.Replace("]", "]]") & "]"
            Else
                parts(i) = part
            End If
        Next
        Return String.Join(".", parts)
    End Function
End Class
End Namespace
#End Region
