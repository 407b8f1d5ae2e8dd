Imports LORVAVEX.MINETRA.CoreFoundation.ABCP.EntityObjects
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.Services.DataUtility
Imports Oracle.ManagedDataAccess.Client
Imports System.Text
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.Components
Imports LORVAVEX.PROCNASA.Enumerados
Imports LORVAVEX.PROCNASA.Funciones
Imports LORVAVEX.PROCNASA.EntityObjects
Imports SpreadsheetGear
Imports LORVAVEX.PROCNASA.Exceptions
Imports LORVAVEX.PROCNASA.DataAccess

Namespace ABCP.DataLayer
    ''' <summary>
    ''' Builds and runs T-SQL for the super-user table and maps its rows back to CLS_SuperUserInfo
    ''' objects. Insert and Update run the text produced by GetInsertScript and GetUpdateScript
    ''' through SqlHelper.ExecuteScalar. FindBy turns the fields of a sample object that differ from
    ''' a new CLS_SuperUserInfo into a WHERE clause, then converts each returned row with
    ''' GetEntityObject. Every statement is built as literal text, with string values passed through
    ''' sqlEscape, and every method runs against the one ConnectionString property. Each method
    ''' catches any error, writes it to the console, and rethrows a new Exception that carries only
    ''' the original message text under its own prefix.
    ''' </summary>
    Public Class CLS_SuperUser

