' Loads, saves and deletes rows of the conf_variables2 table through plain SQL text sent to two
' data helpers, each on the system connection string. Each instance mirrors one row: the Id
' constructor fills the properties through Search, while Insert, Update and Delete write them
' back. FindBy builds a filter from whichever properties of a sample instance differ from a fresh
' instance, then loads every matching row with the Id constructor. Errors are written to the
' console and then raised again to the caller.
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.PROCNASA.Funciones

Namespace eBOOK.DataLayer
    Public Class CLS_Conf_Variablesx
        ''' <summary>
        ''' Insert and Update pass each string property through this delegate, while the integer
        ''' fields are joined into the SQL text as plain numbers.
        ''' </summary>
        Private Shared ReadOnly sqlEscape As Func(Of Object, String) = AddressOf SqlQuote ' bare sqlEscape in this class gives a quoted literal

        ''' <summary>
        ''' Leaves every string empty and every integer 0. FindBy relies on this default state as
        ''' its "no filter" baseline, and callers can fill it before calling Insert.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Loads the row at once, so an Id of 0 or less throws, and an Id with no matching row
        ''' leaves the default values in place.
        ''' </summary>
        Public Sub New(Id As Integer)
            Search(Id)
        End Sub

        Public Property Id() As Integer

        Public Property Variable() As String = String.Empty

        Public Property Descripcion() As String = String.Empty

        Public Property Tipo_Dato() As String = String.Empty

        Public Property TablaDato() As String = String.Empty

        Public Property Campo() As String = String.Empty

        Public Property Comparativo() As String = String.Empty

        Public Property DefValue() As String = String.Empty

        Public Property Id_Conf() As Integer
        Public Property HelpId() As Integer

        Public Property EnvironmentVariable() As Integer

        ''' <summary>
        ''' Fills every property from the first row whose id matches; any failure is logged and
        ''' raised again.
        ''' </summary>
        Private Sub Search(Id As Integer)
            Try
                If Id > 0 Then
                    Dim dt As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(
                    "select * from conf_variables2 where id = " & Id, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                    ' A null table or an empty result is not an error, so the instance silently
                    ' keeps its defaults, including Id = 0.
                    If dt IsNot Nothing Then
                        If dt.Rows.Count > 0 Then
                            Dim dr As DataRow
                            dr = dt.Rows(0)
                            ' String columns are trimmed without a null check, because DBNull
                            ' converts to an empty string. The integer columns below are guarded
                            ' with IsDBNull, so a null leaves that property at 0.
                            Campo = dr("Campo").ToString.Trim
                            Comparativo = dr("Comparativo").ToString.Trim.Trim
                            DefValue = dr("DefValue").ToString.Trim
                            Descripcion = dr("Descripcion").ToString.Trim
                            If Not IsDBNull(dr("Id")) Then
                                Me.Id = dr("Id")
                            End If
                            If Not IsDBNull(dr("Id_Conf")) Then
                                Me.Id_Conf = dr("Id_Conf")
                            End If
                            If Not IsDBNull(dr("HelpId")) Then
                                Me.HelpId = dr("HelpId")
                            End If
                            Me.TablaDato = dr("TablaDato").ToString.Trim
                            Me.Tipo_Dato = dr("Tipo_Dato").ToString.Trim
                            Me.Variable = dr("Variable").ToString.Trim
                            If Not IsDBNull(dr("EnvironmentVariable")) Then
                                Me.EnvironmentVariable = dr("EnvironmentVariable")
                            End If
                        End If
                    End If
                Else
                    ' Thrown inside the Try, so it also passes through the console log in the
                    ' Catch before reaching the caller.
                    Throw New Exception("No key was passed for Conf_Variables search")
                End If

            Catch ex As Exception
                Console.WriteLine("Error: " & ex.Message)
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' The ten values carry no Id and follow a fixed order (Variable, Descripcion, Tipo_Dato,
        ''' TablaDato, Campo, Comparativo, DefValue, Id_Conf, HelpId, EnvironmentVariable). Changing
        ''' this order or the table's columns breaks the statement. The value returned is whatever
        ''' the scalar helper yields for this text.
        ''' </summary>
        Public Function Insert() As Integer
            Try
                Return LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteScalar(
                "insert into conf_variables2 values (" & sqlEscape(Variable) & "," & sqlEscape(Descripcion) & "," &
                sqlEscape(Tipo_Dato) & "," & sqlEscape(TablaDato) & "," & sqlEscape(Campo) & "," & sqlEscape(Comparativo) &
                "," & sqlEscape(DefValue) & "," & Id_Conf & "," & HelpId & "," & Me.EnvironmentVariable & ")",
                LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

            Catch ex As Exception
                Console.WriteLine("Error Inserting tbl_Conf_Variables: " & ex.Message)
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Overwrites all ten columns of the row matching the current Id with the property values.
        ''' With Id still 0 the where clause targets id = 0.
        ''' </summary>
        Public Function Update() As Integer
            Try
                Return LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteScalar(
                "update conf_variables2 Set variable = " & sqlEscape(Variable) & ", descripcion = " & sqlEscape(Descripcion) &
                ", tipo_dato = " & sqlEscape(Me.Tipo_Dato) & ", tabladato = " & sqlEscape(Me.TablaDato) &
                ", campo = " & sqlEscape(Campo) & ", comparativo = " & sqlEscape(Comparativo) & ", defvalue = " & sqlEscape(DefValue) &
                ", id_conf = " & Me.Id_Conf & ", helpid = " & Me.HelpId & ", environmentvariable = " & Me.EnvironmentVariable &
                "  where id = " & Id & "", LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            Catch ex As Exception
                Console.WriteLine("Error Updating Conf_Variables: " & ex.Message)
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' For Id = 12 this gives "delete from conf_variables2 where id = 12;" (id is the table's
        ''' identity, which SQL Server does not let an update set to null). The trailing semicolon
        ''' lets the text be joined with other scripts.
        ''' </summary>
        Public Function GetDeleteScript() As String
            Dim result As String
            Try
                result = "delete from conf_variables2 where id = " & Me.Id & ";"
                Return result
            Catch ex As Exception
                Dim msg As String = "Error getting delete script for table conf_variables. " & ex.Message
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function

        ''' <summary>
        ''' Purpose: Method to delete ConfVariables item
        ''' </summary>
        Public Function Delete() As Integer
            Try
                ' " SELECT @@ROWCOUNT" is appended after the semicolon-ended delete, so the scalar
                ' returned is the number of rows removed, for example 1 for an existing id and 0
                ' when none matched. Errors are rewrapped with only their message.
                Return LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteScalar(GetDeleteScript & " SELECT @@ROWCOUNT", LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            Catch ex As Exception
                Dim msg As String = "Error Deleting Conf_Variables: " & ex.Message
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function

        ''' <summary>
        ''' Query by example: only properties that differ from a default instance become conditions.
        ''' As a result, a value of 0 or an empty string can never be searched for. A null argument
        ''' throws, and the exception is logged and raised again.
        ''' </summary>
        Public Shared Function FindBy(ByVal Variable As CLS_Conf_Variablesx) As List(Of CLS_Conf_Variablesx)
            Dim result As List(Of CLS_Conf_Variablesx) = Nothing
            Dim sql As String = String.Empty
            ' Fresh instance whose empty strings and zero integers serve as the baseline for each
            ' comparison below. Both With blocks are bypassed, because every member is named in
            ' full.
            Dim Filter As New CLS_Conf_Variablesx
            Try
                If Not Variable Is Nothing Then
                    With Filter
                        With Variable
                            'Campo 
                            If Filter.Campo.Trim.ToUpper <> Variable.Campo.Trim.ToUpper Then
                                If sql.Trim = String.Empty Then
                                    ' Single quotes are doubled to keep the literal closed, and
                                    ' the value goes to LIKE. Any % or _ the caller includes
                                    ' therefore acts as a wildcard, while a value without them
                                    ' behaves as an exact match.
                                    sql = sql + " campo like '" & Variable.Campo.Trim.Replace("'", "''") & "'"
                                Else
                                    sql = sql + " and campo like '" & Variable.Campo.Trim.Replace("'", "''") & "'"
                                End If
                            End If
                            'Comparativo 
                            If Filter.Comparativo.Trim.ToUpper <> Variable.Comparativo.Trim.ToUpper Then
                                ' Each condition checks whether sql is still blank, so only the
                                ' first one omits the leading "and".
                                If sql.Trim = String.Empty Then
                                    sql = sql + " comparativo like '" & Variable.Comparativo.Trim.Replace("'", "''") & "'"
                                Else
                                    sql = sql + " and comparativo like '" & Variable.Comparativo.Trim.Replace("'", "''") & "'"
                                End If
                            End If
                            'DefValue 
                            If Filter.DefValue.Trim.ToUpper <> Variable.DefValue.Trim.ToUpper Then
                                If sql.Trim = String.Empty Then
                                    sql = sql + " defvalue like '" & Variable.DefValue.Trim.Replace("'", "''") & "'"
                                Else
                                    sql = sql + " and defvalue like '" & Variable.DefValue.Trim.Replace("'", "''") & "'"
                                End If
                            End If
                            'descripcion 
                            If Filter.Descripcion.Trim.ToUpper <> Variable.Descripcion.Trim.ToUpper Then
                                If sql.Trim = String.Empty Then
                                    sql = sql + " descripcion like '" & Variable.Descripcion.Trim.Replace("'", "''") & "'"
                                Else
                                    sql = sql + " and descripcion like '" & Variable.Descripcion.Trim.Replace("'", "''") & "'"
                                End If
                            End If
                            'helpid 
                            If Filter.HelpId <> Variable.HelpId Then
                                If sql.Trim = String.Empty Then
                                    sql = sql + " helpid = " & Variable.HelpId
                                Else
                                    sql = sql + " and helpid = " & Variable.HelpId
                                End If
                            End If
                            'Id 
                            If Filter.Id <> Variable.Id Then
                                If sql.Trim = String.Empty Then
                                    sql = sql + " id = " & Variable.Id
                                Else
                                    sql = sql + " and id = " & Variable.Id
                                End If
                            End If
                            'Id_Conf 
                            If Filter.Id_Conf <> Variable.Id_Conf Then
                                If sql.Trim = String.Empty Then
                                    sql = sql + " id_conf = " & Variable.Id_Conf
                                Else
                                    sql = sql + " and id_conf = " & Variable.Id_Conf
                                End If
                            End If
                            'TablaDato 
                            If Filter.TablaDato.Trim.ToUpper <> Variable.TablaDato.Trim.ToUpper Then
                                If sql.Trim = String.Empty Then
                                    sql = sql + " tabladato like '" & Variable.TablaDato.Trim.Replace("'", "''") & "'"
                                Else
                                    sql = sql + " and tabladato like '" & Variable.TablaDato.Trim.Replace("'", "''") & "'"
                                End If
                            End If
                            'Tipo_Dato 
                            If Filter.Tipo_Dato.Trim.ToUpper <> Variable.Tipo_Dato.Trim.ToUpper Then
                                If sql.Trim = String.Empty Then
                                    sql = sql + " tipo_dato like '" & Variable.Tipo_Dato.Trim.Replace("'", "''") & "'"
                                Else
                                    sql = sql + " and tipo_dato like '" & Variable.Tipo_Dato.Trim.Replace("'", "''") & "'"
                                End If
                            End If
                            'Variable 
                            If Filter.Variable.Trim.ToUpper <> Variable.Variable.Trim.ToUpper Then
                                If sql.Trim = String.Empty Then
                                    sql = sql + " variable like '" & Variable.Variable.Trim.Replace("'", "''") & "'"
                                Else
                                    sql = sql + " and variable like '" & Variable.Variable.Trim.Replace("'", "''") & "'"
                                End If
                            End If
                        End With
                        'Execute 
                        If sql.Trim <> String.Empty Then
                            sql = " where " & sql
                        End If
                        ' Only ids are selected here. Each full row is then read again by the
                        ' constructor, so N matches cost N + 1 queries.
                        Dim dt As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(
                        "select id from conf_variables2" & sql, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                        If Not dt Is Nothing Then
                            If dt.Rows.Count > 0 Then
                                Dim resultList As New List(Of CLS_Conf_Variablesx)
                                For Each row As DataRow In dt.Rows()
                                    If Not IsDBNull(row("Id")) Then
                                        ' Each id goes through New(Id), which calls Search, so a
                                        ' row deleted between the two queries gives an instance
                                        ' with default values rather than an error.
                                        resultList.Add(New CLS_Conf_Variablesx(row("Id")))
                                    End If
                                Next
                                ' The list is assigned only when at least one row came back, so
                                ' callers must handle Nothing instead of an empty list.
                                result = resultList
                            End If
                        End If
                    End With
                Else
                    Throw New Exception("No filter was passed. FindBy method cannot run.")
                End If
            Catch ex As Exception
                Console.WriteLine("Error in FindBy conf_variables2: " & ex.Message)
                Throw ex
            End Try
            ' Returns Nothing for no matches, otherwise the instances in the order the select
            ' returned their ids.
            Return result
        End Function


    End Class
End Namespace
