' Stand-in for Microsoft SQL Server: reads the client's TDS requests (LOGIN7 fields, ALL_HEADERS,
' RPC calls with their typed parameter values) from the bytes of one request message.
Imports System.Collections.Generic
Imports System.Data.SqlTypes
Imports System.Globalization
Imports System.Text

Namespace SqlServerStandIn

    ''' <summary>One call of an RPC request: a procedure by name, or a system procedure by id (10 = sp_executesql).</summary>
    Friend Class TdsRpcCall
        Public ProcName As String
        Public ProcId As Integer
        Public ReadOnly Parameters As New List(Of ParamValue)
        ''' <summary>The wire type each parameter came with, used again for its output value.</summary>
        Public ReadOnly WireTypes As New List(Of TdsWireType)
    End Class

    Friend Class TdsReader
        Private ReadOnly _data As Byte()
        Public Position As Integer

        Public Sub New(data As Byte(), Optional position As Integer = 0)
            _data = data
            Me.Position = position
        End Sub

        Public ReadOnly Property AtEnd As Boolean
            Get
                Return Position >= _data.Length
            End Get
        End Property

        Public Function U8() As Byte
            Dim b = _data(Position)
            Position += 1
            Return b
        End Function

        Public Function U16() As Integer
            Dim v = CInt(_data(Position)) Or (CInt(_data(Position + 1)) << 8)
            Position += 2
            Return v
        End Function

        Public Function I32() As Integer
            Dim v = BitConverter.ToInt32(_data, Position)
            Position += 4
            Return v
        End Function

        Public Function U32() As Long
            Dim v = BitConverter.ToUInt32(_data, Position)
            Position += 4
            Return v
        End Function

        Public Function I64() As Long
            Dim v = BitConverter.ToInt64(_data, Position)
            Position += 8
            Return v
        End Function

        Public Function Bytes(count As Integer) As Byte()
            Dim b(count - 1) As Byte
            Buffer.BlockCopy(_data, Position, b, 0, count)
            Position += count
            Return b
        End Function

        Public Function Ucs2(chars As Integer) As String
            Dim s = Encoding.Unicode.GetString(_data, Position, chars * 2)
            Position += chars * 2
            Return s
        End Function

        Public Function BVarChar() As String
            Return Ucs2(U8())
        End Function

        ''' <summary>The rest of the message as UCS-2 text (the SQL of a batch).</summary>
        Public Function RestAsText() As String
            Dim s = Encoding.Unicode.GetString(_data, Position, _data.Length - Position)
            Position = _data.Length
            Return s
        End Function

        ''' <summary>Skips ALL_HEADERS (transaction descriptor etc.) at the start of a batch, RPC or transaction request.</summary>
        Public Sub SkipAllHeaders()
            If _data.Length - Position < 4 Then Return
            Dim total = BitConverter.ToInt32(_data, Position)
            If total >= 4 AndAlso Position + total <= _data.Length Then Position += total
        End Sub

        ''' <summary>A UCS-2 field of LOGIN7 given by the offset/length pair at <paramref name="pairAt"/>.</summary>
        Public Function LoginField(pairAt As Integer) As String
            Dim offset = CInt(_data(pairAt)) Or (CInt(_data(pairAt + 1)) << 8)
            Dim chars = CInt(_data(pairAt + 2)) Or (CInt(_data(pairAt + 3)) << 8)
            If chars = 0 OrElse offset + chars * 2 > _data.Length Then Return ""
            Return Encoding.Unicode.GetString(_data, offset, chars * 2)
        End Function

        ''' <summary>All calls of an RPC request (several when the client batches them).</summary>
        Public Function ReadRpcCalls() As List(Of TdsRpcCall)
            Dim calls As New List(Of TdsRpcCall)
            SkipAllHeaders()
            Do While Not AtEnd
                Dim rpcCall As New TdsRpcCall
                Dim nameLength = U16()
                If nameLength = &HFFFF Then
                    rpcCall.ProcId = U16()
                Else
                    rpcCall.ProcName = Ucs2(nameLength)
                End If
                ' The option flags are read and dropped here, so flags such as no-metadata and
                ' recompile have no effect, whereas SQL Server honours them for each call.
                U16() ' option flags
                Do While Not AtEnd
                    Dim b = _data(Position)
                    If b = &HFF OrElse b = &H80 OrElse b = &HFE Then
                        ' batch flag: the next call follows
                        Position += 1
                        Exit Do
                    End If
                    Dim wire As TdsWireType = Nothing
                    rpcCall.Parameters.Add(ReadParameter(wire))
                    rpcCall.WireTypes.Add(wire)
                Loop
                calls.Add(rpcCall)
            Loop
            Return calls
        End Function

        Private Function ReadParameter(ByRef wire As TdsWireType) As ParamValue
            Dim p As New ParamValue With {.Name = BVarChar()}
            p.IsOutput = (U8() And 1) <> 0
            Dim tdsType = U8()
            wire = New TdsWireType With {.TdsType = tdsType}
            Dim length As Integer
            Select Case tdsType
                Case &H26 ' INTN
                    wire.MaxLen = U8()
                    p.Type = TdsWireType.IntTypeFor(wire.MaxLen)
                    length = U8()
                    p.Value = If(length = 0, Nothing, ReadInteger(length))
                Case &H30, &H34, &H38, &H7F ' INT1, INT2, INT4, INT8
                    length = If(tdsType = &H30, 1, If(tdsType = &H34, 2, If(tdsType = &H38, 4, 8)))
                    wire.TdsType = &H26
                    wire.MaxLen = length
                    p.Type = TdsWireType.IntTypeFor(length)
                    p.Value = ReadInteger(length)
                Case &H68 ' BITN
                    wire.MaxLen = U8()
                    p.Type = TsqlType.Bit
                    length = U8()
                    p.Value = If(length = 0, Nothing, CObj(U8() <> 0))
                Case &H32 ' BIT
                    wire.TdsType = &H68
                    wire.MaxLen = 1
                    p.Type = TsqlType.Bit
                    p.Value = U8() <> 0
                Case &H6D ' FLTN
                    wire.MaxLen = U8()
                    p.Type = If(wire.MaxLen = 4, TsqlType.Real, TsqlType.Float)
                    length = U8()
                    p.Value = If(length = 0, Nothing, ReadFloat(length))
                Case &H3B, &H3E ' FLT4, FLT8
                    length = If(tdsType = &H3B, 4, 8)
                    wire.TdsType = &H6D
                    wire.MaxLen = length
                    p.Type = If(length = 4, TsqlType.Real, TsqlType.Float)
                    p.Value = ReadFloat(length)
                Case &H6A, &H6C ' DECIMALN, NUMERICN
                    wire.MaxLen = U8()
                    wire.Precision = U8()
                    wire.Scale = U8()
                    p.Type = TsqlType.Decimal
                    length = U8()
                    If length > 0 Then
                        Dim positive = U8() = 1
                        Dim bits(3) As Integer
                        For i = 0 To ((length - 1) \ 4) - 1
                            bits(i) = I32()
                        Next
                        p.Value = New SqlDecimal(wire.Precision, wire.Scale, positive, bits).Value
                    End If
                Case &H6E, &H3C, &H7A ' MONEYN, MONEY, MONEY4
                    If tdsType = &H6E Then
                        wire.MaxLen = U8()
                        length = U8()
                    Else
                        length = If(tdsType = &H3C, 8, 4)
                        wire.TdsType = &H6E
                        wire.MaxLen = length
                    End If
                    p.Type = TsqlType.Money
                    If length = 4 Then
                        p.Value = I32() / 10000D
                    ElseIf length = 8 Then
                        Dim high As Long = I32()
                        p.Value = ((high << 32) Or U32()) / 10000D
                    End If
                Case &H6F, &H3D, &H3A ' DATETIMN, DATETIME, DATETIM4
                    If tdsType = &H6F Then
                        wire.MaxLen = U8()
                        length = U8()
                    Else
                        length = If(tdsType = &H3D, 8, 4)
                        wire.TdsType = &H6F
                        wire.MaxLen = length
                    End If
                    p.Type = TsqlType.DateTime
                    If length = 4 Then
                        p.Value = New Date(1900, 1, 1).AddDays(U16()).AddMinutes(U16())
                    ElseIf length = 8 Then
                        Dim days = I32()
                        ' 1/300 s ticks, rounded to milliseconds as SqlDateTime does
                        p.Value = New Date(1900, 1, 1).AddDays(days).AddMilliseconds(Math.Floor(U32() / 0.3 + 0.5))
                    End If
                Case &H28 ' DATEN
                    p.Type = TsqlType.Date
                    length = U8()
                    If length = 3 Then p.Value = ReadDate()
                Case &H29, &H2A, &H2B ' TIMEN, DATETIME2N, DATETIMEOFFSETN
                    Dim scale = U8()
                    length = U8()
                    ' A time parameter becomes text here, and a datetimeoffset one becomes a plain
                    ' DateTime whose offset is lost. SQL Server keeps both as their own time and
                    ' datetimeoffset types.
                    p.Type = If(tdsType = &H29, TsqlType.NVarChar, TsqlType.DateTime)
                    If length > 0 Then
                        Dim timeLength = length - If(tdsType = &H29, 0, 3) - If(tdsType = &H2B, 2, 0)
                        Dim units As Long = 0
                        For i = 0 To timeLength - 1
                            units = units Or (CLng(U8()) << (8 * i))
                        Next
                        Dim time = TimeSpan.FromTicks(units * CLng(Math.Pow(10, 7 - scale)))
                        If tdsType = &H29 Then
                            p.Value = time.ToString("hh\:mm\:ss\.fffffff", CultureInfo.InvariantCulture)
                        Else
                            Dim value = ReadDate().Add(time)
                            If tdsType = &H2B Then
                                ' stored as UTC plus the offset in minutes: give the clock time the client sent
                                value = value.AddMinutes(BitConverter.ToInt16(_data, Position))
                                Position += 2
                            End If
                            p.Value = value
                        End If
                    End If
                Case &H24 ' GUIDTYPE
                    wire.MaxLen = U8()
                    p.Type = TsqlType.UniqueIdentifier
                    length = U8()
                    If length = 16 Then p.Value = New Guid(Bytes(16))
                Case &HE7, &HEF, &HA7, &HAF ' NVARCHAR, NCHAR, BIGVARCHAR, BIGCHAR
                    Dim unicode = tdsType = &HE7 OrElse tdsType = &HEF
                    wire.TdsType = If(unicode, CByte(&HE7), CByte(&HA7))
                    length = U16()
                    wire.MaxLen = If(length = &HFFFF, -1, length)
                    ' The parameter's collation is skipped, so non-Unicode text is always decoded
                    ' with the code page 1252 encoding of AnsiEncoding. SQL Server decodes it by
                    ' the collation the client sent.
                    Bytes(5) ' collation
                    p.Type = If(unicode, TsqlType.NVarChar, TsqlType.VarChar)
                    Dim raw = If(length = &HFFFF, ReadPlp(), ReadUShortBytes())
                    If raw IsNot Nothing Then p.Value = If(unicode, Encoding.Unicode, TdsWireType.AnsiEncoding).GetString(raw)
                Case &HA5, &HAD ' BIGVARBINARY, BIGBINARY
                    wire.TdsType = &HA5
                    length = U16()
                    wire.MaxLen = If(length = &HFFFF, -1, length)
                    p.Type = TsqlType.VarBinary
                    p.Value = If(length = &HFFFF, ReadPlp(), ReadUShortBytes())
                Case &H63, &H23, &H22 ' NTEXT, TEXT, IMAGE
                    I32() ' max length
                    If tdsType <> &H22 Then Bytes(5) ' collation
                    p.Type = If(tdsType = &H63, TsqlType.NText, If(tdsType = &H23, TsqlType.Text, TsqlType.Image))
                    wire.TdsType = If(tdsType = &H22, CByte(&HA5), If(tdsType = &H63, CByte(&HE7), CByte(&HA7)))
                    wire.MaxLen = -1
                    length = I32()
                    If length >= 0 Then
                        Dim raw = Bytes(length)
                        p.Value = If(tdsType = &H22, CObj(raw), If(tdsType = &H63, Encoding.Unicode, TdsWireType.AnsiEncoding).GetString(raw))
                    End If
                Case &HF1 ' XML
                    ' XML schema information is read and discarded, and the value reaches the
                    ' engine as plain nvarchar text. SQL Server keeps such a parameter typed as
                    ' xml.
                    If U8() = 1 Then
                        BVarChar()
                        BVarChar()
                        Ucs2(U16())
                    End If
                    wire.TdsType = &HE7
                    wire.MaxLen = -1
                    p.Type = TsqlType.NVarChar
                    Dim raw = ReadPlp()
                    If raw IsNot Nothing Then p.Value = Encoding.Unicode.GetString(raw).TrimStart(ChrW(&HFEFF))
                Case Else
                    Throw New NotSupportedException(String.Format("The stand-in does not accept parameters of TDS type 0x{0:X2} ({1}).", tdsType, p.Name))
            End Select
            Return p
        End Function

        Private Function ReadInteger(length As Integer) As Object
            Select Case length
                Case 1 : Return CInt(U8())
                Case 2
                    Dim v = BitConverter.ToInt16(_data, Position)
                    Position += 2
                    Return CInt(v)
                Case 4 : Return I32()
                Case Else : Return I64()
            End Select
        End Function

        Private Function ReadFloat(length As Integer) As Double
            If length = 4 Then
                Dim f = BitConverter.ToSingle(_data, Position)
                Position += 4
                Return Double.Parse(f.ToString("R", CultureInfo.InvariantCulture), CultureInfo.InvariantCulture)
            End If
            Dim d = BitConverter.ToDouble(_data, Position)
            Position += 8
            Return d
        End Function

        Private Function ReadDate() As Date
            Dim days = CInt(U8()) Or (CInt(U8()) << 8) Or (CInt(U8()) << 16)
            Return Date.MinValue.AddDays(days)
        End Function

        Private Function ReadUShortBytes() As Byte()
            Dim length = U16()
            If length = &HFFFF Then Return Nothing
            Return Bytes(length)
        End Function

        ''' <summary>A partially length-prefixed value (MAX types): total length, then chunks up to a zero-length one.</summary>
        Private Function ReadPlp() As Byte()
            Dim total = I64()
            If total = -1 Then Return Nothing
            Dim result As New IO.MemoryStream
            Do
                Dim chunk = I32()
                If chunk = 0 Then Exit Do
                result.Write(_data, Position, chunk)
                Position += chunk
            Loop
            Return result.ToArray()
        End Function
    End Class

End Namespace