#Region "Propiedades"

        ''' <summary>
        ''' ConnectionString is only filled when [GLOBAL].CONFIG_CORP exists. Otherwise it stays
        ''' Nothing until the caller sets it, and that Nothing is what Insert, Update and FindBy
        ''' pass to SqlHelper.
        ''' </summary>
        Public Sub New()
            If [GLOBAL].CONFIG_CORP IsNot Nothing Then
                Me.ConnectionString = [GLOBAL].CONFIG_CORP.DbMinetraConnectionString
            End If
        End Sub

        Public Sub New(ConnectionString As String)
            Me.ConnectionString = ConnectionString
        End Sub

        Public Property ConnectionString As String

#End Region

#Region "METODOS"

#Region "Public"

#Region "SQL"

#Region "INSERT"

        ''' <summary>
        ''' The column list and the VALUES list must keep the same order, 16 entries each. ChiefId,
        ''' InitialDay, Level, PositionId and UseMail go in unquoted, and all other values go in
        ''' quoted. The script ends with SELECT SCOPE_IDENTITY(), so the statement yields the
        ''' identity value that SQL Server generated for the new row in this scope. Insert reads
        ''' that value as its result.
        ''' </summary>
        Public Function GetInsertScript(User As CLS_SuperUserInfo) As String
            Try
                If User Is Nothing Then Throw New Exception("El Objeto User no puede ser nulo.")
                Dim SQL As New StringBuilder()
                SQL.AppendFormat("INSERT INTO " & TABLE_MinetraSuperUsers & " ({0},{1},{2},", SUPERUSER_ChiefId, SUPERUSER_Code, SUPERUSER_Days)
                SQL.AppendFormat("{0},{1},{2},", SUPERUSER_Email, SUPERUSER_FinalDay, SUPERUSER_FinalHour)
                SQL.AppendFormat("{0},{1},{2},", SUPERUSER_InitialDay, SUPERUSER_InitialHour, SUPERUSER_Initials)
                SQL.AppendFormat("{0},{1},{2},", SUPERUSER_Level, SUPERUSER_Login, SUPERUSER_Name)
                SQL.AppendFormat("{0},{1},{2},", SUPERUSER_Password, SUPERUSER_PositionId, SUPERUSER_UseMail)
                SQL.AppendFormat("{0})", SUPERUSER_Phone)
                SQL.AppendFormat(" VALUES({0}, '{1}', '{2}',", User.ChiefId, sqlEscape(User.Code), sqlEscape(User.Days))
                ' Times are written as eight digits for year, month and day, a space, then 24-hour
                ' time. For example, 9:05 PM ends in "21:05:00".
                SQL.AppendFormat("'{0}', '{1}', '{2}',", sqlEscape(User.Email), User.FinalDay, Format(User.FinalHour, "yyyyMMdd HH:mm:ss"))
                SQL.AppendFormat("{0}, '{1}', '{2}',", User.InitialDay, Format(User.InitialHour, "yyyyMMdd HH:mm:ss"), sqlEscape(User.Initials))
                SQL.AppendFormat("{0}, '{1}', '{2}',", User.Level, sqlEscape(User.Login), sqlEscape(User.Name))
                ' The password is stored as the output of Codifica_, not as given. FindBy applies
                ' Codifica_ to the search value in the same way, and GetEntityObject applies
                ' Decodifica_ when reading. UseMail becomes 1 for True and 0 for False.
                SQL.AppendFormat("'{0}', {1}, {2},", sqlEscape(Codifica_(User.Password)), User.PositionId, IIf(User.UseMail, 1, 0))
                SQL.AppendFormat("'{0}'); SELECT SCOPE_IDENTITY()", sqlEscape(User.Telefono))
                Return SQL.ToString()
            Catch ex As Exception
                Console.WriteLine(String.Format("ERROR AL INTENTAR GENERAR EL SCRIPT DE INSERT DE SUPERUSERS. {0}", ex.Message))
                Throw New Exception(String.Format("ERROR AL INTENTAR GENERAR EL SCRIPT DE INSERT DE SUPERUSERS. {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' This overload differs from the one above in two ways. In place of PositionId it writes
        ''' the Fit column with the quoted FIT_DEFAULT value. It also adds a 17th column,
        ''' COMPANY_LicenseSerial, filled with the escaped License argument. User.PositionId is not
        ''' written by this overload.
        ''' </summary>
        Public Function GetInsertScript(User As CLS_SuperUserInfo, License As String) As String
            Try
                If User Is Nothing Then Throw New Exception("El Objeto User no puede ser nulo.")
                Dim SQL As New StringBuilder()
                SQL.AppendFormat("INSERT INTO " & TABLE_MinetraSuperUsers & " ({0},{1},{2},", SUPERUSER_ChiefId, SUPERUSER_Code, SUPERUSER_Days)
                SQL.AppendFormat("{0},{1},{2},", SUPERUSER_Email, SUPERUSER_FinalDay, SUPERUSER_FinalHour)
                SQL.AppendFormat("{0},{1},{2},", SUPERUSER_InitialDay, SUPERUSER_InitialHour, SUPERUSER_Initials)
                SQL.AppendFormat("{0},{1},{2},", SUPERUSER_Level, SUPERUSER_Login, SUPERUSER_Name)
                SQL.AppendFormat("{0},{1},{2},", SUPERUSER_Password, SUPERUSER_Fit, SUPERUSER_UseMail)
                ' The license column name is joined into the format string itself, so only the
                ' phone column goes through the {0} placeholder.
                SQL.AppendFormat("{0}," & COMPANY_LicenseSerial & ")", SUPERUSER_Phone)
                SQL.AppendFormat(" VALUES({0}, '{1}', '{2}',", User.ChiefId, sqlEscape(User.Code), sqlEscape(User.Days))
                SQL.AppendFormat("'{0}', '{1}', '{2}',", sqlEscape(User.Email), User.FinalDay, Format(User.FinalHour, "yyyyMMdd HH:mm:ss"))
                SQL.AppendFormat("{0}, '{1}', '{2}',", User.InitialDay, Format(User.InitialHour, "yyyyMMdd HH:mm:ss"), sqlEscape(User.Initials))
                SQL.AppendFormat("{0}, '{1}', '{2}',", User.Level, sqlEscape(User.Login), sqlEscape(User.Name))
                SQL.AppendFormat("'{0}', '{1}', {2}, ", sqlEscape(Codifica_(User.Password)), FIT_DEFAULT, IIf(User.UseMail, 1, 0))
                SQL.AppendFormat("'{0}', '{1}'); SELECT SCOPE_IDENTITY()", sqlEscape(User.Telefono), sqlEscape(License))
                Return SQL.ToString()
            Catch ex As Exception
                Console.WriteLine(String.Format("ERROR AL INTENTAR GENERAR EL SCRIPT DE INSERT DE SUPERUSERS. {0}", ex.Message))
                Throw New Exception(String.Format("ERROR AL INTENTAR GENERAR EL SCRIPT DE INSERT DE SUPERUSERS. {0}", ex.Message))
            End Try
        End Function

#End Region

#Region "UPDATE"

        ''' <summary>
        ''' User is not checked for Nothing here. Reading its members then raises an error, which
        ''' the Catch rethrows with the update prefix. The row is matched by Id alone. Every column
        ''' except ChiefId and PositionId is rewritten from the object, so any field left at its
        ''' default overwrites the stored value.
        ''' </summary>
        Public Function GetUpdateScript(User As CLS_SuperUserInfo) As String
            Try
                Dim SQL As New StringBuilder("")
                ' The table is qualified with the dbo schema here, while the insert and select
                ' statements use the bare table name.
                SQL.AppendFormat("UPDATE {0}.{1} SET ", "dbo", TABLE_MinetraSuperUsers)
                SQL.AppendFormat("{0} = '{1}',", SUPERUSER_Code, sqlEscape(User.Code))
                SQL.AppendFormat("{0} = '{1}',", SUPERUSER_Days, sqlEscape(User.Days))
                SQL.AppendFormat("{0} = '{1}',", SUPERUSER_Email, sqlEscape(User.Email))
                SQL.AppendFormat("{0} = {1},", SUPERUSER_FinalDay, User.FinalDay)
                SQL.AppendFormat("{0} = '{1}',", SUPERUSER_FinalHour, Format(User.FinalHour, "yyyyMMdd HH:mm:ss"))
                SQL.AppendFormat("{0} = {1},", SUPERUSER_InitialDay, User.InitialDay)
                SQL.AppendFormat("{0} = '{1}',", SUPERUSER_InitialHour, Format(User.InitialHour, "yyyyMMdd HH:mm:ss"))
                SQL.AppendFormat("{0} = '{1}',", SUPERUSER_Initials, sqlEscape(User.Initials))
                SQL.AppendFormat("{0} = {1},", SUPERUSER_Level, User.Level)
                SQL.AppendFormat("{0} = '{1}',", SUPERUSER_Login, sqlEscape(User.Login))
                SQL.AppendFormat("{0} = '{1}',", SUPERUSER_Name, sqlEscape(User.Name))
                SQL.AppendFormat("{0} = '{1}',", SUPERUSER_Password, sqlEscape(Codifica_(User.Password)))
                ' Fit is always reset to FIT_DEFAULT, whatever the object holds.
                SQL.AppendFormat("{0} = {1},", SUPERUSER_Fit, "'" & FIT_DEFAULT & "'")
                SQL.AppendFormat("{0} = {1},", SUPERUSER_UseMail, IIf(User.UseMail, 1, 0))
                SQL.AppendFormat("{0} = '{1}',", SUPERUSER_Phone, sqlEscape(User.Telefono))
                ' The license serial comes from [GLOBAL].CONFIG_CORP rather than from the User. If
                ' CONFIG_CORP is Nothing, building the script fails.
                SQL.AppendFormat(COMPANY_LicenseSerial & "='{0}',", [GLOBAL].CONFIG_CORP.LicenseSerial)
                ' FECHA_MODIFICACION takes the database server's clock through GETDATE(), not the
                ' client's time.
                SQL.Append("FECHA_MODIFICACION = GETDATE()")
                SQL.AppendFormat(" WHERE {0} = {1}", SUPERUSER_Id, User.Id)
                ' The semicolon separates the two statements, so both run in the same batch.
                SQL.Append(";")
                ' The placeholders are used out of order: {1} receives the license serial and {0}
                ' the initials. Every OS_LOGS_FITCHECK row with the same initials is moved to the
                ' configured license.
                SQL.Append(String.Format("UPDATE OS_LOGS_FITCHECK SET " & COMPANY_LicenseSerial & "= '{1}' WHERE INITIALS = '{0}'", sqlEscape(User.Initials), [GLOBAL].CONFIG_CORP.LicenseSerial))
                Return SQL.ToString
            Catch ex As Exception
                Console.WriteLine(String.Format("ERROR AL INTENTAR GENERAR EL SCRIPT DE UPDATE DE SUPERUSERS. {0}", ex.Message))
                Throw New Exception(String.Format("ERROR AL INTENTAR GENERAR EL SCRIPT DE UPDATE DE SUPERUSERS. {0}", ex.Message))
            End Try
        End Function

#End Region

#End Region

#Region "DML"

        ''' <summary>
        ''' The returned number is the SCOPE_IDENTITY value from the end of the insert script,
        ''' converted to Integer. The inserted row carries PositionId and no license column.
        ''' </summary>
        Public Function Insert(User As CLS_SuperUserInfo) As Integer
            Try
                If User Is Nothing Then Throw New Exception("El Objeto User no puede ser nulo.")
                Dim RowID As Integer = CType(SqlHelper.ExecuteScalar(String.Format("{0}", GetInsertScript(User)), ConnectionString), Integer)
                Return RowID
            Catch ex As Exception
                Console.WriteLine(String.Format("ERROR AL INSERTAR EL USUARIO DE SUPERUSER. {0}", ex.Message))
                Throw New Exception(String.Format("ERROR AL INSERTAR EL USUARIO DE SUPERUSER. {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Use this overload when the row must carry a license serial. It writes Fit instead of
        ''' PositionId.
        ''' </summary>
        Public Function Insert(User As CLS_SuperUserInfo, License As String) As Integer
            Try
                If User Is Nothing Then Throw New Exception("El Objeto User no puede ser nulo.")
                Dim RowID As Integer = CType(SqlHelper.ExecuteScalar(String.Format("{0}", GetInsertScript(User, License)), ConnectionString), Integer)
                Return RowID
            Catch ex As Exception
                Console.WriteLine(String.Format("ERROR AL INSERTAR EL USUARIO DE SUPERUSER. {0}", ex.Message))
                Throw New Exception(String.Format("ERROR AL INSERTAR EL USUARIO DE SUPERUSER. {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' The update script is wrapped in a T-SQL BEGIN ... END block and sent as one batch. That
        ''' batch updates the super-user row and then the OS_LOGS_FITCHECK rows. Neither statement
        ''' selects a value, so the number returned is not a row id taken from the tables.
        ''' </summary>
        Public Function Update(User As CLS_SuperUserInfo) As Integer
            Try
                If User Is Nothing Then Throw New Exception("El Objeto User no puede ser nulo.")
                Dim RowID As Integer = CType(SqlHelper.ExecuteScalar(String.Format("BEGIN {0}; END;", GetUpdateScript(User)), ConnectionString), Integer)
                Return RowID
            Catch ex As Exception
                Console.WriteLine(String.Format("ERROR AL ACTUALIZAR EL USUARIO DE SUPERUSER. {0}", ex.Message))
                Throw New Exception(String.Format("ERROR AL ACTUALIZAR EL USUARIO DE SUPERUSER. {0}", ex.Message))
            End Try
        End Function

#End Region

#End Region

#Region "Private"

        ''' <summary>
        ''' Query-by-example: a field becomes a filter only when it differs from the value a freshly
        ''' built CLS_SuperUserInfo holds. Text fields are compared after Trim and ToUpper, so a
        ''' value that differs from the default only by case or surrounding spaces adds no filter.
        ''' FinalHour, InitialHour, UseMail and Phone are never used as filters. If no field
        ''' differs, the statement ends in a bare WHERE. The server rejects that statement, and the
        ''' error reaches the caller through the Catch.
        ''' </summary>
        Public Function FindBy(User As CLS_SuperUserInfo) As List(Of CLS_SuperUserInfo)
            Try
                If User Is Nothing Then Throw New Exception("El Objeto User no puede ser nulo.")
                ' Equals serves only as the reference holding default values; nothing is read from
                ' the database into it.
                Dim Equals As New CLS_SuperUserInfo
                Dim SQL As New StringBuilder
                With User
                    If .ChiefId <> Equals.ChiefId Then
                        ' [GLOBAL].SQL_AND is put between conditions only once the builder already
                        ' holds one, so the first condition never has a leading joiner.
                        If SQL.ToString.Trim <> String.Empty Then SQL.Append([GLOBAL].SQL_AND)
                        SQL.Append(String.Format("{0} = {1}", SUPERUSER_ChiefId, .ChiefId))
                    End If
                    If .Code.ToString.Trim.ToUpper <> Equals.Code.Trim.ToUpper Then
                        If SQL.ToString.Trim <> String.Empty Then SQL.Append([GLOBAL].SQL_AND)
                        SQL.Append(String.Format("{0} = '{1}'", SUPERUSER_Code, sqlEscape(.Code)))
                    End If
                    If .Days.ToString.Trim.ToUpper <> Equals.Days.Trim.ToUpper Then
                        If SQL.ToString.Trim <> String.Empty Then SQL.Append([GLOBAL].SQL_AND)
                        SQL.Append(String.Format("{0} = '{1}'", SUPERUSER_Days, sqlEscape(.Days)))
                    End If
                    If .Email.ToString.Trim.ToUpper <> Equals.Email.Trim.ToUpper Then
                        If SQL.ToString.Trim <> String.Empty Then SQL.Append([GLOBAL].SQL_AND)
                        SQL.Append(String.Format("{0} = '{1}'", SUPERUSER_Email, sqlEscape(.Email)))
                    End If
                    If .FinalDay <> Equals.FinalDay Then
                        If SQL.ToString.Trim <> String.Empty Then SQL.Append([GLOBAL].SQL_AND)
                        SQL.Append(String.Format("{0} = {1}", SUPERUSER_FinalDay, .FinalDay))
                    End If
                    If .Id <> Equals.Id Then
                        If SQL.ToString.Trim <> String.Empty Then SQL.Append([GLOBAL].SQL_AND)
                        SQL.Append(String.Format("{0} = {1}", SUPERUSER_Id, .Id))
                    End If
                    If .InitialDay <> Equals.InitialDay Then
                        If SQL.ToString.Trim <> String.Empty Then SQL.Append([GLOBAL].SQL_AND)
                        SQL.Append(String.Format("{0} = {1}", SUPERUSER_InitialDay, .InitialDay))
                    End If
                    If .Initials.Trim.ToUpper <> Equals.Initials.Trim.ToUpper Then
                        If SQL.ToString.Trim <> String.Empty Then SQL.Append([GLOBAL].SQL_AND)
                        SQL.Append(String.Format("{0} = '{1}'", SUPERUSER_Initials, sqlEscape(.Initials)))
                    End If
                    If .Level <> Equals.Level Then
                        If SQL.ToString.Trim <> String.Empty Then SQL.Append([GLOBAL].SQL_AND)
                        SQL.Append(String.Format("{0} = {1}", SUPERUSER_Level, .Level))
                    End If
                    If .Login.Trim.ToUpper <> Equals.Login.Trim.ToUpper Then
                        If SQL.ToString.Trim <> String.Empty Then SQL.Append([GLOBAL].SQL_AND)
                        SQL.Append(String.Format("{0} = '{1}'", SUPERUSER_Login, sqlEscape(.Login)))
                    End If
                    If .Name.Trim.ToUpper <> Equals.Name.Trim.ToUpper Then
                        If SQL.ToString.Trim <> String.Empty Then SQL.Append([GLOBAL].SQL_AND)
                        SQL.Append(String.Format("{0} = '{1}'", SUPERUSER_Name, sqlEscape(.Name)))
                    End If
                    If .Password.Trim.ToUpper <> Equals.Password.Trim.ToUpper Then
                        If SQL.ToString.Trim <> String.Empty Then SQL.Append([GLOBAL].SQL_AND)
                        ' The search value goes through Codifica_ so it can match the stored form
                        ' written by the insert and update scripts.
                        SQL.Append(String.Format("{0} = '{1}'", SUPERUSER_Password, sqlEscape(Codifica_(.Password))))
                    End If
                    If .PositionId <> Equals.PositionId Then
                        If SQL.ToString.Trim <> String.Empty Then SQL.Append([GLOBAL].SQL_AND)
                        SQL.Append(String.Format("{0} = {1}", SUPERUSER_PositionId, .PositionId))
                    End If
                End With
                ' Rows come back with the FIELDS_SuperUsers column list. GetEntityObject reads
                ' each of its columns by name, so that list must include every column it reads.
                Dim Dt As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT " & FIELDS_SuperUsers & " FROM " & TABLE_MinetraSuperUsers & " WHERE {0}", SQL.ToString), Me.ConnectionString)
                If Dt IsNot Nothing AndAlso Dt.Rows.Count > 0 Then
                    Dim List As New List(Of CLS_SuperUserInfo)
                    For Each Row As DataRow In Dt.Rows
                        List.Add(GetEntityObject(Row))
                    Next
                    Return List
                End If
                ' When nothing matches, the result is Nothing rather than an empty list, so
                ' callers must test for Nothing before iterating.
                Return Nothing
            Catch ex As Exception
                Console.WriteLine(String.Format("ERROR AL BUSCAR LOS USUARIOS DE SUPERUSER. {0}", ex.Message))
                Throw New Exception(String.Format("ERROR AL BUSCAR LOS USUARIOS DE SUPERUSER. {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Rebuilds an entity from one row. Numeric and date columns are assigned only when not
        ''' DBNull; otherwise the property keeps the default of a new CLS_SuperUserInfo. Text
        ''' columns are always assigned, and a DBNull there becomes an empty string through
        ''' ToString. A missing column raises an error that is rethrown with this method's prefix.
        ''' </summary>
        Public Function GetEntityObject(Row As DataRow) As CLS_SuperUserInfo
            Try
                If Row Is Nothing Then Throw New Exception("El Objeto User no puede ser nulo.")
                Dim Entity As New CLS_SuperUserInfo
                With Entity
                    If Not IsDBNull(Row(SUPERUSER_ChiefId)) Then .ChiefId = CType(Row(SUPERUSER_ChiefId), Integer)
                    .Code = Row(SUPERUSER_Code).ToString.Trim
                    .Days = Row(SUPERUSER_Days).ToString.Trim
                    .Email = Row(SUPERUSER_Email).ToString.Trim
                    ' FinalDay and InitialDay are read as Short. A stored value outside the Short
                    ' range fails this conversion and the whole row is rejected.
                    If Not IsDBNull(Row(SUPERUSER_FinalDay)) Then .FinalDay = CType(Row(SUPERUSER_FinalDay), Short)
                    ' A date column is copied only when it is both non-null and accepted by
                    ' IsDate. Any other value leaves the entity's default time in place.
                    If Not IsDBNull(Row(SUPERUSER_FinalHour)) AndAlso IsDate(Row(SUPERUSER_FinalHour)) Then .FinalHour = CType(Row(SUPERUSER_FinalHour), Date)
                    If Not IsDBNull(Row(SUPERUSER_Id)) Then .Id = CType(Row(SUPERUSER_Id), Integer)
                    If Not IsDBNull(Row(SUPERUSER_InitialDay)) Then .InitialDay = CType(Row(SUPERUSER_InitialDay), Short)
                    If Not IsDBNull(Row(SUPERUSER_InitialHour)) AndAlso IsDate(Row(SUPERUSER_InitialHour)) Then .InitialHour = CType(Row(SUPERUSER_InitialHour), Date)
                    .Initials = Row(SUPERUSER_Initials).ToString.Trim
                    If Not IsDBNull(Row(SUPERUSER_Level)) Then .Level = CType(Row(SUPERUSER_Level), Integer)
                    .Login = Row(SUPERUSER_Login).ToString.Trim
                    .Name = Row(SUPERUSER_Name).ToString.Trim
                    ' This reverses the Codifica_ step applied on insert and update, so the entity
                    ' holds the password in the form callers supplied.
                    .Password = Decodifica_(Row(SUPERUSER_Password).ToString.Trim)
                    If Not IsDBNull(Row(SUPERUSER_Phone)) Then .Telefono = Row(SUPERUSER_Phone).ToString.Trim
                    If Not IsDBNull(Row(SUPERUSER_PositionId)) Then .PositionId = CType(Row(SUPERUSER_PositionId), Integer)
                    ' UseMail is set True only when the stored value equals 1. Any other value, or
                    ' DBNull, leaves the default of the new entity.
                    If Not IsDBNull(Row(SUPERUSER_UseMail)) AndAlso Row(SUPERUSER_UseMail) = 1 Then .UseMail = True
                End With
                Return Entity
            Catch ex As Exception
                Console.WriteLine(String.Format("ERROR AL INTENTAR OBTENER LA INFORMACIÓN DEL SUPERUSER. {0}", ex.Message))
                Throw New Exception(String.Format("ERROR AL INTENTAR OBTENER LA INFORMACIÓN DEL SUPERUSER. {0}", ex.Message))
            End Try
        End Function

#End Region

#End Region

    End Class
End Namespace
