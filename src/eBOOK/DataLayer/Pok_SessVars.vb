' Maps two database tables, bdg.dg_session and bdg.dg_session_variables, onto a header class for a
' session and a detail class for its named variables. Each class offers insert, update, delete,
' load-by-key and query-by-example. The key constructors fill an object through a private loader
' that reads the first matching row. findBy builds a where clause from every property that differs
' from a freshly constructed default object, then reloads each matching row through the key
' constructor. All SQL is built as strings and run against CONFIG.SystemConnectionString through
' SqlHelper, and failures are written to the console and turned into -1 or Nothing instead of
' being raised.
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.ModFunciones
Imports LORVAVEX.PROCNASA.DataAccess


Namespace eBOOK.DataLayer


    ''' <summary>
    ''' One row of bdg.dg_session; the detail class links its variables to it through the same
    ''' Session_Id value.
    ''' </summary>
    Public Class CLS_SESSVARS_HDR
        Property Session_Id As Integer
        ''' <summary>
        ''' Create_Date and Create_User take their defaults when the object is constructed: today's
        ''' date and gUsuario.Iniciales. findBy relies on these defaults to tell which properties a
        ''' caller has set.
        ''' </summary>
        Property Create_Date As Date = Today
        Property Session_Status As Short
        Property Create_User As String = gUsuario.Iniciales
        Sub New()

        End Sub
        ''' <summary>
        ''' Loads the row with this id. If no row exists or the query fails, the object keeps its
        ''' construction defaults, including Session_Id 0, because Session_Id is only assigned from
        ''' the row and not from the argument.
        ''' </summary>
        Sub New(Session_Id As Integer)
            CargarDatos(Session_Id)
        End Sub
        ''' <summary>
        ''' Only session_status and create_user are written; the object's Session_Id and Create_Date
        ''' are not sent. The result is whatever ExecuteScalar yields for the statement, converted
        ''' to Integer, or -1 when an exception is caught.
        ''' </summary>
        Public Function Insert() As Integer
            Try
                Return SqlHelper.ExecuteScalar("Insert into bdg.dg_session (" &
                                                "session_status,create_user)" &
                                            " values(" &
                                                Session_Status & ", " &
                                                SqlQuote(Create_User) &
                                            ")", CONFIG.SystemConnectionString)
            Catch ex As Exception
                Console.WriteLine("Error: " & ex.TargetSite.Name & " Message :" & ex.Message)
                Return -1
            End Try

        End Function
        Public Function Update() As Integer
            Try
                ' Create_Date is concatenated inside quotes in its default string form, so the
                ' text sent depends on the current culture's date format.
                Return SqlHelper.ExecuteScalar("update bdg.dg_session set " &
                                                "create_date = '" & Create_Date & "', " &
                                                "session_status = " & Session_Status & ", " &
                                                "create_user = " & SqlQuote(Create_User) & " " &
                                               "where SESSION_ID=" & Session_Id & " SELECT @@ROWCOUNT", CONFIG.SystemConnectionString)
            Catch ex As Exception
                Console.WriteLine("Error: " & ex.TargetSite.Name & " Message :" & ex.Message)
                Return -1
            End Try
        End Function
        Public Function Delete() As Integer
            Try
                Return SqlHelper.ExecuteScalar("delete from bdg.dg_session where session_id = " & Session_Id & " SELECT @@ROWCOUNT", CONFIG.SystemConnectionString)
            Catch ex As Exception
                Console.WriteLine("Error: " & ex.TargetSite.Name & " Message :" & ex.Message)
                Return -1
            End Try
        End Function
        ''' <summary>
        ''' Copies the first returned row into the properties. A null column leaves the matching
        ''' property at its current value, so a fresh object keeps its defaults.
        ''' </summary>
        Private Sub CargarDatos(id As Integer)
            Try
                ' Only Rows(0) is read; any further rows are ignored.
                Dim datosDT As DataTable = SqlHelper.ExecuteDatatable("Select * from bdg.dg_session " &
                                                                      "where session_id = " & id, CONFIG.SystemConnectionString)
                If Not datosDT Is Nothing Then
                    If datosDT.Rows.Count > 0 Then

                        If Not IsDBNull(datosDT.Rows(0)("session_id")) Then
                            Session_Id = datosDT.Rows(0)("session_id")
                        End If

                        If Not IsDBNull(datosDT.Rows(0)("create_date")) Then
                            Create_Date = datosDT.Rows(0)("create_date")
                        End If

                        If Not IsDBNull(datosDT.Rows(0)("session_status")) Then
                            Session_Status = datosDT.Rows(0)("session_status")
                        End If


                        ' create_user has no DBNull check: a null becomes an empty string through
                        ' ToString and replaces the default initials.
                        Create_User = datosDT.Rows(0)("create_user").ToString.Trim
                    End If
                End If

            Catch ex As Exception
                ' Errors inside the loader are swallowed, so the constructor returns normally and
                ' the caller cannot tell a failed load from a missing row.
                Console.WriteLine("Error: " & ex.TargetSite.Name & " Message :" & ex.Message)
            End Try
        End Sub


        ''' <summary>
        ''' Query by example. Each property that differs from a default instance becomes an
        ''' and-joined condition. For example, a probe with Session_Id = 7, Session_Status = 2 and
        ''' everything else left at its defaults runs "Select * from bdg.dg_session where
        ''' session_id = 7 and session_status = 2".
        ''' </summary>
        Public Shared Function findBy(Session As CLS_SESSVARS_HDR) As CLS_SESSVARS_HDR()
            Dim _qwhere As String = String.Empty

            ' Stays Nothing unless rows are found. Callers therefore get Nothing, not an empty
            ' array, when nothing matches, when the probe is Nothing, or when an error occurs.
            Dim Users() As CLS_SESSVARS_HDR = Nothing
            Try
                If Not Session Is Nothing Then
                    ' This fresh instance supplies the values to compare against, including
                    ' today's date and the current user's initials at call time.
                    Dim defaultCLS As New CLS_SESSVARS_HDR
                    ' Because the default is today, a probe cannot filter for sessions created
                    ' today.
                    If Session.Create_Date <> defaultCLS.Create_Date Then
                        If _qwhere.Trim = String.Empty Then
                            _qwhere &= " create_date = '" & Session.Create_Date & "'"
                        Else
                            _qwhere &= " and create_date = '" & Session.Create_Date & "'"
                        End If

                    End If
                    ' The comparison is trimmed and upper-cased, so a probe left with the current
                    ' user's initials, in any case, adds no user condition.
                    If Session.Create_User.Trim.ToUpper <> defaultCLS.Create_User.Trim.ToUpper Then
                        If _qwhere.Trim = String.Empty Then
                            _qwhere &= " create_user = " & SqlQuote(Session.Create_User)
                        Else
                            ' This branch runs only when a date condition precedes it, and it uses
                            ' like, so wildcard characters in Create_User act as patterns. The
                            ' branch above, used when the user is the first condition, compares
                            ' with = instead.
                            _qwhere &= " and create_user like " & SqlQuote(Session.Create_User)
                        End If

                    End If

                    ' Session_Id 0 equals the default, so it is never used as a filter.
                    If Session.Session_Id <> defaultCLS.Session_Id Then
                        If _qwhere.Trim = String.Empty Then
                            _qwhere &= " session_id = " & Session.Session_Id
                        Else
                            _qwhere &= " and session_id = " & Session.Session_Id
                        End If
                    End If


                    ' Session_Status 0 equals the default, so it is never used as a filter.
                    If Session.Session_Status <> defaultCLS.Session_Status Then
                        If _qwhere.Trim = String.Empty Then
                            _qwhere &= " session_status = " & Session.Session_Status
                        Else
                            _qwhere &= " and session_status = " & Session.Session_Status
                        End If
                    End If

                    ' With no condition set, the query returns every session.
                    If _qwhere.Trim <> String.Empty Then _qwhere = " where " & _qwhere
                    Dim datosDT As DataTable = SqlHelper.ExecuteDatatable("Select * from bdg.dg_session" & _qwhere, CONFIG.SystemConnectionString)
                    If Not datosDT Is Nothing Then
                        If datosDT.Rows.Count > 0 Then
                            ' ReDim Users(-1) creates an empty array. Each pass then raises the
                            ' upper bound to the old length, so three rows grow the array to
                            ' lengths 1, 2 and 3.
                            ReDim Users(-1)
                            For Each dr As DataRow In datosDT.Rows
                                ReDim Preserve Users(Users.Length)
                                ' Each match is reloaded by id through the key constructor, which
                                ' runs one further query per row.
                                Users(Users.Length - 1) = New CLS_SESSVARS_HDR(dr("session_id"))
                            Next
                            Return Users
                        End If
                    End If

                Else
                    Console.WriteLine("No se envío una variable de sesión válida. ")
                End If
            Catch ex As Exception
                Console.WriteLine("Error: " & ex.TargetSite.Name & " Message :" & ex.Message)
            End Try

            Return Nothing
        End Function
    End Class
    ''' <summary>
    ''' One named variable of a session in bdg.dg_session_variables, addressed by the pair
    ''' Session_Id and Var_Name.
    ''' </summary>
    Public Class CLS_SESSVARS_DET
        Property Session_Id As Integer
        ''' <summary>
        ''' The empty-string defaults let findBy treat an empty name or value as not set.
        ''' </summary>
        Property Var_Name As String = String.Empty
        Property Var_Value As String = String.Empty
        Sub New()

        End Sub
        ''' <summary>
        ''' Loads by the session id and name pair. If no row is found or an error occurs, the object
        ''' keeps Session_Id 0 and empty strings rather than the arguments passed.
        ''' </summary>
        Sub New(Session_Id As Integer, Var_Name As String)
            CargarDatos(Session_Id, Var_Name)
        End Sub
        ''' <summary>
        ''' Writes all three columns. The result is the ExecuteScalar value converted to Integer, or
        ''' -1 when an exception is caught.
        ''' </summary>
        Public Function Insert() As Integer
            Try
                Return SqlHelper.ExecuteScalar("Insert into bdg.dg_session_variables (" &
                                                "session_id, var_name, var_value)" &
                                            " values(" &
                                                Session_Id & ", " &
                                                SqlQuote(Var_Name) & ", " &
                                                SqlQuote(Var_Value) &
                                            ")", CONFIG.SystemConnectionString)
            Catch ex As Exception
                Console.WriteLine("Error: " & ex.TargetSite.Name & " Message :" & ex.Message)
                Return -1
            End Try
        End Function
        ''' <summary>
        ''' Changes only var_value in the row matched by session id and name. The name and session
        ''' id cannot be changed this way; renaming takes a Delete followed by an Insert.
        ''' </summary>
        Public Function Update() As Integer
            Try
                Return SqlHelper.ExecuteScalar("update bdg.dg_session_variables set " &
                                                "var_value = " & SqlQuote(Var_Value) & " " &
                                               "where SESSION_ID=" & Session_Id & " AND var_name = " & SqlQuote(Var_Name), CONFIG.SystemConnectionString)
            Catch ex As Exception
                Console.WriteLine("Error: " & ex.TargetSite.Name & " Message :" & ex.Message)
                Return -1
            End Try
        End Function
        Public Function Delete() As Integer
            Try
                ' The semicolon separates the delete from SELECT @@ROWCOUNT, so the scalar is the
                ' number of rows deleted, 0 if the pair does not exist.
                Return SqlHelper.ExecuteScalar("delete from bdg.dg_session_variables where session_id = " & Session_Id & " AND var_name = " & SqlQuote(Var_Name) & "; SELECT @@ROWCOUNT", CONFIG.SystemConnectionString)
            Catch ex As Exception
                Console.WriteLine("Error: " & ex.TargetSite.Name & " Message :" & ex.Message)
                Return -1
            End Try
        End Function
        ''' <summary>
        ''' The parameters shadow the properties, which is why the assignments from the row use Me.
        ''' </summary>
        Private Sub CargarDatos(Session_Id As Integer, Var_Name As String)
            Try
                Dim datosDT As DataTable = SqlHelper.ExecuteDatatable("Select * from bdg.dg_session_variables " &
                                                                      "where session_id = " & Session_Id & " AND var_name = " & SqlQuote(Var_Name), CONFIG.SystemConnectionString)
                If Not datosDT Is Nothing Then
                    If datosDT.Rows.Count > 0 Then

                        If Not IsDBNull(datosDT.Rows(0)("session_id")) Then
                            Me.Session_Id = datosDT.Rows(0)("session_id")
                        End If


                        ' Both strings are trimmed on load, so trailing spaces stored in the table
                        ' never reach callers, and a null becomes an empty string.
                        Me.Var_Name = datosDT.Rows(0)("var_name").ToString.Trim
                        Me.Var_Value = datosDT.Rows(0)("var_value").ToString.Trim
                    End If
                End If

            Catch ex As Exception
                Console.WriteLine("Error: " & ex.TargetSite.Name & " Message :" & ex.Message)
            End Try
        End Sub
        ''' <summary>
        ''' Uses the same query-by-example scheme as the header's findBy. For example, Session_Id =
        ''' 5 with name and value left empty runs "... where  session_id = 5" and returns every
        ''' variable of session 5.
        ''' </summary>
        Public Shared Function findBy(Variable As CLS_SESSVARS_DET) As CLS_SESSVARS_DET()
            Dim _qwhere As String = String.Empty

            Dim Users() As CLS_SESSVARS_DET = Nothing
            Try
                If Not Variable Is Nothing Then
                    Dim defaultCLS As New CLS_SESSVARS_DET
                    If Variable.Session_Id <> defaultCLS.Session_Id Then
                        If _qwhere.Trim = String.Empty Then
                            _qwhere &= " session_id = " & Variable.Session_Id
                        Else
                            _qwhere &= " and session_id = " & Variable.Session_Id
                        End If
                    End If

                    ' A name made only of spaces trims to empty and adds no filter.
                    If Variable.Var_Name.Trim.ToUpper <> defaultCLS.Var_Name.Trim.ToUpper Then
                        If _qwhere.Trim = String.Empty Then
                            _qwhere &= " var_name = " & SqlQuote(Variable.Var_Name)
                        Else
                            _qwhere &= " AND var_name = " & SqlQuote(Variable.Var_Name)
                        End If
                    End If
                    ' The value is compared without trimming, so a value made only of spaces still
                    ' becomes a filter.
                    If Variable.Var_Value <> defaultCLS.Var_Value Then
                        If _qwhere.Trim = String.Empty Then
                            _qwhere &= " var_value = " & SqlQuote(Variable.Var_Value)
                        Else
                            _qwhere &= " and var_value = " & SqlQuote(Variable.Var_Value)
                        End If

                    End If

                    If _qwhere.Trim <> String.Empty Then _qwhere = " where " & _qwhere
                    Dim datosDT As DataTable = SqlHelper.ExecuteDatatable("Select * from bdg.dg_session_variables" & _qwhere, CONFIG.SystemConnectionString)
                    If Not datosDT Is Nothing Then
                        If datosDT.Rows.Count > 0 Then
                            ' Grows one slot per row in the same way as the header's findBy.
                            ReDim Users(-1)
                            For Each dr As DataRow In datosDT.Rows
                                ReDim Preserve Users(Users.Length)
                                ' The name is trimmed before the reload query, so a stored name
                                ' with trailing spaces is looked up by its trimmed form.
                                Users(Users.Length - 1) = New CLS_SESSVARS_DET(dr("session_id"), dr("var_name").ToString.Trim)
                            Next
                            Return Users
                        End If
                    End If

                Else
                    Console.WriteLine("No se envío una variable de sesión válida. ")
                End If
            Catch ex As Exception
                Console.WriteLine("Error: " & ex.TargetSite.Name & " Message :" & ex.Message)
            End Try

            ' Reached when nothing matches, when the probe is Nothing, or after a caught
            ' exception.
            Return Nothing
        End Function

        ''' <summary>
        ''' Deletes every variable of the given session in one statement and returns the number of
        ''' rows removed, or -1 on a caught exception. The header row in bdg.dg_session stays in
        ''' place.
        ''' </summary>
        Public Shared Function ClearVariables(SessionId As Integer) As Integer
            Try
                Return SqlHelper.ExecuteScalar("delete from bdg.dg_session_variables where session_id = " & SessionId & " SELECT @@ROWCOUNT", CONFIG.SystemConnectionString)
            Catch ex As Exception
                Console.WriteLine("Error: " & ex.TargetSite.Name & " Message :" & ex.Message)
                Return -1
            End Try
        End Function
    End Class

End Namespace
