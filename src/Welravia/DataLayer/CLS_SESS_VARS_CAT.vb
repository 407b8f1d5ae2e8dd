' Maps rows of the NA_SESS_VARS_CAT table, keyed by Module_Name plus Var_Name, to objects with one
' property per column. The two-argument constructor fills an instance from the database through
' Build, while Insert, Update and Delete write an instance's current property values back. findBy
' performs a query-by-example: properties that differ from a fresh default instance become LIKE
' filters, and each matching row is then reloaded through the keyed constructor. Every database
' call goes through SqlHelper with the configured Welravia connection string, and errors are
' written to the console rather than thrown.
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports Oracle.ManagedDataAccess.Client

Namespace Welravia.DataLayer
Public Class CLS_SESS_VARS_CAT

#Region "Construtores"

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Loads the row whose key matches both arguments; if no row is found or the query fails, the
    ''' properties keep their defaults, so a caller cannot tell a missing row from a new object.
    ''' </summary>
    Public Sub New(ByVal Module_Name As String, ByVal Var_Name As String)
        Call Build(Module_Name, Var_Name)
    End Sub

#End Region

#Region "Getters and Setters"

    Public Property Module_Name As String = String.Empty
    Public Property Var_Name As String = String.Empty
    Public Property Var_Desc As String = String.Empty
    Public Property Var_Type As String = String.Empty
    ''' <summary>
    ''' Defaults to the current date at construction time; findBy treats this value as meaning no
    ''' date filter, so a probe carrying today's date is never filtered by date.
    ''' </summary>
    Public Property Create_Date As Date = Today
    Public Property Var_Mode As String = String.Empty

#End Region

