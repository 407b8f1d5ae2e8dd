' Reads and writes the MINETRA_SATELLITES rows that record each program's registration, with the
' serial key and expiration date passed through CLS_Encryption on the way in and out. Every lookup
' turns its rows into CLS_SatelliteInfo objects through GetSatellite(DataRow), which does the
' decrypting and fills in defaults. Each write method builds one SQL batch that first deletes any
' existing row for the program code and then inserts a fresh one, and sends it in a single
' ExecuteNonQuery call. RegisterSatellite also stamps the version on SOFTWARE_INFO, while
' UnRegisterSatellite deletes only from SOFTWARE_INFO. Every method reads the ConnectionString
' property set by the constructor, except the two GetSatellites overloads.
Imports LORVAVEX.MINETRA.CoreFoundation.CHK_NET.EntityObjects
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess

Namespace CHK_NET.DataLayer
''' <summary>
''' Keeps one MINETRA_SATELLITES row per program code, with the serial key and expiration date
''' stored encrypted.
''' </summary>
Public Class CLS_SatelliteDAL
    ''' <summary>
    ''' Copies the global system connection string only when the config exists and the string is
    ''' non-empty; otherwise ConnectionString stays Nothing until a caller sets it.
    ''' </summary>
    Public Sub New()
        If [GLOBAL].CONFIG IsNot Nothing Then
            If Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
                ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
            End If
        End If
    End Sub
    ''' <summary>
    ''' Used by GetSatellite(String), the register methods and UnRegisterSatellite; neither
    ''' GetSatellites overload reads it.
    ''' </summary>
    Public Property ConnectionString As String
    ''' <summary>
    ''' Obtiene informacion del satelite
    ''' </summary>
    ''' <param name="Row"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSatellite(ByVal Row As DataRow) As CLS_SatelliteInfo
        ' Returns Nothing for a Nothing row. The row must contain PROGRAMCODE, CREATIONDATE,
        ' ISACTIVE and EXPIRATIONDATE, or indexing it throws; SERIALKEY (left out by GetSatellites)
        ' and VERSION are optional.
        Dim Result As CLS_SatelliteInfo = Nothing
        If Row IsNot Nothing Then
            ' SerialKey is decrypted only when the column exists; otherwise it is set to an empty
            ' string, which is what rows from GetSatellites produce.
            Result = New CLS_SatelliteInfo With
                {
                    .ProgramCode = Row("PROGRAMCODE").ToString.Trim,
                    .SerialKey = If(Row.Table.Columns.Contains("SERIALKEY"), CLS_Encryption.Decrypt(Row("SERIALKEY").ToString.Trim), String.Empty)
                }
            ' A DBNull CREATIONDATE or ISACTIVE leaves the property at whatever value
            ' CLS_SatelliteInfo already holds.
            If Not IsDBNull(Row("CREATIONDATE")) Then
                Result.CreationDate = CType(Row("CREATIONDATE"), Date)
            End If
            If Not IsDBNull(Row("ISACTIVE")) Then
                Result.IsActive = CType(Row("ISACTIVE"), Boolean)
            End If
            ' DBNull.ToString gives an empty string, so a null EXPIRATIONDATE reaches Decrypt as
            ' empty text rather than throwing here.
            Dim ExpirationDate As String = CLS_Encryption.Decrypt(Row("EXPIRATIONDATE").ToString.Trim)
            ' Text that is empty or not a date after decrypting falls back to CreationDate plus
            ' one month; for example, the 31st of January plus one month gives the last day of
            ' February.
            If Not String.IsNullOrEmpty(ExpirationDate) AndAlso IsDate(ExpirationDate) Then
                Result.ExpirationDate = CType(ExpirationDate, Date)
            Else
                '' si no tiene fecha de vencimiento la establece a un mes para dar tiempo a la renovación
                Result.ExpirationDate = Result.CreationDate.AddMonths(1)
            End If
            ' VERSION must exist as a column and be non-null; otherwise Version is left unset.
            If Row.Table.Columns.Contains("VERSION") Then
                If Not IsDBNull(Row("VERSION")) Then
                    Result.Version = Row("VERSION").ToString
                End If
            End If
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Obtiene informacion del satelite
    ''' </summary>
    ''' <param name="ProgramCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSatellite(ByVal ProgramCode As String) As CLS_SatelliteInfo
        Dim Result As CLS_SatelliteInfo = Nothing
        ' A Nothing code is queried as an empty string, and the code is run through
        ' Funciones.sqlEscape before it goes into the quoted literal.
        Dim dt As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM MINETRA_SATELLITES WHERE PROGRAMCODE = '{0}'", Funciones.sqlEscape(If(ProgramCode, String.Empty))), ConnectionString)
        If dt IsNot Nothing Then
            If dt.Rows.Count > 0 Then
                ' Only the first matching row is mapped; Nothing is returned when the table is
                ' Nothing or has no rows.
                Result = GetSatellite(dt.Rows(0))
            End If
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Obtiene informacion de satelites sin incluir las llaves seriales
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSatellites() As List(Of CLS_SatelliteInfo)
        ' Reads the global config connection string directly, so a value set on the
        ' ConnectionString property has no effect here; SERIALKEY is not selected, so every
        ' returned key is empty.
        Dim dt As DataTable = SqlHelper.ExecuteDatatable("SELECT PROGRAMCODE,CREATIONDATE,VERSION,ISACTIVE,EXPIRATIONDATE FROM MINETRA_SATELLITES", [GLOBAL].CONFIG.SystemConnectionString)
        Dim Result As New List(Of CLS_SatelliteInfo)
        If dt IsNot Nothing Then
            If dt.Rows.Count > 0 Then
                For Each row As DataRow In dt.Rows
                    Result.Add(GetSatellite(row))
                Next
            End If
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Obtiene informacion de satelites sin incluir las llaves seriales
    ''' </summary>
    ''' <param name="ConnectionString"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSatellites(ByVal ConnectionString As String) As List(Of CLS_SatelliteInfo)
        ' Same query as the parameterless overload, run against the connection string passed in.
        Dim dt As DataTable = SqlHelper.ExecuteDatatable("SELECT PROGRAMCODE,CREATIONDATE,VERSION,ISACTIVE,EXPIRATIONDATE FROM MINETRA_SATELLITES", ConnectionString)
        Dim Result As New List(Of CLS_SatelliteInfo)
        If dt IsNot Nothing Then
            If dt.Rows.Count > 0 Then
                For Each row As DataRow In dt.Rows
                    Result.Add(GetSatellite(row))
                Next
            End If
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Registra un software en la base de datos
    ''' </summary>
    ''' <param name="ProgramCode"></param>
    ''' <param name="Version"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RegisterSatellite(ByVal ProgramCode As String, ByVal Version As String) As Boolean
        ' An empty or Nothing code throws instead of returning False, so a normal return is always
        ' True.
        If Not String.IsNullOrEmpty(ProgramCode) Then
            Dim Result As Boolean = False
            ' Expiration is one month after the current local time, encrypted in the
            ' yyyy-MM-dd HH:mm:ss layout that GetSatellite parses back.
            Dim ExpirationDate As Date = Now
            ' Delete, insert and SOFTWARE_INFO update go into one text batch separated by GO lines
            ' and are executed by a single call.
            Dim sql As New Text.StringBuilder
            sql.AppendLine(String.Format("DELETE FROM MINETRA_SATELLITES WHERE PROGRAMCODE = '{0}'", Funciones.sqlEscape(ProgramCode)))
            sql.AppendLine("GO")
            sql.AppendLine("INSERT MINETRA_SATELLITES(PROGRAMCODE,SERIALKEY,EXPIRATIONDATE,VERSION)")
            ' SERIALKEY is inserted as an empty string; the same Version value is written here and
            ' to SOFTWARE_INFO below.
            sql.AppendLine(String.Format("VALUES ('{0}','','{1}','{2}')", Funciones.sqlEscape(ProgramCode), CLS_Encryption.Encrypt(Format(ExpirationDate.AddMonths(1), "yyyy-MM-dd HH:mm:ss")), Funciones.sqlEscape(If(Version, String.Empty))))
            sql.AppendLine("GO")
            sql.AppendLine(String.Empty)
            ' The placeholders are out of order on purpose of the argument list: {1} takes the
            ' version and {0} takes the program code.
            sql.AppendLine(String.Format("UPDATE SOFTWARE_INFO SET VERSION = '{1}',LASTUPDATE = GETDATE() WHERE PROGRAMCODE='{0}'", Funciones.sqlEscape(ProgramCode), Funciones.sqlEscape(If(Version, String.Empty))))
            SqlHelper.ExecuteNonQuery(sql.ToString, ConnectionString)
            ' Reached only after ExecuteNonQuery returns; any database error propagates as an
            ' exception.
            Result = True
            Return Result
        Else
            Throw New Exception("Parametro obligatorio no establecido Código del programa")
        End If
    End Function
    Public Function RegisterSatelliteSerialKey(ByVal ProgramCode As String, ByVal SerialKey As String) As Boolean
        If String.IsNullOrEmpty(ProgramCode) Then
            Throw New Exception("Parametro obligatorio no establecido Código del programa")
        ElseIf String.IsNullOrEmpty(SerialKey) Then
            Throw New Exception("Parametro obligatorio no establecido Llave Serial")
        Else
            ' With no expiration given, the fixed date 2999-12-12 is encrypted and stored.
            Dim ExpirationDate As Date = New Date(2999, 12, 12)
            Dim sql As New Text.StringBuilder
            sql.AppendLine(String.Format("DELETE FROM MINETRA_SATELLITES WHERE PROGRAMCODE = '{0}'", Funciones.sqlEscape(ProgramCode)))
            sql.AppendLine("GO")
            sql.AppendLine("INSERT MINETRA_SATELLITES(PROGRAMCODE,SERIALKEY,EXPIRATIONDATE)")
            ' The serial key is encrypted first and the encrypted text is escaped; the expiration
            ' is formatted to whole seconds before encrypting.
            sql.AppendLine(String.Format("VALUES('{0}','{1}','{2}')", Funciones.sqlEscape(ProgramCode), Funciones.sqlEscape(CLS_Encryption.Encrypt(SerialKey)), CLS_Encryption.Encrypt(Format(ExpirationDate, "yyyy-MM-dd HH:mm:ss"))))
            sql.AppendLine("GO")
            sql.AppendLine(String.Empty)
            ' Writes the same encrypted key and expiration again onto the row the insert just
            ' created.
            sql.AppendLine(String.Format("UPDATE MINETRA_SATELLITES SET SERIALKEY='{0}',EXPIRATIONDATE='{1}' WHERE PROGRAMCODE = '{2}'", Funciones.sqlEscape(CLS_Encryption.Encrypt(SerialKey)), CLS_Encryption.Encrypt(Format(ExpirationDate, "yyyy-MM-dd HH:mm:ss")), Funciones.sqlEscape(ProgramCode)))
            SqlHelper.ExecuteNonQuery(sql.ToString, ConnectionString)
            Return True
        End If
    End Function
    ''' <summary>
    ''' Same batch as the two-argument overload, but stores the caller's expiration; any fraction of
    ''' a second is dropped by the yyyy-MM-dd HH:mm:ss format.
    ''' </summary>
    Public Function RegisterSatelliteSerialKey(ByVal ProgramCode As String, ByVal SerialKey As String, ByVal ExpirationDate As Date) As Boolean
        If String.IsNullOrEmpty(ProgramCode) Then
            Throw New Exception("Parametro obligatorio no establecido Código del programa")
        ElseIf String.IsNullOrEmpty(SerialKey) Then
            Throw New Exception("Parametro obligatorio no establecido Llave Serial")
        Else
            Dim sql As New Text.StringBuilder
            sql.AppendLine(String.Format("DELETE FROM MINETRA_SATELLITES WHERE PROGRAMCODE = '{0}'", Funciones.sqlEscape(ProgramCode)))
            sql.AppendLine("GO")
            sql.AppendLine("INSERT MINETRA_SATELLITES(PROGRAMCODE,SERIALKEY,EXPIRATIONDATE)")
            sql.AppendLine(String.Format("VALUES('{0}','{1}','{2}')", Funciones.sqlEscape(ProgramCode), Funciones.sqlEscape(CLS_Encryption.Encrypt(SerialKey)), CLS_Encryption.Encrypt(Format(ExpirationDate, "yyyy-MM-dd HH:mm:ss"))))
            sql.AppendLine("GO")
            sql.AppendLine(String.Empty)
            sql.AppendLine(String.Format("UPDATE MINETRA_SATELLITES SET SERIALKEY='{0}',EXPIRATIONDATE='{1}' WHERE PROGRAMCODE = '{2}'", Funciones.sqlEscape(CLS_Encryption.Encrypt(SerialKey)), CLS_Encryption.Encrypt(Format(ExpirationDate, "yyyy-MM-dd HH:mm:ss")), Funciones.sqlEscape(ProgramCode)))
            SqlHelper.ExecuteNonQuery(sql.ToString, ConnectionString)
            Return True
        End If
    End Function
    ''' <summary>
    ''' Remueve un software en la base de datos
    ''' </summary>
    ''' <param name="ProgramCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UnRegisterSatellite(ByVal ProgramCode As String) As Boolean
        ' Removes only the SOFTWARE_INFO row; the MINETRA_SATELLITES row stays. Returns True even
        ' when no row matched.
        Dim sql As String = String.Format("DELETE FROM SOFTWARE_INFO WHERE {0}='{1}'", "PROGRAMCODE", Funciones.sqlEscape(If(ProgramCode, String.Empty)))
        Dim rows As Integer = SqlHelper.ExecuteNonQuery(sql, ConnectionString)
        Return True
    End Function
End Class
End Namespace
