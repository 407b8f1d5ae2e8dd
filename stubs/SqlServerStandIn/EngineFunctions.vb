' Stand-in for Microsoft SQL Server: T-SQL built-in functions (+ on strings and numbers, dates,
' CONVERT styles, string functions) registered in SQLite as application-defined functions.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace SqlServerStandIn

    Friend Module EngineFunctions
        ''' <summary>The session running on this thread (for SET DATEFORMAT), and an error raised inside a function.</summary>
        <ThreadStatic> Friend Current As EngineSession
        <ThreadStatic> Friend PendingError As TsqlError
        Private registered As Boolean
        Private ReadOnly Ci As CultureInfo = CultureInfo.InvariantCulture

        Public Sub RegisterAll()
            SyncLock GetType(EngineFunctions)
                If registered Then Return
                For Each t In GetType(EngineFunctions).Assembly.GetTypes()
                    If t.IsSubclassOf(GetType(SqliteFunction)) AndAlso Not t.IsAbstract AndAlso t.GetCustomAttributes(GetType(SqliteFunctionAttribute), False).Length > 0 Then SqliteFunction.RegisterFunction(t)
                Next
                registered = True
            End SyncLock
        End Sub

        Private Function DateFmt() As String
            Return If(Current Is Nothing, "mdy", Current.DateFormat)
        End Function

        Private Function AsDate(v As Object) As DateTime?
            If NullOrDb(v) Then Return Nothing
            If TypeOf v Is String Then
                If IsCanon(CStr(v)) Then Return FromCanon(CStr(v))
                Dim d = ParseDate(CStr(v), DateFmt())
                If d Is Nothing Then Throw New TsqlError(241, "Conversion failed when converting date and/or time from character string.")
                Return d
            End If
            If TypeOf v Is Long OrElse TypeOf v Is Double Then Return New DateTime(1900, 1, 1).AddDays(CDbl(v))
            Throw New TsqlError(206, "Operand type clash: varbinary is incompatible with datetime")
        End Function

        Private Function Num(v As Object) As Object
            Dim r As Object = Nothing
            If TryNumber(v, r) Then Return r
            Throw New TsqlError(245, "Conversion failed when converting the varchar value '" & TextOf(v) & "' to data type int.")
        End Function

        Private Function Part(p As Object) As String
            Select Case TextOf(p).Trim().ToLowerInvariant()
                Case "year", "yy", "yyyy" : Return "year"
                Case "quarter", "qq", "q" : Return "quarter"
                Case "month", "mm", "m" : Return "month"
                Case "dayofyear", "dy", "y" : Return "dayofyear"
                Case "day", "dd", "d" : Return "day"
                Case "week", "wk", "ww" : Return "week"
                Case "weekday", "dw", "w" : Return "weekday"
                Case "hour", "hh" : Return "hour"
                Case "minute", "mi", "n" : Return "minute"
                Case "second", "ss", "s" : Return "second"
                Case "millisecond", "ms" : Return "millisecond"
            End Select
            Throw New TsqlError(155, "'" & TextOf(p) & "' is not a recognized datepart option.")
        End Function

        Private Function DatePartOf(p As String, d As DateTime) As Long
            Select Case p
                Case "year" : Return d.Year
                Case "quarter" : Return (d.Month - 1) \ 3 + 1
                Case "month" : Return d.Month
                Case "dayofyear" : Return d.DayOfYear
                Case "day" : Return d.Day
                Case "week" : Return (d.DayOfYear + CInt(New DateTime(d.Year, 1, 1).DayOfWeek) - 1) \ 7 + 1
                Case "weekday" : Return CInt(d.DayOfWeek) + 1
                Case "hour" : Return d.Hour
                Case "minute" : Return d.Minute
                Case "second" : Return d.Second
                Case Else : Return d.Millisecond
            End Select
        End Function

        Private Function DateDiff(p As String, a As DateTime, b As DateTime) As Long
            Select Case p
                Case "year" : Return b.Year - a.Year
                Case "quarter" : Return (b.Year - a.Year) * 4 + (b.Month - 1) \ 3 - (a.Month - 1) \ 3
                Case "month" : Return (b.Year - a.Year) * 12 + b.Month - a.Month
                Case "day", "dayofyear", "weekday" : Return CLng((b.Date - a.Date).TotalDays)
                Case "week" : Return CLng((b.Date.AddDays(-CInt(b.DayOfWeek)) - a.Date.AddDays(-CInt(a.DayOfWeek))).TotalDays) \ 7
                Case "hour" : Return CLng(Math.Floor((b - a.Date).TotalHours) - Math.Floor((a - a.Date).TotalHours))
                Case "minute" : Return CLng(Math.Floor((b - a.Date).TotalMinutes) - Math.Floor((a - a.Date).TotalMinutes))
                Case "second" : Return CLng(Math.Floor((b - a.Date).TotalSeconds) - Math.Floor((a - a.Date).TotalSeconds))
                Case Else : Return CLng((b - a).TotalMilliseconds)
            End Select
        End Function

        Private ReadOnly LikeCache As New Dictionary(Of String, Regex)

        ''' <summary>A LIKE pattern (%, _, [set], [^set], ESCAPE) as a case-insensitive regular expression.</summary>
        Private Function LikeRegex(pattern As String, Optional escape As String = Nothing) As Regex
            Dim sb As New StringBuilder("^")
            Dim i = 0
            While i < pattern.Length
                Dim c = pattern(i)
                If escape IsNot Nothing AndAlso escape.Length = 1 AndAlso c = escape(0) AndAlso i + 1 < pattern.Length Then
                    i += 1
                    sb.Append(Regex.Escape(pattern(i).ToString()))
                ElseIf c = "%"c Then
                    sb.Append(".*")
                ElseIf c = "_"c Then
                    sb.Append(".")
                ElseIf c = "["c AndAlso pattern.IndexOf("]"c, i + 1) > i Then
                    Dim j = pattern.IndexOf("]"c, i + 1)
                    Dim cls = pattern.Substring(i + 1, j - i - 1)
                    If cls.StartsWith("^") Then cls = "^" & Regex.Escape(cls.Substring(1)).Replace("\-", "-") Else cls = Regex.Escape(cls).Replace("\-", "-")
                    sb.Append("[" & cls & "]")
                    i = j
                Else
                    sb.Append(Regex.Escape(c.ToString()))
                End If
                i += 1
            End While
            Return New Regex(sb.Append("$").ToString(), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        End Function

        Private Function Add(a As Object, b As Object) As Object
            If NullOrDb(a) OrElse NullOrDb(b) Then Return DBNull.Value
            If TypeOf a Is Byte() AndAlso TypeOf b Is Byte() Then Return CType(a, Byte()).Concat(CType(b, Byte())).ToArray()
            Dim aStr = TypeOf a Is String, bStr = TypeOf b Is String
            If aStr AndAlso bStr Then Return CStr(a) & CStr(b)
            If aStr AndAlso IsCanon(CStr(a)) Then Return Canon(FromCanon(CStr(a)).AddDays(CDbl(Num(b))))
            If bStr AndAlso IsCanon(CStr(b)) Then Return Canon(FromCanon(CStr(b)).AddDays(CDbl(Num(a))))
            Dim x = Num(a), y = Num(b)
            If TypeOf x Is Long AndAlso TypeOf y Is Long Then
                Try
                    Return CLng(x) + CLng(y)
                Catch ex As OverflowException
                    ' A bigint sum that overflows comes back as a Double here (9223372036854775807
                    ' + 1 gives about 9.22E18), while SQL Server raises an arithmetic overflow
                    ' error instead.
                    Return CDbl(x) + CDbl(y)
                End Try
            End If
            Return CDbl(x) + CDbl(y)
        End Function

        Private Function Round(x As Object, n As Integer, trunc As Boolean) As Object
            Dim d = CDbl(Num(x))
            Dim f = Math.Pow(10, n)
            Dim r = If(trunc, Math.Truncate(d * f) / f, Math.Round(d * f, MidpointRounding.AwayFromZero) / f)
            If TypeOf Num(x) Is Long Then Return CLng(r)
            Return r
        End Function

        ''' <summary>SQL Server's error for a value that a column of type t can't hold: text in an integer column, text too long.</summary>
        Private Function FitsError(v As Object, t As TypeSpec) As TsqlError
            If NullOrDb(v) OrElse TypeOf v Is Byte() Then Return Nothing
            If t.IsString Then
                If TextOf(v).TrimEnd(" "c).Length > t.Length Then Return New TsqlError(8152, "String or binary data would be truncated.")
            ElseIf TypeOf v Is String AndAlso CStr(v).Trim() <> "" Then
                Return New TsqlError(245, "Conversion failed when converting the varchar value '" & CStr(v) & "' to data type " & t.Name & ".")
            End If
            Return Nothing
        End Function

        ''' <summary>Runs the function called name on SQLite's arguments (Long, Double, String, Byte(), DBNull).</summary>
        Friend Function Dispatch(name As String, a As Object()) As Object
            Dim s = Function(k As Integer) TextOf(a(k))
            Dim nul = Function() a.Any(Function(x) NullOrDb(x))
            Select Case name
                Case "tsql_add" : Return Add(a(0), a(1))
                Case "tsql_getdate" : Return Canon(AsDatetime(DateTime.Now))
                Case "tsql_getutcdate" : Return Canon(AsDatetime(DateTime.UtcNow))
                Case "tsql_newid" : Return Guid.NewGuid().ToString().ToUpperInvariant()
                Case "tsql_convert"
                    Dim t = TypeSpec.Parse(s(0))
                    Try
                        Return ConvertTo(a(1), t, CInt(If(NullOrDb(a(2)), -1L, a(2))), DateFmt())
                    Catch ex As TsqlError When CLng(a(3)) = 1
                        Return DBNull.Value
                    End Try
                Case "tsql_udf"
                    Dim m = Current.FindModule(s(0), "FN")
                    If m Is Nothing Then Throw New TsqlError(4121, "Cannot find the user-defined function 'dbo." & s(0) & "'.")
                    Return Current.CallScalarFunction(m, a.Skip(1).ToList())
                Case "tsql_fits"
                    Dim e = FitsError(a(0), TypeSpec.Parse(s(1)))
                    If e Is Nothing Then Return 1L
                    If PendingError Is Nothing Then PendingError = e
                    Return 0L
                Case "tsql_many_rows" : Throw New TsqlError(512, "Subquery returned more than 1 value. This is not permitted when the subquery follows =, !=, <, <= , >, >= or when the subquery is used as an expression.")
                Case "like"
                    If nul() Then Return DBNull.Value
                    Dim key = s(0) & If(a.Length > 2, ChrW(0) & s(2), "")
                    Dim rx As Regex = Nothing
                    SyncLock LikeCache
                        If Not LikeCache.TryGetValue(key, rx) Then
                            If LikeCache.Count > 1000 Then LikeCache.Clear()
                            rx = LikeRegex(s(0), If(a.Length > 2, s(2), Nothing))
                            LikeCache(key) = rx
                        End If
                    End SyncLock
                    Return If(rx.IsMatch(s(1)), 1L, 0L)
            End Select
            If nul() AndAlso name <> "tsql_concat" AndAlso name <> "tsql_concat_ws" AndAlso name <> "tsql_pi" AndAlso name <> "tsql_rand" Then Return DBNull.Value
            Select Case name
                Case "tsql_divisor"
                    If CDbl(Num(a(0))) = 0 Then Throw New TsqlError(8134, "Divide by zero error encountered.")
                    Return a(0)
                Case "tsql_len" : Return CLng(s(0).TrimEnd(" "c).Length)
                ' DATALENGTH counts characters for every string and gives 8 for any number here,
                ' whereas SQL Server counts 2 bytes per nvarchar character and gives 4 for an int,
                ' so DATALENGTH(N'ab') is 2 here and 4 there.
                Case "tsql_datalength" : Return CLng(If(TypeOf a(0) Is Byte(), CType(a(0), Byte()).Length, If(TypeOf a(0) Is String, s(0).Length, 8)))
                Case "tsql_left"
                    Dim n = CInt(Num(a(1)))
                    If n < 0 Then Throw New TsqlError(536, "Invalid length parameter passed to the left function.")
                    Return If(n >= s(0).Length, s(0), s(0).Substring(0, n))
                Case "tsql_right"
                    Dim n = CInt(Num(a(1)))
                    If n < 0 Then Throw New TsqlError(536, "Invalid length parameter passed to the right function.")
                    Return If(n >= s(0).Length, s(0), s(0).Substring(s(0).Length - n))
                Case "tsql_charindex"
                    Dim start = If(a.Length > 2, Math.Max(1, CInt(Num(a(2)))), 1)
                    If start > s(1).Length Then Return 0L
                    Return CLng(s(1).IndexOf(s(0), start - 1, StringComparison.OrdinalIgnoreCase) + 1)
                Case "replace"
                    If s(1) = "" Then Return s(0)
                    Return Regex.Replace(s(0), Regex.Escape(s(1)), s(2).Replace("$", "$$"), RegexOptions.IgnoreCase)
                Case "tsql_concat" : Return String.Concat(a.Select(Function(x) If(NullOrDb(x), "", TextOf(x))))
                Case "tsql_concat_ws" : Return String.Join(s(0), a.Skip(1).Where(Function(x) Not NullOrDb(x)).Select(Function(x) TextOf(x)))
                Case "tsql_isdate" : Return If(TypeOf a(0) Is String AndAlso (IsCanon(s(0)) OrElse (s(0).Trim() <> "" AndAlso ParseDate(s(0), DateFmt()) IsNot Nothing)), 1L, 0L)
                Case "tsql_isnumeric"
                    Dim r As Object = Nothing
                    Return If(TryNumber(a(0), r), 1L, 0L)
                ' A negative count yields an empty string here, while SQL Server's REPLICATE
                ' returns NULL for a negative count.
                Case "tsql_replicate" : Return String.Concat(Enumerable.Repeat(s(0), Math.Max(0, CInt(Num(a(1))))))
                ' A negative length yields an empty string here, while SQL Server's SPACE returns
                ' NULL for a negative length.
                Case "tsql_space" : Return New String(" "c, Math.Max(0, CInt(Num(a(0)))))
                Case "tsql_reverse" : Return New String(s(0).Reverse().ToArray())
                Case "tsql_str"
                    Dim len = If(a.Length > 1, CInt(Num(a(1))), 10), dec = If(a.Length > 2, CInt(Num(a(2))), 0)
                    Dim r = Math.Round(CDbl(Num(a(0))), dec, MidpointRounding.AwayFromZero).ToString("F" & dec, Ci)
                    Return If(r.Length > len, New String("*"c, len), r.PadLeft(len))
                Case "tsql_stuff"
                    Dim st = CInt(Num(a(1))) - 1, ln = CInt(Num(a(2)))
                    ' st is one less than the T-SQL start, so STUFF('abc', 4, 0, 'x') passes this
                    ' check and returns 'abcx' here, while SQL Server returns NULL once start
                    ' exceeds the string's length.
                    If st < 0 OrElse st > s(0).Length OrElse ln < 0 Then Return DBNull.Value
                    Return s(0).Substring(0, st) & s(3) & s(0).Substring(Math.Min(s(0).Length, st + ln))
                Case "tsql_patindex"
                    Dim p = s(0)
                    ' Leading and trailing % are stripped and the resulting regex is unanchored,
                    ' so the pattern is found anywhere: PATINDEX('b', 'abc') gives 2 here, while
                    ' SQL Server matches a pattern without % against the whole string and gives 0.
                    Dim m = LikeRegex(p.TrimStart("%"c).TrimEnd("%"c) & "%").ToString()
                    Dim rx As New Regex(m.Substring(1, m.Length - 4), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                    Dim mm = rx.Match(s(1))
                    Return If(mm.Success, CLng(mm.Index + 1), 0L)
                Case "tsql_quotename"
                    Dim qc = If(a.Length > 1, s(1), "[")
                    ' Any quote character is accepted and the input length is not limited here,
                    ' while SQL Server's QUOTENAME returns NULL for input over 128 characters or
                    ' for a quote character it does not support.
                    If qc = "[" OrElse qc = "]" Then Return "[" & s(0).Replace("]", "]]") & "]"
                    Return qc & s(0).Replace(qc, qc & qc) & qc
                Case "tsql_format"
                    Dim culture = If(a.Length > 2, New CultureInfo(s(2)), Ci)
                    If TypeOf a(0) Is String AndAlso IsCanon(s(0)) Then Return FromCanon(s(0)).ToString(s(1), culture)
                    Return CDbl(Num(a(0))).ToString(s(1), culture)
                Case "tsql_floor" : Return If(TypeOf Num(a(0)) Is Long, Num(a(0)), CObj(Math.Floor(CDbl(Num(a(0))))))
                Case "tsql_ceiling" : Return If(TypeOf Num(a(0)) Is Long, Num(a(0)), CObj(Math.Ceiling(CDbl(Num(a(0))))))
                ' The result is always a Double: POWER(2, 3) gives 8.0 here, while SQL Server
                ' returns the type of the first argument, an int 8.
                Case "tsql_power" : Return Math.Pow(CDbl(Num(a(0))), CDbl(Num(a(1))))
                ' A negative argument gives NaN here, while SQL Server raises an invalid floating
                ' point operation error.
                Case "tsql_sqrt" : Return Math.Sqrt(CDbl(Num(a(0))))
                Case "tsql_square" : Return CDbl(Num(a(0))) ^ 2
                Case "tsql_sign" : Return CLng(Math.Sign(CDbl(Num(a(0)))))
                ' LOG of zero or of a negative number gives -Infinity or NaN here, while SQL
                ' Server raises an invalid floating point operation error; the same holds for
                ' LOG10 below.
                Case "tsql_log" : Return If(a.Length > 1, Math.Log(CDbl(Num(a(0))), CDbl(Num(a(1)))), Math.Log(CDbl(Num(a(0)))))
                Case "tsql_log10" : Return Math.Log10(CDbl(Num(a(0))))
                Case "tsql_exp" : Return Math.Exp(CDbl(Num(a(0))))
                Case "tsql_pi" : Return Math.PI
                ' A seed argument is accepted but ignored, so RAND(5) is not repeatable here as it
                ' is in SQL Server.
                Case "tsql_rand" : Return New Random().NextDouble()
                Case "tsql_round" : Return Round(a(0), CInt(Num(a(1))), a.Length > 2 AndAlso CDbl(Num(a(2))) <> 0)
                Case "tsql_datefromparts" : Return Canon(New DateTime(CInt(Num(a(0))), CInt(Num(a(1))), CInt(Num(a(2)))))
                Case "tsql_eomonth"
                    Dim d = AsDate(a(0)).Value.AddMonths(If(a.Length > 1, CInt(Num(a(1))), 0))
                    Return Canon(New DateTime(d.Year, d.Month, DateTime.DaysInMonth(d.Year, d.Month)))
                Case "tsql_dateadd"
                    Dim d = AsDate(a(2)).Value
                    Dim n = CDbl(Num(a(1)))
                    Dim k = CInt(Math.Truncate(n))
                    Select Case Part(a(0))
                        Case "year" : d = d.AddYears(k)
                        Case "quarter" : d = d.AddMonths(3 * k)
                        Case "month" : d = d.AddMonths(k)
                        Case "week" : d = d.AddDays(7 * k)
                        Case "hour" : d = d.AddHours(k)
                        Case "minute" : d = d.AddMinutes(k)
                        Case "second" : d = d.AddSeconds(k)
                        Case "millisecond" : d = d.AddMilliseconds(k)
                        Case Else : d = d.AddDays(k)
                    End Select
                    Return Canon(d)
                Case "tsql_datediff" : Return DateDiff(Part(a(0)), AsDate(a(1)).Value, AsDate(a(2)).Value)
                Case "tsql_datepart" : Return DatePartOf(Part(a(0)), AsDate(a(1)).Value)
                Case "tsql_datename"
                    Dim d = AsDate(a(1)).Value
                    Select Case Part(a(0))
                        Case "month" : Return d.ToString("MMMM", Ci)
                        Case "weekday" : Return d.ToString("dddd", Ci)
                        Case Else : Return DatePartOf(Part(a(0)), d).ToString()
                    End Select
            End Select
            Throw New TsqlError(195, "'" & name & "' is not a recognized built-in function name.")
        End Function
    End Module

    ''' <summary>Base of the registered functions: runs Dispatch and keeps any error for the statement to raise.</summary>
    Public MustInherit Class TFunc
        Inherits SqliteFunction
        Private fname As String
        Public Overrides Function Invoke(args() As Object) As Object
            If fname Is Nothing Then fname = CType(Attribute.GetCustomAttribute(Me.GetType(), GetType(SqliteFunctionAttribute)), SqliteFunctionAttribute).Name
            Try
                Dim r = Dispatch(fname, args)
                If TypeOf r Is Integer Then Return CLng(r)
                Return r
            Catch ex As TsqlError
                If PendingError Is Nothing Then PendingError = ex
            Catch ex As Exception
                If PendingError Is Nothing Then PendingError = New TsqlError(50000, ex.Message)
            End Try
            Return DBNull.Value
        End Function
    End Class

    <SqliteFunction(Name:="tsql_add", Arguments:=2, FuncType:=FunctionType.Scalar)> Public Class F01 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_getdate", Arguments:=0, FuncType:=FunctionType.Scalar)> Public Class F02 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_getutcdate", Arguments:=0, FuncType:=FunctionType.Scalar)> Public Class F03 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_newid", Arguments:=0, FuncType:=FunctionType.Scalar)> Public Class F04 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_convert", Arguments:=4, FuncType:=FunctionType.Scalar)> Public Class F05 : Inherits TFunc : End Class
    <SqliteFunction(Name:="like", Arguments:=2, FuncType:=FunctionType.Scalar)> Public Class F06 : Inherits TFunc : End Class
    <SqliteFunction(Name:="like", Arguments:=3, FuncType:=FunctionType.Scalar)> Public Class F06b : Inherits TFunc : End Class

    ''' <summary>The default collation: case-insensitive and blind to trailing spaces, as SQL_Latin1_General_CP1_CI_AS.</summary>
    <SqliteFunction(Name:="TSQL", FuncType:=FunctionType.Collation)> Public Class TsqlCollation
        Inherits SqliteFunction
        Public Overrides Function Compare(param1 As String, param2 As String) As Integer
            Return String.Compare(If(param1, "").TrimEnd(" "c), If(param2, "").TrimEnd(" "c), Globalization.CultureInfo.InvariantCulture, Globalization.CompareOptions.IgnoreCase)
        End Function
    End Class
    <SqliteFunction(Name:="tsql_len", Arguments:=1, FuncType:=FunctionType.Scalar)> Public Class F07 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_datalength", Arguments:=1, FuncType:=FunctionType.Scalar)> Public Class F08 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_left", Arguments:=2, FuncType:=FunctionType.Scalar)> Public Class F09 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_right", Arguments:=2, FuncType:=FunctionType.Scalar)> Public Class F10 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_charindex", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class F11 : Inherits TFunc : End Class
    <SqliteFunction(Name:="replace", Arguments:=3, FuncType:=FunctionType.Scalar)> Public Class F12 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_concat", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class F13 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_concat_ws", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class F14 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_isdate", Arguments:=1, FuncType:=FunctionType.Scalar)> Public Class F15 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_isnumeric", Arguments:=1, FuncType:=FunctionType.Scalar)> Public Class F16 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_replicate", Arguments:=2, FuncType:=FunctionType.Scalar)> Public Class F17 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_space", Arguments:=1, FuncType:=FunctionType.Scalar)> Public Class F18 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_reverse", Arguments:=1, FuncType:=FunctionType.Scalar)> Public Class F19 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_str", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class F20 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_stuff", Arguments:=4, FuncType:=FunctionType.Scalar)> Public Class F21 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_patindex", Arguments:=2, FuncType:=FunctionType.Scalar)> Public Class F22 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_quotename", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class F23 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_format", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class F24 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_floor", Arguments:=1, FuncType:=FunctionType.Scalar)> Public Class F25 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_ceiling", Arguments:=1, FuncType:=FunctionType.Scalar)> Public Class F26 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_power", Arguments:=2, FuncType:=FunctionType.Scalar)> Public Class F27 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_sqrt", Arguments:=1, FuncType:=FunctionType.Scalar)> Public Class F28 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_square", Arguments:=1, FuncType:=FunctionType.Scalar)> Public Class F29 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_sign", Arguments:=1, FuncType:=FunctionType.Scalar)> Public Class F30 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_log", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class F31 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_log10", Arguments:=1, FuncType:=FunctionType.Scalar)> Public Class F32 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_exp", Arguments:=1, FuncType:=FunctionType.Scalar)> Public Class F33 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_pi", Arguments:=0, FuncType:=FunctionType.Scalar)> Public Class F34 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_rand", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class F35 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_round", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class F36 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_datefromparts", Arguments:=3, FuncType:=FunctionType.Scalar)> Public Class F37 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_eomonth", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class F38 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_dateadd", Arguments:=3, FuncType:=FunctionType.Scalar)> Public Class F39 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_datediff", Arguments:=3, FuncType:=FunctionType.Scalar)> Public Class F40 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_datepart", Arguments:=2, FuncType:=FunctionType.Scalar)> Public Class F41 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_datename", Arguments:=2, FuncType:=FunctionType.Scalar)> Public Class F42 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_udf", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class F43 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_fits", Arguments:=2, FuncType:=FunctionType.Scalar)> Public Class F44 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_many_rows", Arguments:=0, FuncType:=FunctionType.Scalar)> Public Class F45 : Inherits TFunc : End Class
    <SqliteFunction(Name:="tsql_divisor", Arguments:=1, FuncType:=FunctionType.Scalar)> Public Class F46 : Inherits TFunc : End Class

End Namespace