#Region "CRUD"

    ''' <summary>
    ''' Builds the INSERT from all six properties, each string passed through Funciones.sqlEscape
    ''' and Quoted; the date is written in its CStr text form, which follows the current culture
    ''' settings. Returns whatever SqlHelper.ExecuteScalar yields, or -1 after logging an exception.
    ''' </summary>
    Public Function Insert() As Integer
        Try
            Dim qty As Integer = SqlHelper.ExecuteScalar(
                "INSERT INTO NA_SESS_VARS_CAT(Module_Name,Var_Name,Var_Desc,Var_Type,Create_Date,Var_Mode) " &
                "VALUES (" & Quoted(Funciones.sqlEscape(Module_Name)) & "," & Quoted(Funciones.sqlEscape(Var_Name)) & "," & Quoted(Funciones.sqlEscape(Var_Desc)) & "," & Quoted(Funciones.sqlEscape(Var_Type)) & "," &
                Quoted(CStr(Create_Date)) & "," & Quoted(Funciones.sqlEscape(Var_Mode)) & ")", [GLOBAL].CONFIG.WelraviaConnectionString)
            Return qty
        Catch ex As Exception
            Console.WriteLine("Erro no INSERT, " & ex.TargetSite.Name & ", Mensagem: " & ex.Message)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Rows are located by the object's current Module_Name and Var_Name, and the same values are
    ''' written back to those columns, so this call changes the other four columns while the key
    ''' stays as it was. Returns -1 after logging an exception.
    ''' </summary>
    Public Function Update() As Integer
        Try
            Dim qty As Integer = SqlHelper.ExecuteScalar(
                "UPDATE NA_SESS_VARS_CAT SET Module_Name = " & Quoted(Funciones.sqlEscape(Module_Name)) & "," &
                                       "Var_Name = "         & Quoted(Funciones.sqlEscape(Var_Name))   & ","  &
                                       "Var_Desc = "         & Quoted(Funciones.sqlEscape(Var_Desc))   & ","  &
                                       "Var_Type = "         & Quoted(Funciones.sqlEscape(Var_Type))   & ","  &
                                       "Create_Date = "      & Quoted(CStr(Create_Date)) & ","  &
                                       "Var_Mode = "         & Quoted(Funciones.sqlEscape(Var_Mode))   &
            " WHERE Module_Name = "  & Quoted(Funciones.sqlEscape(Module_Name)) & " AND " &
                  "Var_Name = "      & Quoted(Funciones.sqlEscape(Var_Name)), [GLOBAL].CONFIG.WelraviaConnectionString)
            Return qty
        Catch ex As Exception
            Console.WriteLine("Erro no UPDATE, " & ex.TargetSite.Name & ", Mensagem: " & ex.Message)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Removes the row matching the current key pair; returns the ExecuteScalar result, or -1 after
    ''' logging an exception.
    ''' </summary>
    Public Function Delete() As Integer
        Try
            Dim qty As Integer = SqlHelper.ExecuteScalar(
            "DELETE FROM NA_SESS_VARS_CAT WHERE Module_Name = " & Quoted(Funciones.sqlEscape(Module_Name)) & " AND Var_Name = " & Quoted(Funciones.sqlEscape(Var_Name)),
            [GLOBAL].CONFIG.WelraviaConnectionString)
            Return qty
        Catch ex As Exception
            Console.WriteLine("Erro no DELETE, " & ex.TargetSite.Name & ", Mensagem: " & ex.Message)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Only the first returned row is read, and string columns are trimmed, so any stored padding
    ''' is gone if the object is later written back by Update.
    ''' </summary>
    Private Sub Build(ByVal moduleName As String, ByVal varName As String)
        Try
            Dim table As DataTable = SqlHelper.ExecuteDatatable("SELECT * FROM NA_SESS_VARS_CAT WHERE Module_Name = " & Quoted(Funciones.sqlEscape(moduleName)) & " AND Var_Name = " & Quoted(Funciones.sqlEscape(varName)),
                            [GLOBAL].CONFIG.WelraviaConnectionString)
            If (table IsNot Nothing) Then
                If (table.Rows.Count > 0) Then
                            Module_Name = table.Rows(0)("MODULE_NAME").ToString().Trim()
                            Var_Name = table.Rows(0)("VAR_NAME").ToString().Trim()
                            Var_Desc = table.Rows(0)("VAR_DESC").ToString().Trim()
                            Var_Type = table.Rows(0)("VAR_TYPE").ToString().Trim()
                            ' A null CREATE_DATE leaves Create_Date at its default of today
                            ' instead of failing the CDate conversion.
                            If (IsDBNull(table.Rows(0)("CREATE_DATE")) = False) Then
                                Create_Date = CDate(table.Rows(0)("CREATE_DATE"))
                            End If
                            Var_Mode = table.Rows(0)("VAR_MODE").ToString.Trim()
                        End If
            End If
        Catch ex As Exception
            Console.WriteLine("Erro no BUILD, " & ex.TargetSite.Name & ", Mensagem: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing, never an empty array, when the probe is Nothing, no row matches, or an
    ''' exception occurs.
    ''' </summary>
    Public Shared Function findBy(ByVal Var As CLS_SESS_VARS_CAT) As CLS_SESS_VARS_CAT()
        Try
            Dim where As String = String.Empty
            If (Var IsNot Nothing) Then
                Dim first_where As New CLS_SESS_VARS_CAT()
                ' Each property is compared with a default instance; string fields are compared
                ' trimmed and upper-cased, so empty or whitespace-only values add no filter.
                If (Var.Create_Date <> first_where.Create_Date) Then
                    If (where.Trim() = String.Empty) Then
                        where = where & " Create_Date = " & Quoted(CStr(Var.Create_Date)) & " "
                    Else
                        where = where & " AND Create_Date = " & Quoted(CStr(Var.Create_Date)) & " "
                    End If
                End If
                ' Filters are appended in a fixed order and joined with AND after the first; for
                ' example a probe with only Module_Name and Var_Type set produces WHERE
                ' Module_Name Like ... AND Var_Type Like .... Text columns are compared with LIKE
                ' rather than equality.
                If (Var.Module_Name.Trim().ToUpper() <> first_where.Module_Name.Trim().ToUpper()) Then
                    If (where.Trim() = String.Empty) Then
                        where = where & " Module_Name Like " & Quoted(Funciones.sqlEscape(Var.Module_Name)) & " "
                    Else
                        where = where & " AND Module_Name Like " & Quoted(Funciones.sqlEscape(Var.Module_Name)) & " "
                    End If
                End If

                If (Var.Var_Desc.Trim().ToUpper() <> first_where.Var_Desc.Trim().ToUpper()) Then
                    If (where.Trim() = String.Empty) Then
                        where = where & " Var_Desc Like " & Quoted(Funciones.sqlEscape(Var.Var_Desc)) & " "
                    Else
                        where = where & " AND Var_Desc Like " & Quoted(Funciones.sqlEscape(Var.Var_Desc)) & " "
                    End If
                End If

                If (Var.Var_Mode.Trim().ToUpper() <> first_where.Var_Mode.Trim().ToUpper()) Then
                    If (where.Trim() = String.Empty) Then
                        where = where & " Var_Mode Like " & Quoted(Funciones.sqlEscape(Var.Var_Mode)) & " "
                    Else
                        where = where & " AND Var_Mode Like " & Quoted(Funciones.sqlEscape(Var.Var_Mode)) & " "
                    End If
                End If

                If (Var.Var_Name.Trim().ToUpper() <> first_where.Var_Name.Trim().ToUpper()) Then
                    If (where.Trim() = String.Empty) Then
                        where = where & " Var_Name Like " & Quoted(Funciones.sqlEscape(Var.Var_Name)) & " "
                    Else
                        where = where & " AND Var_Name Like " & Quoted(Funciones.sqlEscape(Var.Var_Name)) & " "
                    End If
                End If

                If (Var.Var_Type.Trim().ToUpper() <> first_where.Var_Type.Trim().ToUpper()) Then
                    If (where.Trim() = String.Empty) Then
                        where = where & " Var_Type Like " & Quoted(Funciones.sqlEscape(Var.Var_Type)) & " "
                    Else
                        where = where & " AND Var_Type Like " & Quoted(Funciones.sqlEscape(Var.Var_Type)) & " "
                    End If
                End If

                ' With no filters the WHERE keyword is omitted and every row of the table is
                ' returned, ordered by Create_Date.
                If (where.Trim() <> String.Empty) Then
                    where = " WHERE " & where
                End If

                Dim table As DataTable = SqlHelper.ExecuteDatatable("SELECT * FROM NA_SESS_VARS_CAT " & where & " ORDER BY Create_Date", [GLOBAL].CONFIG.WelraviaConnectionString)
                If (table IsNot Nothing) Then
                    If (table.Rows.Count > 0) Then
                        Dim array As CLS_SESS_VARS_CAT() = {}
                        For Each row As DataRow In table.Rows
                            ' The array grows by one slot per row, and each element is rebuilt
                            ' through the keyed constructor, which runs a separate query for every
                            ' row found here.
                            ReDim Preserve array(array.Length)
                                    array(array.Length - 1) = New CLS_SESS_VARS_CAT(row("MODULE_NAME").ToString().Trim(), row("VAR_NAME").ToString().Trim())
                        Next
                        Return array
                    End If
                End If
            Else
                Console.WriteLine("Parāmetro nulo")
            End If
        Catch ex As Exception
            Console.WriteLine("Erro no findBy, " & ex.TargetSite.Name & ", Mensagem: " & ex.Message)
        End Try
        Return Nothing
    End Function

#End Region

End Class
End Namespace
