' Stand-in for Microsoft SQL Server: writes the TDS tokens of a reply (LOGINACK, ENVCHANGE, INFO/ERROR,
' COLMETADATA/ROW, RETURNSTATUS/RETURNVALUE, DONE) and puts the engine's .NET values into wire types.
Imports System.Collections.Generic
Imports System.Data.SqlTypes
Imports System.Globalization
Imports System.IO
Imports System.Text

Namespace SqlServerStandIn

    ''' <summary>A column's or parameter's type as it goes on the wire.</summary>
    Friend Class TdsWireType
        Public TdsType As Byte
        ''' <summary>Bytes of the value (INTN, FLTN, ...) or the maximum bytes of a string/binary; -1 for MAX (PLP).</summary>
        Public MaxLen As Integer
        Public Precision As Byte
        Public Scale As Byte
        ''' <summary>
        ''' Sent as the fixed-length type (INT4, BIT, FLT8, ...) without length bytes: SqlClient expects that
        ''' for a column that is not nullable.
        ''' </summary>
        Public Fixed As Boolean

        ''' <summary>SQL_Latin1_General_CP1_CI_AS: LCID 0x0409, ignore case/kana/width, sort id 52 (code page 1252).</summary>
        Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

        Private Shared _ansi As Encoding

        ''' <summary>Code page 1252 of the collation above (Latin-1 when Mono lacks it).</summary>
        Public Shared ReadOnly Property AnsiEncoding As Encoding
            Get
                If _ansi Is Nothing Then
                    Try
                        _ansi = Encoding.GetEncoding(1252)
                    Catch ex As Exception
                        _ansi = Encoding.GetEncoding(28591)
                    End Try
                End If
                Return _ansi
            End Get
        End Property

        Public Shared Function IntTypeFor(length As Integer) As TsqlType
            Select Case length
                Case 1 : Return TsqlType.TinyInt
                Case 2 : Return TsqlType.SmallInt
                Case 8 : Return TsqlType.BigInt
                Case Else : Return TsqlType.Int
            End Select
        End Function

        ''' <summary>The fixed-length type code for this nullable one, or 0 where there is none.</summary>
        Public ReadOnly Property FixedType As Byte
            Get
                Select Case TdsType
                    Case &H26 : Return If(MaxLen = 1, CByte(&H30), If(MaxLen = 2, CByte(&H34), If(MaxLen = 4, CByte(&H38), CByte(&H7F))))
                    Case &H68 : Return &H32
                    Case &H6D : Return If(MaxLen = 4, CByte(&H3B), CByte(&H3E))
                    Case &H6E : Return If(MaxLen = 4, CByte(&H7A), CByte(&H3C))
                    Case &H6F : Return If(MaxLen = 4, CByte(&H3A), CByte(&H3D))
                End Select
                Return 0
            End Get
        End Property

        Public ReadOnly Property IsPlp As Boolean
            Get
                Return MaxLen < 0 AndAlso (TdsType = &HE7 OrElse TdsType = &HA7 OrElse TdsType = &HA5)
            End Get
        End Property

        ''' <summary>True for the types this writer can put on the wire.</summary>
        Public ReadOnly Property Writable As Boolean
            Get
                Select Case TdsType
                    Case &H26, &H68, &H6D, &H6A, &H6C, &H6E, &H6F, &H28, &H2A, &H24, &HE7, &HA7, &HA5
                        Return True
                End Select
                Return False
            End Get
        End Property

        Public Shared Function ForType(type As TsqlType, length As Integer, precision As Byte, scale As Byte) As TdsWireType
            Dim w As New TdsWireType
            Select Case type
                Case TsqlType.Int : w.TdsType = &H26 : w.MaxLen = 4
                Case TsqlType.BigInt : w.TdsType = &H26 : w.MaxLen = 8
                Case TsqlType.SmallInt : w.TdsType = &H26 : w.MaxLen = 2
                Case TsqlType.TinyInt : w.TdsType = &H26 : w.MaxLen = 1
                Case TsqlType.Bit : w.TdsType = &H68 : w.MaxLen = 1
                Case TsqlType.Decimal
                    w.TdsType = &H6A
                    w.MaxLen = 17
                    w.Precision = CByte(Math.Max(1, Math.Min(38, CInt(precision))))
                    w.Scale = Math.Min(scale, w.Precision)
                Case TsqlType.Float : w.TdsType = &H6D : w.MaxLen = 8
                Case TsqlType.Real : w.TdsType = &H6D : w.MaxLen = 4
                Case TsqlType.Money : w.TdsType = &H6E : w.MaxLen = 8
                Case TsqlType.DateTime : w.TdsType = &H6F : w.MaxLen = 8
                Case TsqlType.Date : w.TdsType = &H28 : w.MaxLen = 3
                Case TsqlType.DateTime2 : w.TdsType = &H2A : w.MaxLen = 8 : w.Scale = 7
                Case TsqlType.UniqueIdentifier : w.TdsType = &H24 : w.MaxLen = 16
                Case TsqlType.NVarChar, TsqlType.NText
                    w.TdsType = &HE7
                    w.MaxLen = If(type = TsqlType.NText OrElse length < 0 OrElse length > 4000, -1, Math.Max(1, length) * 2)
                Case TsqlType.VarChar, TsqlType.Text
                    w.TdsType = &HA7
                    w.MaxLen = If(type = TsqlType.Text OrElse length < 0 OrElse length > 8000, -1, Math.Max(1, length))
                Case Else ' VarBinary, Image
                    w.TdsType = &HA5
                    w.MaxLen = If(type = TsqlType.Image OrElse length < 0 OrElse length > 8000, -1, Math.Max(1, length))
            End Select
            Return w
        End Function

        ''' <summary>Widens the type so that <paramref name="value"/> fits: longer strings, more decimal digits.</summary>
        Public Sub Fit(value As Object)
            If TdsConvert.IsNull(value) Then Return
            Select Case TdsType
                Case &HE7, &HA7, &HA5
                    If MaxLen < 0 Then Return
                    Dim size = TdsConvert.ValueBytes(Me, value).Length
                    If size > MaxLen Then MaxLen = If(size > 8000, -1, size)
                Case &H6A, &H6C
                    Dim d = New SqlDecimal(TdsConvert.ToDecimal(value))
                    Dim needed = Math.Max(0, d.Precision - d.Scale) + Scale
                    If needed > Precision Then Precision = CByte(Math.Min(38, needed))
            End Select
        End Sub
    End Class

    ''' <summary>The conversions of the engine's .NET values into the values of a wire type.</summary>
    Friend Module TdsConvert
        Private ReadOnly Invariant As CultureInfo = CultureInfo.InvariantCulture
        Private ReadOnly DateFormats As String() = {
            "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd",
            "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm:ss.FFFFFFFK", "yyyy-MM-ddTHH:mm:ssK",
            "yyyyMMdd", "yyyyMMdd HH:mm:ss.FFFFFFF", "yyyyMMdd HH:mm:ss", "yyyyMMdd HH:mm"}

        Public Function IsNull(value As Object) As Boolean
            Return value Is Nothing OrElse TypeOf value Is DBNull
        End Function

        Public Function ToInt64(value As Object) As Long
            If TypeOf value Is Boolean Then Return If(CBool(value), 1L, 0L)
            If TypeOf value Is String OrElse TypeOf value Is Decimal Then Return CLng(Decimal.Truncate(ToDecimal(value)))
            If TypeOf value Is Double OrElse TypeOf value Is Single Then Return CLng(Math.Truncate(CDbl(value)))
            Return Convert.ToInt64(value, Invariant)
        End Function

        Public Function ToBoolean(value As Object) As Boolean
            If TypeOf value Is Boolean Then Return CBool(value)
            If TypeOf value Is String Then
                Dim s = CStr(value).Trim()
                If s.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return True
                If s.Equals("false", StringComparison.OrdinalIgnoreCase) OrElse s = "" Then Return False
            End If
            Return ToDouble(value) <> 0
        End Function

        Public Function ToDecimal(value As Object) As Decimal
            If TypeOf value Is String Then Return Decimal.Parse(CStr(value).Trim(), NumberStyles.Float, Invariant)
            If TypeOf value Is Boolean Then Return If(CBool(value), 1D, 0D)
            Return Convert.ToDecimal(value, Invariant)
        End Function

        Public Function ToDouble(value As Object) As Double
            If TypeOf value Is String Then Return Double.Parse(CStr(value).Trim(), NumberStyles.Float, Invariant)
            If TypeOf value Is Boolean Then Return If(CBool(value), 1.0, 0.0)
            Return Convert.ToDouble(value, Invariant)
        End Function

        Public Function ToDate(value As Object) As Date
            If TypeOf value Is Date Then Return CDate(value)
            If TypeOf value Is DateTimeOffset Then Return CType(value, DateTimeOffset).DateTime
            If TypeOf value Is String Then
                Dim s = CStr(value).Trim()
                Dim result As Date
                If Date.TryParseExact(s, DateFormats, Invariant, DateTimeStyles.AllowWhiteSpaces, result) Then Return result
                Return Date.Parse(s, Invariant, DateTimeStyles.AllowWhiteSpaces)
            End If
            ' a number is days since 1900-01-01, as SQL Server converts it
            Return New Date(1900, 1, 1).AddDays(ToDouble(value))
        End Function

        Public Function ToText(value As Object) As String
            If TypeOf value Is String Then Return CStr(value)
            If TypeOf value Is Date Then Return CDate(value).ToString("yyyy-MM-dd HH:mm:ss.fff", Invariant)
            If TypeOf value Is Boolean Then Return If(CBool(value), "1", "0")
            If TypeOf value Is Guid Then Return value.ToString().ToUpperInvariant()
            If TypeOf value Is Byte() Then Return Encoding.UTF8.GetString(CType(value, Byte()))
            If TypeOf value Is IFormattable Then Return CType(value, IFormattable).ToString(Nothing, Invariant)
            Return value.ToString()
        End Function

        Public Function ToBytes(value As Object) As Byte()
            If TypeOf value Is Byte() Then Return CType(value, Byte())
            If TypeOf value Is Guid Then Return CType(value, Guid).ToByteArray()
            Dim s = ToText(value)
            If s.StartsWith("0x", StringComparison.OrdinalIgnoreCase) AndAlso s.Length Mod 2 = 0 Then
                Try
                    Dim b((s.Length - 2) \ 2 - 1) As Byte
                    For i = 0 To b.Length - 1
                        b(i) = Byte.Parse(s.Substring(2 + i * 2, 2), NumberStyles.HexNumber, Invariant)
                    Next
                    Return b
                Catch ex As FormatException
                End Try
            End If
            Return Encoding.UTF8.GetBytes(s)
        End Function

        Public Function ToGuid(value As Object) As Guid
            If TypeOf value Is Guid Then Return CType(value, Guid)
            If TypeOf value Is Byte() AndAlso CType(value, Byte()).Length = 16 Then Return New Guid(CType(value, Byte()))
            Return New Guid(ToText(value).Trim())
        End Function

        ''' <summary>The bytes of a string or binary value in the wire type's encoding.</summary>
        Public Function ValueBytes(wire As TdsWireType, value As Object) As Byte()
            Select Case wire.TdsType
                Case &HE7 : Return Encoding.Unicode.GetBytes(ToText(value))
                Case &HA7 : Return TdsWireType.AnsiEncoding.GetBytes(ToText(value))
                Case Else : Return ToBytes(value)
            End Select
        End Function
    End Module

    ''' <summary>Builds the token stream of one reply in memory.</summary>
    Friend Class TdsWriter
        Public Const DoneMore As Integer = &H1
        Public Const DoneError As Integer = &H2
        Public Const DoneCount As Integer = &H10
        Public Const DoneAttention As Integer = &H20
        Public Const TokenDone As Byte = &HFD
        Public Const TokenDoneProc As Byte = &HFE
        Public Const TokenDoneInProc As Byte = &HFF
        ''' <summary>
        ''' Every INFO and ERROR token names this fixed server, where SQL Server sends its own
        ''' instance name.
        ''' </summary>
        Public Const ServerName As String = "STANDIN"

        Private ReadOnly _stream As New MemoryStream
        Private ReadOnly _w As New BinaryWriter(_stream, Encoding.Unicode)
        Private _lastDoneStatusAt As Long = -1
        Private _lastDoneEnd As Long = -1

        Public Property Length As Long
            Get
                Return _stream.Length
            End Get
            Set(value As Long)
                ' drops what a failed item began to write
                _stream.SetLength(value)
                _stream.Position = value
            End Set
        End Property

        Public Function ToArray() As Byte()
            Return _stream.ToArray()
        End Function

        Public Sub U8(value As Integer)
            _w.Write(CByte(value And &HFF))
        End Sub

        Public Sub U16(value As Integer)
            _w.Write(CUShort(value And &HFFFF))
        End Sub

        Public Sub I32(value As Integer)
            _w.Write(value)
        End Sub

        Public Sub I64(value As Long)
            _w.Write(value)
        End Sub

        Public Sub Raw(bytes As Byte())
            _w.Write(bytes)
        End Sub

        Public Sub BVarChar(s As String)
            If s Is Nothing Then s = ""
            If s.Length > 255 Then s = s.Substring(0, 255)
            U8(s.Length)
            Raw(Encoding.Unicode.GetBytes(s))
        End Sub

        Public Sub UsVarChar(s As String)
            If s Is Nothing Then s = ""
            If s.Length > 65535 Then s = s.Substring(0, 65535)
            U16(s.Length)
            Raw(Encoding.Unicode.GetBytes(s))
        End Sub

        Public Sub EnvChange(envType As Integer, newValue As String, oldValue As String)
            U8(&HE3)
            U16(3 + 2 * (newValue.Length + oldValue.Length))
            U8(envType)
            BVarChar(newValue)
            BVarChar(oldValue)
        End Sub

        Public Sub EnvChangeBytes(envType As Integer, newValue As Byte(), oldValue As Byte())
            U8(&HE3)
            U16(3 + newValue.Length + oldValue.Length)
            U8(envType)
            U8(newValue.Length)
            Raw(newValue)
            U8(oldValue.Length)
            Raw(oldValue)
        End Sub

        Public Sub LoginAck()
            Const progName As String = "Microsoft SQL Server"
            U8(&HAD)
            U16(1 + 4 + 1 + progName.Length * 2 + 4)
            U8(1) ' SQL_TSQL
            ' TDS 7.4 is always acknowledged, whatever version the client asked for in LOGIN7,
            ' whereas SQL Server acknowledges the version it agrees on with the client.
            Raw({&H74, &H0, &H0, &H4}) ' TDS 7.4
            BVarChar(progName)
            ' A fixed server version is reported here instead of the running build that SQL Server
            ' gives.
            Raw({11, 0, &HC, &H38}) ' 11.0.3128
        End Sub

        ''' <summary>An INFO (0xAB) or ERROR (0xAA) token.</summary>
        Public Sub Message(token As Byte, number As Integer, severity As Integer, text As String, procName As String)
            If text Is Nothing Then text = ""
            If text.Length > 65535 Then text = text.Substring(0, 65535)
            If procName Is Nothing Then procName = ""
            If procName.Length > 255 Then procName = procName.Substring(0, 255)
            U8(token)
            U16(4 + 1 + 1 + 2 + text.Length * 2 + 1 + ServerName.Length * 2 + 1 + procName.Length * 2 + 4)
            I32(number)
            ' The state is always 1, and the line number written below is always 1, where SQL
            ' Server reports the real state and the statement's line.
            U8(1) ' state
            U8(severity)
            UsVarChar(text)
            BVarChar(ServerName)
            BVarChar(procName)
            I32(1) ' line
        End Sub

        Public Sub Done(token As Byte, status As Integer, curCmd As Integer, count As Long)
            U8(token)
            _lastDoneStatusAt = _stream.Position
            U16(status)
            U16(curCmd)
            I64(count)
            _lastDoneEnd = _stream.Position
        End Sub

        ''' <summary>Ends the reply: the last DONE loses DONE_MORE, or a final DONE is added.</summary>
        Public Sub Finish()
            If _lastDoneEnd = _stream.Length AndAlso _lastDoneEnd > 0 Then
                Dim bytes = _stream.GetBuffer()
                bytes(CInt(_lastDoneStatusAt)) = CByte(bytes(CInt(_lastDoneStatusAt)) And Not DoneMore)
            Else
                Done(TokenDone, 0, 0, 0)
            End If
        End Sub

        Public Sub ResultSet(rs As ResultSet, doneToken As Byte)
            If rs.Columns.Count = 0 Then
                Done(doneToken, DoneMore, &HC1, 0)
                Return
            End If
            Dim wires As New List(Of TdsWireType)
            Dim nullable As New List(Of Boolean)
            For Each c In rs.Columns
                wires.Add(TdsWireType.ForType(c.Type, c.Length, c.Precision, c.Scale))
                nullable.Add(c.Nullable)
            Next
            For Each row In rs.Rows
                For i = 0 To wires.Count - 1
                    Dim v = If(row IsNot Nothing AndAlso i < row.Length, row(i), Nothing)
                    wires(i).Fit(v)
                    If TdsConvert.IsNull(v) Then nullable(i) = True
                Next
            Next
            For i = 0 To wires.Count - 1
                wires(i).Fixed = Not nullable(i) AndAlso wires(i).FixedType <> 0
            Next
            U8(&H81)
            U16(rs.Columns.Count)
            For i = 0 To wires.Count - 1
                Dim c = rs.Columns(i)
                I32(0) ' user type
                ' nullable; identity columns read-only, others "updatability unknown"
                U16(If(nullable(i), 1, 0) Or If(c.IsIdentity, &H10, &H8))
                TypeInfo(wires(i))
                BVarChar(If(c.Name, ""))
            Next
            ' TABNAME and COLINFO are sent whenever some column names a base table, while SQL
            ' Server sends these tokens only for browse-mode results, such as those SqlClient asks
            ' for when it wants key information.
            BrowseInfo(rs.Columns)
            For Each row In rs.Rows
                U8(&HD1)
                For i = 0 To wires.Count - 1
                    WriteValue(wires(i), If(row IsNot Nothing AndAlso i < row.Length, row(i), Nothing))
                Next
            Next
            Done(doneToken, DoneMore Or DoneCount, &HC1, rs.Rows.Count)
        End Sub

        ''' <summary>TABNAME and COLINFO: the base tables, and for each column its table, key flag and base name.</summary>
        Private Sub BrowseInfo(columns As List(Of ColumnInfo))
            Dim tables As New List(Of String)
            For Each c In columns
                If Not String.IsNullOrEmpty(c.BaseTable) AndAlso Not tables.Contains(c.BaseTable) Then tables.Add(c.BaseTable)
            Next
            If tables.Count = 0 Then Return
            Dim names As New List(Of String())
            Dim size = 0
            For Each t In tables
                Dim parts = t.Split("."c)
                For i = 0 To parts.Length - 1
                    parts(i) = parts(i).Trim().TrimStart("["c).TrimEnd("]"c)
                    size += 2 + parts(i).Length * 2
                Next
                size += 1
                names.Add(parts)
            Next
            U8(&HA4)
            U16(size)
            For Each parts In names
                U8(parts.Length)
                For Each part In parts
                    UsVarChar(part)
                Next
            Next
            size = 0
            For Each c In columns
                size += 3
                If Not String.IsNullOrEmpty(c.BaseColumn) Then size += 1 + c.BaseColumn.Length * 2
            Next
            U8(&HA5)
            U16(size)
            For i = 0 To columns.Count - 1
                Dim c = columns(i)
                Dim tableNumber = If(String.IsNullOrEmpty(c.BaseTable), 0, tables.IndexOf(c.BaseTable) + 1)
                U8(i + 1)
                U8(tableNumber)
                ' 0x04 expression, 0x08 key, 0x20 different name
                U8(If(tableNumber = 0, &H4, 0) Or If(c.IsKey, &H8, 0) Or If(String.IsNullOrEmpty(c.BaseColumn), 0, &H20))
                If Not String.IsNullOrEmpty(c.BaseColumn) Then BVarChar(c.BaseColumn)
            Next
        End Sub

        Public Sub ReturnStatus(status As Integer)
            U8(&H79)
            I32(status)
        End Sub

        Public Sub ReturnValue(ordinal As Integer, name As String, wire As TdsWireType, value As Object)
            wire.Fit(value)
            U8(&HAC)
            U16(ordinal)
            BVarChar(name)
            U8(1) ' output parameter
            I32(0) ' user type
            U16(1) ' nullable
            TypeInfo(wire)
            WriteValue(wire, value)
        End Sub

        Public Sub TypeInfo(wire As TdsWireType)
            If wire.Fixed Then
                U8(wire.FixedType)
                Return
            End If
            U8(wire.TdsType)
            Select Case wire.TdsType
                Case &H26, &H68, &H6D, &H6E, &H6F, &H24
                    U8(wire.MaxLen)
                Case &H6A, &H6C
                    U8(17)
                    U8(wire.Precision)
                    U8(wire.Scale)
                Case &H2A
                    ' A datetime2 column is always described with scale 7, and WriteValue always
                    ' sends 5 time bytes, ignoring wire.Scale. SQL Server sends the column's
                    ' declared scale and the matching byte count.
                    U8(7)
                Case &HE7, &HA7
                    U16(If(wire.IsPlp, &HFFFF, wire.MaxLen))
                    ' Every string column and parameter carries this one collation, where SQL
                    ' Server sends the collation of each column.
                    Raw(TdsWireType.Collation)
                Case &HA5
                    U16(If(wire.IsPlp, &HFFFF, wire.MaxLen))
            End Select
        End Sub

        Private Sub LengthByte(wire As TdsWireType)
            If Not wire.Fixed Then U8(wire.MaxLen)
        End Sub

        Public Sub WriteValue(wire As TdsWireType, value As Object)
            If TdsConvert.IsNull(value) Then
                If wire.IsPlp Then
                    I64(-1)
                ElseIf wire.TdsType = &HE7 OrElse wire.TdsType = &HA7 OrElse wire.TdsType = &HA5 Then
                    U16(&HFFFF)
                Else
                    U8(0)
                End If
                Return
            End If
            Select Case wire.TdsType
                Case &H26
                    Dim n = TdsConvert.ToInt64(value)
                    LengthByte(wire)
                    Select Case wire.MaxLen
                        Case 1 : _w.Write(CByte(n))
                        Case 2 : _w.Write(CShort(n))
                        Case 4 : _w.Write(CInt(n))
                        Case Else : _w.Write(n)
                    End Select
                Case &H68
                    LengthByte(wire)
                    U8(If(TdsConvert.ToBoolean(value), 1, 0))
                Case &H6D
                    LengthByte(wire)
                    If wire.MaxLen = 4 Then _w.Write(CSng(TdsConvert.ToDouble(value))) Else _w.Write(TdsConvert.ToDouble(value))
                Case &H6A, &H6C
                    Dim d = SqlDecimal.ConvertToPrecScale(New SqlDecimal(TdsConvert.ToDecimal(value)), wire.Precision, wire.Scale)
                    U8(17)
                    U8(If(d.IsPositive, 1, 0))
                    For Each part In d.Data
                        I32(part)
                    Next
                Case &H6E
                    Dim units = CLng(Decimal.Round(TdsConvert.ToDecimal(value) * 10000D))
                    LengthByte(wire)
                    If wire.MaxLen = 4 Then
                        I32(CInt(units))
                    Else
                        I32(CInt(units >> 32))
                        _w.Write(CUInt(units And &HFFFFFFFFL))
                    End If
                Case &H6F
                    Dim d = TdsConvert.ToDate(value)
                    ' A date before 1753-01-01 is silently raised to that day, where SQL Server
                    ' fails with an out-of-range error for datetime.
                    If d < New Date(1753, 1, 1) Then d = New Date(1753, 1, 1)
                    Dim days = CInt((d.Date - New Date(1900, 1, 1)).TotalDays)
                    LengthByte(wire)
                    If wire.MaxLen = 4 Then
                        U16(days)
                        U16(CInt(Math.Round(d.TimeOfDay.TotalMinutes)))
                    Else
                        Dim ticks = CLng(Math.Round(d.TimeOfDay.Ticks * 300.0 / 10000000.0))
                        If ticks >= 25920000 Then
                            days += 1
                            ticks -= 25920000
                        End If
                        I32(days)
                        I32(CInt(ticks))
                    End If
                Case &H28
                    Dim days = CInt((TdsConvert.ToDate(value).Date - Date.MinValue).TotalDays)
                    U8(3)
                    U8(days)
                    U8(days >> 8)
                    U8(days >> 16)
                Case &H2A ' datetime2(7): 100 ns units of the day in 5 bytes, then days since 0001-01-01 in 3
                    Dim d = TdsConvert.ToDate(value)
                    Dim ticks = d.TimeOfDay.Ticks
                    Dim days = CInt((d.Date - Date.MinValue).TotalDays)
                    U8(8)
                    For i = 0 To 4
                        U8(CInt((ticks >> (8 * i)) And &HFF))
                    Next
                    U8(days)
                    U8(days >> 8)
                    U8(days >> 16)
                Case &H24
                    U8(16)
                    Raw(TdsConvert.ToGuid(value).ToByteArray())
                Case Else ' &HE7, &HA7, &HA5
                    Dim bytes = TdsConvert.ValueBytes(wire, value)
                    If wire.IsPlp Then
                        I64(bytes.Length)
                        If bytes.Length > 0 Then
                            I32(bytes.Length)
                            Raw(bytes)
                        End If
                        I32(0)
                    Else
                        U16(bytes.Length)
                        Raw(bytes)
                    End If
            End Select
        End Sub
    End Class

End Namespace
