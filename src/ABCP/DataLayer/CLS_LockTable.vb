' Tracks failed login attempts per MAC address in the LOCKED_MAC table, matching the MAC column
' without regard to case. Callers can check that the table exists, read the current retry count,
' add one to it or set it back to zero. Increase and reset first look for an existing row and
' otherwise insert one seeded with 1 or 0. Each method that reaches the database reads its
' connection string through DB_Connection and formats text values into SQL only after SqlText
' escapes them. Every failure is rethrown as a new Exception with the original message appended.
Imports LORVAVEX.PROCNASA

Namespace ABCP.DataLayer
Public Class CLS_LockTable

    Public Shared Function ExitsTable() As Boolean
        Try

            Dim cn_pass = DB_Connection()
            If Not String.IsNullOrEmpty(cn_pass) Then

                ' Only base tables are counted, so a view named LOCKED_MAC still yields False.
                Dim sql As New System.Text.StringBuilder("select count(1) from INFORMATION_SCHEMA.TABLES ee")
                sql.AppendLine()
                sql.AppendLine("where ee.TABLE_TYPE = 'BASE TABLE'")
                sql.AppendLine("and ee.TABLE_NAME='LOCKED_MAC'")
                ' CBool turns a count of 0 into False and any other count into True.
                Return CBool(DataAccess.SqlHelper.ExecuteScalar(sql.ToString(), cn_pass))
            Else
                ' The Catch below wraps this too, so callers see the verification prefix followed
                ' by this text.
                Throw New Exception("Cadena de conexión inexistente.")
            End If
        Catch ex As Exception
            Throw New Exception("Ocurrió un error al verificar tabla LOCKED_MAC:" & ex.Message)
        End Try

    End Function

    Public Shared Function GetLoginRetries(MAC As String) As Integer
        Try
            Dim cn_pass = DB_Connection()
            If Not String.IsNullOrEmpty(cn_pass) Then
                ' Only the first matching row is read. A MAC with no row returns 0, the same value
                ' as a MAC that was reset, so callers cannot tell the two apart from this result.
                Dim table = DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT RETRIES FROM LOCKED_MAC WHERE UPPER(MAC) = UPPER('{0}')", SqlText(MAC)), cn_pass)
                If table IsNot Nothing AndAlso table.Rows.Count > 0 Then
                    Return CInt(table.Rows(0)("RETRIES"))
                Else
                    Return 0
                End If
            Else
                Throw New Exception("Cadena de conexión inexistente.")
            End If
        Catch ex As Exception
            Throw New Exception("Ocurrió un error al obtener retries de MAC:" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Increase and reset call this to choose between an UPDATE of the existing row and an INSERT
    ''' of a new one.
    ''' </summary>
    Private Shared Function ExistsMac(MAC_ As String) As Boolean
        Try

            Dim cn_pass = DB_Connection()
            If Not String.IsNullOrEmpty(cn_pass) Then
                Dim table = DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM LOCKED_MAC WHERE UPPER(MAC) = UPPER('{0}')", SqlText(MAC_)), cn_pass)
                If table IsNot Nothing AndAlso table.Rows.Count > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Throw New Exception("Cadena de conexión inexistente.")
            End If
        Catch ex As Exception
            Throw New Exception("Ocurrió un error al verificar MAC:" & ex.Message)
        End Try

    End Function

    Private Shared Function InsertMac(MAC As String, Info_Equipo As String, Registro As Integer) As Boolean
        Try

            Dim cn_pass = DB_Connection()
            If Not String.IsNullOrEmpty(cn_pass) Then
                ' Registro is written unquoted as the starting RETRIES value. The result is True
                ' when at least one row was inserted.
                If DataAccess.SqlHelper.ExecuteNonQuery(String.Format("INSERT INTO LOCKED_MAC(RETRIES, MAC, INFO_EQUIPO) VALUES({0},'{1}','{2}')", Registro, SqlText(MAC), SqlText(Info_Equipo)), cn_pass) > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Throw New Exception("Cadena de conexión inexistente.")
            End If
        Catch ex As Exception
            Throw New Exception("Ocurrió un error al insertar retries de MAC:" & ex.Message)
        End Try

    End Function

    Public Shared Function IncreaseLoginRetries(MAC As String, Info_Equipo As String) As Boolean
        Try
            Dim cn_pass = DB_Connection()
            If Not String.IsNullOrEmpty(cn_pass) Then
                ' For example, a MAC holding 2 retries becomes 3, while an unknown MAC gets a new
                ' row with 1. Info_Equipo is stored only on that insert and is ignored when the
                ' row already exists.
                If ExistsMac(MAC) Then
                    If DataAccess.SqlHelper.ExecuteNonQuery(String.Format("UPDATE LOCKED_MAC SET RETRIES = RETRIES+1 WHERE UPPER(MAC) = UPPER('{0}')", SqlText(MAC)), cn_pass) > 0 Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    If InsertMac(MAC, Info_Equipo, 1) Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Else
                Throw New Exception("Cadena de conexión inexistente.")
            End If
        Catch ex As Exception
            Throw New Exception("Ocurrió un error al incrementar retries de MAC:" & ex.Message)
        End Try

    End Function

    Public Shared Function ResetLoginRetries(MAC As String, Info_Equipo As String) As Boolean
        Try
            Dim cn_pass = DB_Connection()
            If Not String.IsNullOrEmpty(cn_pass) Then
                If ExistsMac(MAC) Then
                    ' Every row matching the MAC without regard to case is set to 0. The result is
                    ' False only if the update touched no row.
                    If DataAccess.SqlHelper.ExecuteNonQuery(String.Format("UPDATE LOCKED_MAC SET RETRIES = 0 WHERE UPPER(MAC) = UPPER('{0}')", SqlText(MAC)), cn_pass) > 0 Then
                        Return True
                    Else
                        Return False
                    End If
                Else

                    ' Resetting an unknown MAC still creates its row with 0 retries, so a later
                    ' ExistsMac call finds it.
                    If InsertMac(MAC, Info_Equipo, 0) Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Else
                Throw New Exception("Cadena de conexión inexistente.")
            End If
        Catch ex As Exception
            Throw New Exception("Ocurrió un error al resetear retries de MAC:" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Doubling single quotes keeps the value inside its SQL literal, so O'Neil becomes O''Neil.
    ''' Nothing is passed back unchanged, and String.Format renders it as empty text.
    ''' </summary>
    Private Shared Function SqlText(value As String) As String
        If value Is Nothing Then
            Return value
        End If
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' The flag is read on every call, so changing it affects the next query without any reset.
    ''' </summary>
    Private Shared Function DB_Connection() As String
        If PROCNASA.GLOBAL.LoadFromDbMinetra Then
            Return PROCNASA.GLOBAL.CONFIG_CORP.DbMinetraConnectionString
        Else
            Return PROCNASA.GLOBAL.CONFIG.CONN_STRING_PASS
        End If
    End Function
End Class
End Namespace
