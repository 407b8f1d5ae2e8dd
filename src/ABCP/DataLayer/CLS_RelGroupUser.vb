' Maps rows of the ABCP_RELGROUPUSER table to CLS_RelGroupUserInfo objects and back by building
' SQL text with values embedded in it. Reads go through SqlHelper or SQLDisconectedSchema into a
' DataTable, and every row is turned into an object by GetEntityObject(DataRow), which both the
' lookup by Id and FindBy share. Writes are split in two steps: GetInsertScript or GetUpdateScript
' builds the statement text, and Insert or Update runs it against the connection string held by
' the instance. Every public method catches any exception, writes its message to the console and
' throws a new Exception whose message is prefixed with the class and method name.
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.MINETRA.CoreFoundation.ABCP.EntityObjects
Imports System.Text

Namespace ABCP.DataLayer
Public Class CLS_RelGroupUser
    ''' <summary>
    ''' Stays empty unless a constructor or the property sets it, so queries run with an empty
    ''' connection string if CONFIG was Nothing at construction.
    ''' </summary>
    Private _ConnectionString As String = String.Empty

    Public Sub New()
        ' CONFIG is only read once here; later changes to it do not reach this instance, but the
        ' ConnectionString property can still replace the value.
        If Not CONFIG Is Nothing Then
            _ConnectionString = CONFIG.PassConnectionString
        End If
    End Sub

    Public Sub New(ByVal ConnectionString As String)
        _ConnectionString = ConnectionString
    End Sub

    ''' <summary>
    ''' Each query reads the value at the moment of the call, so changing it redirects later calls
    ''' without a new instance.
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            Return _ConnectionString
        End Get
        Set(ByVal Value As String)
            _ConnectionString = Value
        End Set
    End Property

    Public Function GetEntityObject(ByVal Id As Integer) As CLS_RelGroupUserInfo
        Try
            ' Id is an Integer, so it is written into the text unquoted and cannot break the
            ' statement; no matching row makes the method return Nothing instead of throwing.
            Dim Row As DataTable = SqlHelper.ExecuteDatatable(String.Format("select * from ABCP_RELGROUPUSER where ID = {0}", Id), _ConnectionString)
            Dim RelGroupUser As CLS_RelGroupUserInfo = Nothing
            If Not Row Is Nothing AndAlso Row.Rows.Count > 0 Then
                ' Only the first row is mapped; ID is expected to be unique, so any further rows
                ' are ignored.
                RelGroupUser = GetEntityObject(Row.Rows.Item(0))
            End If
            Return RelGroupUser
        Catch ex As Exception
            Console.WriteLine(String.Format("Clase - Componente: CLS_RelGroupUser.GetEntityObject.Error: {0}", ex.Message))
            ' The new exception carries only the prefixed message text, not the original exception
            ' object or its type.
            Throw New Exception(String.Format("Clase - Componente: CLS_RelGroupUser.GetEntityObject.Error: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' A Nothing row throws "Invalid Parameter", which the method's own Catch wraps, so the caller
    ''' sees "Clase - Componente: CLS_RelGroupUser.GetEntityObject.Error: Invalid Parameter".
    ''' </summary>
    Public Function GetEntityObject(ByVal Row As DataRow) As CLS_RelGroupUserInfo
        Try
            If Not Row Is Nothing Then
                Dim ResultObject = New CLS_RelGroupUserInfo()

                With ResultObject
                    ' Columns holding DBNull are skipped, leaving the property at whatever a new
                    ' CLS_RelGroupUserInfo starts with; the assignments from Object rely on
                    ' implicit conversion, which needs Option Strict to be off.
                    If Not IsDBNull(Row.Item("CREATEDATE")) Then .CreateDate = Row.Item("CREATEDATE")
                    If Not IsDBNull(Row.Item("CREATEUSER")) Then .CreateUser = Row.Item("CREATEUSER")
                    If Not IsDBNull(Row.Item("GROUPID")) Then .GroupId = Row.Item("GROUPID")
                    If Not IsDBNull(Row.Item("ID")) Then .Id = Row.Item("ID")
                    ' STATUS is stored as a number and cast straight to the eStatus enum, so any
                    ' stored number becomes an enum value even if no member has that value.
                    If Not IsDBNull(Row.Item("STATUS")) Then .Status = CType(Row.Item("STATUS"), CLS_RelGroupUserInfo.eStatus)
                    If Not IsDBNull(Row.Item("USERID")) Then .UserId = Row.Item("USERID")
                End With

                Dim RelGroupUser As CLS_RelGroupUserInfo = Nothing
                RelGroupUser = ResultObject
                Return RelGroupUser
            Else
                Throw New Exception("Invalid Parameter")
            End If
        Catch ex As Exception
            Console.WriteLine(String.Format("Clase - Componente: CLS_RelGroupUser.GetEntityObject.Error: {0}", ex.Message))
            Throw New Exception(String.Format("Clase - Componente: CLS_RelGroupUser.GetEntityObject.Error: {0}", ex.Message))
        End Try
    End Function

    Public Function GetInsertScript(ByVal RelGroupUser As CLS_RelGroupUserInfo) As String
        Try
            If Not RelGroupUser Is Nothing Then
                Dim InsertString As StringBuilder = New StringBuilder()
                ' ID is left out of the column list, so the database supplies it; Insert reads it
                ' back afterwards.
                InsertString.Append(String.Format("INSERT INTO ABCP_RELGROUPUSER ({0}, {1}, {2}, ", "CREATEDATE", "CREATEUSER", "GROUPID"))
                InsertString.Append(String.Format("{0}, {1}) ", "STATUS", "USERID"))
                ' CreateDate is written as year, month and day digits with no separators, then the
                ' time; single quotes in CreateUser are doubled, so a'b is stored as a''b.
                InsertString.Append(String.Format("VALUES ('{0}', '{1}', '{2}', ", Format(RelGroupUser.CreateDate, "yyyyMMdd HH:mm:ss"), Replace(RelGroupUser.CreateUser, "'", "''"), RelGroupUser.GroupId))
                ' In this overload Status and UserId are written unquoted, and Status goes in as
                ' its integer value.
                InsertString.Append(String.Format("{0}, {1}) ", CInt(RelGroupUser.Status), RelGroupUser.UserId))
                Return InsertString.ToString()
            Else
                Throw New Exception("Invalid Parameter")
            End If
        Catch ex As Exception
            Console.WriteLine(String.Format("Clase - Componente: CLS_RelGroupUser.GetInsertScript.Error: {0}", ex.Message))
            Throw New Exception(String.Format("Clase - Componente: CLS_RelGroupUser.GetInsertScript.Error: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Unlike the other methods there is no Nothing check here; a Nothing argument fails on the
    ''' first property read and comes back wrapped with this method's prefix.
    ''' </summary>
    Public Function GetUpdateScript(ByVal RelGroupUser As CLS_RelGroupUserInfo) As String
        Try
            Dim UpdateString As StringBuilder = New StringBuilder()
            ' Every column except ID is overwritten, including CREATEDATE and CREATEUSER, so the
            ' object should come from a loaded record to keep those values.
            UpdateString.Append(String.Format("UPDATE ABCP_RELGROUPUSER SET {0} = '{1}'", "CREATEDATE", Format(RelGroupUser.CreateDate, "yyyyMMdd HH:mm:ss")))
            UpdateString.Append(String.Format(", {0} = '{1}'", "CREATEUSER", Replace(RelGroupUser.CreateUser, "'", "''")))
            UpdateString.Append(String.Format(", {0} = '{1}'", "GROUPID", RelGroupUser.GroupId))
            UpdateString.Append(String.Format(", {0} = '{1}'", "STATUS", CInt(RelGroupUser.Status)))
            UpdateString.Append(String.Format(", {0} = '{1}'", "USERID", RelGroupUser.UserId))
            ' The row is chosen only by ID; an object whose Id was never set targets whatever row
            ' has the type's default Id value.
            UpdateString.Append(String.Format(" WHERE (({0} = '{1}'))", "ID", RelGroupUser.Id))
            Return UpdateString.ToString()
        Catch ex As Exception
            Console.WriteLine(String.Format("Clase - Componente: CLS_RelGroupUser.GetUpdateScript.Error: {0}", ex.Message))
            Throw New Exception(String.Format("Clase - Componente: CLS_RelGroupUser.GetUpdateScript.Error: {0}", ex.Message))
        End Try
    End Function

    Public Function Insert(ByVal RelGroupUser As CLS_RelGroupUserInfo) As Integer
        Try
            If Not RelGroupUser Is Nothing Then
                ' Appending SELECT SCOPE_IDENTITY() in the same batch returns the identity
                ' generated by this INSERT, which is converted to Integer and returned as the new
                ' ID.
                Dim Result As Integer = SqlHelper.ExecuteScalar((String.Format("{0}; SELECT SCOPE_IDENTITY()", GetInsertScript(RelGroupUser))), ConnectionString)
                Return Result
            Else
                Throw New Exception("Invalid Parameter")
            End If
        Catch ex As Exception
            Console.WriteLine(String.Format("Clase - Componente: CLS_RelGroupUser.Insert.Error: {0}", ex.Message))
            Throw New Exception(String.Format("Clase - Componente: CLS_RelGroupUser.Insert.Error: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Same as the single-argument Insert, but it also fills the MODEL_LICENCE column from License.
    ''' </summary>
    Public Function Insert(ByVal RelGroupUser As CLS_RelGroupUserInfo, ByVal License As String) As Integer
        Try
            If Not RelGroupUser Is Nothing Then
                Dim Result As Integer = SqlHelper.ExecuteScalar((String.Format("{0}; SELECT SCOPE_IDENTITY()", GetInsertScript(RelGroupUser, License))), ConnectionString)
                Return Result
            Else
                Throw New Exception("Invalid Parameter")
            End If
        Catch ex As Exception
            Console.WriteLine(String.Format("Clase - Componente: CLS_RelGroupUser.Insert.Error: {0}", ex.Message))
            Throw New Exception(String.Format("Clase - Componente: CLS_RelGroupUser.Insert.Error: {0}", ex.Message))
        End Try
    End Function

    Public Function GetInsertScript(ByVal RelGroupUser As CLS_RelGroupUserInfo, ByVal License As String) As String
        Try
            If Not RelGroupUser Is Nothing Then
                Dim InsertString As StringBuilder = New StringBuilder()
                InsertString.Append(String.Format("INSERT INTO ABCP_RELGROUPUSER ({0}, {1}, {2}, ", "CREATEDATE", "CREATEUSER", "GROUPID"))
                ' MODEL_LICENCE is added as the sixth column, matching the third value appended
                ' below.
                InsertString.Append(String.Format("{0}, {1}, MODEL_LICENCE) ", "STATUS", "USERID"))
                InsertString.Append(String.Format("VALUES ('{0}', '{1}', '{2}', ", Format(RelGroupUser.CreateDate, "yyyyMMdd HH:mm:ss"), Replace(RelGroupUser.CreateUser, "'", "''"), RelGroupUser.GroupId))
                ' Here Status and UserId are quoted, unlike the other insert overload, and single
                ' quotes in License are doubled the same way as in CreateUser.
                InsertString.Append(String.Format("'{0}', '{1}', '{2}')", CInt(RelGroupUser.Status), RelGroupUser.UserId, Replace(License, "'", "''")))
                Return InsertString.ToString()
            Else
                Throw New Exception("Invalid Parameter")
            End If
        Catch ex As Exception
            Console.WriteLine(String.Format("Clase - Componente: CLS_RelGroupUser.GetInsertScript.Error: {0}", ex.Message))
            Throw New Exception(String.Format("Clase - Componente: CLS_RelGroupUser.GetInsertScript.Error: {0}", ex.Message))
        End Try
    End Function

    Public Function Update(ByVal RelGroupUser As CLS_RelGroupUserInfo) As Integer
        Try
            If Not RelGroupUser Is Nothing Then
                ' The UPDATE text is run through ExecuteScalar, so the returned Integer is
                ' whatever that call yields converted to Integer, not a count read by this code.
                Dim Result As Integer = SqlHelper.ExecuteScalar((String.Format("{0}", GetUpdateScript(RelGroupUser))), ConnectionString)
                Return Result
            Else
                Throw New Exception("Invalid Parameter")
            End If
        Catch ex As Exception
            Console.WriteLine(String.Format("Clase - Componente: CLS_RelGroupUser.Update.Error: {0}", ex.Message))
            Throw New Exception(String.Format("Clase - Componente: CLS_RelGroupUser.Update.Error: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Query by example: each searchable property that differs from a freshly constructed
    ''' CLS_RelGroupUserInfo becomes an equality test, and the tests are joined with " and ". With
    ''' GroupId 5 and UserId 9 set and the rest left at defaults, the condition is GROUPID = '5' and
    ''' USERID = '9'. CreateDate is never used as a filter.
    ''' </summary>
    Public Function FindBy(ByVal RelGroupUser As CLS_RelGroupUserInfo) As List(Of CLS_RelGroupUserInfo)
        Try
            If Not RelGroupUser Is Nothing Then
                Dim where As StringBuilder
                Dim objRelGroupUserInfo As CLS_RelGroupUserInfo = New CLS_RelGroupUserInfo()
                where = New StringBuilder()
                With RelGroupUser
                    If .CreateUser <> objRelGroupUserInfo.CreateUser Then
                        ' The builder is empty only before the first condition, so " and " is
                        ' placed between conditions and never in front of the first one.
                        If where.ToString().Trim() <> String.Empty Then
                            where.Append(" and ")
                        End If
                        where.Append(String.Format("{0} = '{1}'", "CREATEUSER", Replace(.CreateUser, "'", "''")))
                    End If

                    If .GroupId <> objRelGroupUserInfo.GroupId Then
                        If where.ToString().Trim() <> String.Empty Then
                            where.Append(" and ")
                        End If
                        where.Append(String.Format("{0} = '{1}'", "GROUPID", .GroupId))
                    End If

                    If .Id <> objRelGroupUserInfo.Id Then
                        If where.ToString().Trim() <> String.Empty Then
                            where.Append(" and ")
                        End If
                        where.Append(String.Format("{0} = '{1}'", "ID", .Id))
                    End If

                    ' A Status equal to the enum's default value cannot be searched for, because
                    ' it is indistinguishable from "not set"; the same holds for the other
                    ' properties at their default values.
                    If .Status <> objRelGroupUserInfo.Status Then
                        If where.ToString().Trim() <> String.Empty Then
                            where.Append(" and ")
                        End If
                        where.Append(String.Format("{0} = '{1}'", "STATUS", CInt(.Status)))
                    End If

                    If .UserId <> objRelGroupUserInfo.UserId Then
                        If where.ToString().Trim() <> String.Empty Then
                            where.Append(" and ")
                        End If
                        where.Append(String.Format("{0} = '{1}'", "USERID", .UserId))
                    End If
                End With
                ' Reads go through SQLDisconectedSchema here rather than SqlHelper, but with the
                ' same connection string.
                Dim ListResult As DataTable = SQLDisconectedSchema.ExecuteDatatable(String.Format("select * from ABCP_RELGROUPUSER where {0}", where.ToString), ConnectionString)
                If Not ListResult Is Nothing AndAlso ListResult.Rows.Count > 0 Then
                    Dim ResultList As New List(Of CLS_RelGroupUserInfo)
                    For Each Row As DataRow In ListResult.Rows
                        ResultList.Add(GetEntityObject(Row))
                    Next
                    ' FindBy is assigned only when rows were found, so no match returns Nothing
                    ' rather than an empty list.
                    FindBy = ResultList
                End If
            Else
                Throw New Exception("Invalid Parameter")
            End If
        Catch ex As Exception
            Console.WriteLine(String.Format("Clase - Componente: CLS_RelGroupUser.FindBy.Error: {0}", ex.Message))
            Throw New Exception(String.Format("Clase - Componente: CLS_RelGroupUser.FindBy.Error: {0}", ex.Message))
        End Try
    End Function
End Class

End Namespace
