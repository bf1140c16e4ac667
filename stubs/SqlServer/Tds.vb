' TDS 7.4 for the SQL Server stand-in: packets in and out, the type descriptions (TYPE_INFO) and
' values of parameters and columns, and the response tokens. See Program.vb for what the stand-in is.
Imports System.IO
Imports System.Numerics
Imports System.Text

''' <summary>One client message: the type and status of its first packet and the joined payloads.</summary>
Public Class TdsMessage
    Public PacketType As Byte
    Public Status As Byte
    Public Data As Byte()

    ''' <summary>Reads packets up to the one with the end-of-message bit (0x01); Nothing when the client has gone.</summary>
    Public Shared Function Read(s As Stream) As TdsMessage
        Dim msg As TdsMessage = Nothing
        Dim body As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadFully(s, header, 8) Then Return Nothing
            Dim length As Integer = header(2) * 256 + header(3)
            If length < 8 Then Return Nothing
            If msg Is Nothing Then msg = New TdsMessage With {.PacketType = header(0), .Status = header(1)}
            Dim payload(length - 9) As Byte
            If Not ReadFully(s, payload, length - 8) Then Return Nothing
            body.Write(payload, 0, payload.Length)
        Loop While (header(1) And 1) = 0
        msg.Data = body.ToArray()
        Return msg
    End Function

    Private Shared Function ReadFully(s As Stream, buf As Byte(), count As Integer) As Boolean
        Dim got = 0
        While got < count
            Dim n = s.Read(buf, got, count - got)
            If n <= 0 Then Return False
            got += n
        End While
        Return True
    End Function
End Class

''' <summary>Little-endian writing helpers over any byte destination.</summary>
Public MustInherit Class Sink
    Protected MustOverride Sub Put(b As Byte(), offset As Integer, count As Integer)

    Public Sub Bytes(b As Byte())
        Put(b, 0, b.Length)
    End Sub
    Public Sub U8(v As Integer)
        Put({CByte(v And &HFF)}, 0, 1)
    End Sub
    Public Sub U16(v As Integer)
        Put({CByte(v And &HFF), CByte((v >> 8) And &HFF)}, 0, 2)
    End Sub
    Public Sub I32(v As Integer)
        Bytes(BitConverter.GetBytes(v))
    End Sub
    Public Sub I64(v As Long)
        Bytes(BitConverter.GetBytes(v))
    End Sub
    ''' <summary>B_VARCHAR: length in characters (one byte), then UCS-2.</summary>
    Public Sub BVarchar(s As String)
        s = If(s, "")
        If s.Length > 255 Then s = s.Substring(0, 255)
        U8(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
    ''' <summary>US_VARCHAR: length in characters (two bytes), then UCS-2.</summary>
    Public Sub UsVarchar(s As String)
        s = If(s, "")
        If s.Length > 32767 Then s = s.Substring(0, 32767)
        U16(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
    ''' <summary>A PLP body: total length, one chunk, terminator.</summary>
    Public Sub Plp(b As Byte())
        I64(b.Length)
        If b.Length > 0 Then I32(b.Length) : Bytes(b)
        I32(0)
    End Sub
End Class

''' <summary>Collects bytes, for tokens that start with their own length.</summary>
Public Class ByteBuf
    Inherits Sink
    Public ReadOnly Buf As New MemoryStream()
    Protected Overrides Sub Put(b As Byte(), offset As Integer, count As Integer)
        Buf.Write(b, offset, count)
    End Sub
End Class

''' <summary>Writes one response message as packets of the negotiated size (type 0x04, last one with EOM).</summary>
Public Class TdsWriter
    Inherits Sink
    Private ReadOnly _stream As Stream
    Private _buf As New MemoryStream()
    Private _packetId As Integer = 1
    Public PacketSize As Integer = 4096

    Public Sub New(s As Stream)
        _stream = s
    End Sub

    Protected Overrides Sub Put(b As Byte(), offset As Integer, count As Integer)
        _buf.Write(b, offset, count)
        If _buf.Length > PacketSize - 8 Then
            Dim data = _buf.ToArray()
            Dim pos = 0
            While data.Length - pos > PacketSize - 8
                SendPacket(data, pos, PacketSize - 8, 0)
                pos += PacketSize - 8
            End While
            _buf = New MemoryStream()
            _buf.Write(data, pos, data.Length - pos)
        End If
    End Sub

    ''' <summary>Sends what is left as the last packet of the message.</summary>
    Public Sub EndMessage()
        Dim data = _buf.ToArray()
        SendPacket(data, 0, data.Length, 1)
        _buf = New MemoryStream()
        _packetId = 1
        _stream.Flush()
    End Sub

    Private Sub SendPacket(data As Byte(), offset As Integer, count As Integer, status As Integer)
        Dim length = count + 8
        ' Bytes 4 and 5 of the header are always zero in this stub, while SQL Server puts the
        ' session's SPID there.
        Dim header As Byte() = {4, CByte(status), CByte(length >> 8), CByte(length And &HFF), 0, 0, CByte(_packetId And &HFF), 0}
        _packetId += 1
        _stream.Write(header, 0, 8)
        _stream.Write(data, offset, count)
    End Sub
End Class

''' <summary>A TYPE_INFO: the type byte and what follows it (length, precision and scale, collation).</summary>
Public Class TypeInfo
    Public Const INTN As Byte = &H26, BITN As Byte = &H68, FLTN As Byte = &H6D, MONEYN As Byte = &H6E
    Public Const DATETIMN As Byte = &H6F, GUIDTYPE As Byte = &H24, DECIMALN As Byte = &H6A, NUMERICN As Byte = &H6C
    Public Const DATEN As Byte = &H28, TIMEN As Byte = &H29, DATETIME2N As Byte = &H2A, DATETIMEOFFSETN As Byte = &H2B
    Public Const NVARCHAR As Byte = &HE7, NCHAR As Byte = &HEF, BIGVARCHR As Byte = &HA7, BIGCHAR As Byte = &HAF
    Public Const BIGVARBIN As Byte = &HA5, BIGBINARY As Byte = &HAD, NTEXT As Byte = &H63, TEXT As Byte = &H23
    Public Const IMAGE As Byte = &H22, XML As Byte = &HF1

    ''' <summary>SQL_Latin1_General_CP1_CI_AS.</summary>
    Public Shared ReadOnly DefaultCollation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Public Id As Byte
    Public Size As Integer
    Public Precision As Byte
    Public Scale As Byte
    Public Collation As Byte() = DefaultCollation

    Public ReadOnly Property IsPlp As Boolean
        Get
            Return Id = XML OrElse (Size = &HFFFF AndAlso
                (Id = NVARCHAR OrElse Id = NCHAR OrElse Id = BIGVARCHR OrElse Id = BIGCHAR OrElse Id = BIGVARBIN OrElse Id = BIGBINARY))
        End Get
    End Property

    Public Shared Function Make(id As Byte, Optional size As Integer = 0, Optional precision As Integer = 0, Optional scale As Integer = 0) As TypeInfo
        Return New TypeInfo With {.Id = id, .Size = size, .Precision = CByte(precision), .Scale = CByte(scale)}
    End Function

    ''' <summary>Fixed-length types (no length byte) and their sizes.</summary>
    Private Shared Function FixedSize(id As Byte) As Integer
        Select Case id
            Case &H1F : Return 0                      ' NULL
            Case &H30, &H32 : Return 1                ' tinyint, bit
            Case &H34 : Return 2                      ' smallint
            Case &H38, &H3B, &H3A, &H7A : Return 4    ' int, real, smalldatetime, smallmoney
            Case &H7F, &H3E, &H3D, &H3C : Return 8    ' bigint, float, datetime, money
        End Select
        Return -1
    End Function

    Public Shared Function Read(br As BinaryReader) As TypeInfo
        Dim t As New TypeInfo With {.Id = br.ReadByte()}
        Select Case t.Id
            Case INTN, BITN, FLTN, MONEYN, DATETIMN, GUIDTYPE
                t.Size = br.ReadByte()
            Case DECIMALN, NUMERICN, &H37, &H3F
                t.Size = br.ReadByte() : t.Precision = br.ReadByte() : t.Scale = br.ReadByte()
            Case DATEN
            Case TIMEN, DATETIME2N, DATETIMEOFFSETN
                t.Scale = br.ReadByte()
            Case NVARCHAR, NCHAR, BIGVARCHR, BIGCHAR
                t.Size = br.ReadUInt16() : t.Collation = br.ReadBytes(5)
            Case BIGVARBIN, BIGBINARY
                t.Size = br.ReadUInt16()
            Case NTEXT, TEXT
                t.Size = br.ReadInt32() : t.Collation = br.ReadBytes(5)
            Case IMAGE
                t.Size = br.ReadInt32()
            Case XML
                If br.ReadByte() <> 0 Then ' schema-bound: database, owning schema, collection names
                    br.ReadBytes(br.ReadByte() * 2) : br.ReadBytes(br.ReadByte() * 2) : br.ReadBytes(br.ReadUInt16() * 2)
                End If
            Case Else
                t.Size = FixedSize(t.Id)
                ' Any type not listed above, such as sql_variant, a CLR user type or a
                ' table-valued parameter, raises SqlServerError in this stub, whereas SQL Server
                ' accepts those types.
                If t.Size < 0 Then Throw New SqlServerError(String.Format("The stand-in does not read data type 0x{0:X2}.", t.Id))
        End Select
        Return t
    End Function

    ''' <summary>The same type in its nullable, length-prefixed form (int becomes INTN 4, ...).</summary>
    Public Function AsNullable() As TypeInfo
        Select Case Id
            Case &H30, &H34, &H38, &H7F : Return Make(INTN, Size)
            Case &H32 : Return Make(BITN, 1)
            Case &H3B, &H3E : Return Make(FLTN, Size)
            Case &H3A, &H3D : Return Make(DATETIMN, Size)
            Case &H3C, &H7A : Return Make(MONEYN, Size)
            Case &H37, &H3F : Return Make(DECIMALN, Size, Precision, Scale)
            Case &H1F : Return Make(NVARCHAR, 8000)
        End Select
        Return Me
    End Function

    Public Sub Write(w As Sink)
        w.U8(Id)
        Select Case Id
            Case INTN, BITN, FLTN, MONEYN, DATETIMN, GUIDTYPE
                w.U8(Size)
            Case DECIMALN, NUMERICN
                w.U8(Size) : w.U8(Precision) : w.U8(Scale)
            Case DATEN
            Case TIMEN, DATETIME2N, DATETIMEOFFSETN
                w.U8(Scale)
            Case NVARCHAR, NCHAR, BIGVARCHR, BIGCHAR
                w.U16(Size) : w.Bytes(Collation)
            Case BIGVARBIN, BIGBINARY
                w.U16(Size)
            Case NTEXT, TEXT
                w.I32(Size) : w.Bytes(Collation)
            Case IMAGE
                w.I32(Size)
            Case XML
                w.U8(0)
        End Select
    End Sub

    ' ---- values ----

    Private Shared ReadOnly Base1900 As New DateTime(1900, 1, 1)

    ''' <summary>Reads one value of this type (a parameter value); DBNull.Value for NULL.</summary>
    Public Function ReadValue(br As BinaryReader) As Object
        Dim n As Integer
        Select Case Id
            Case &H1F : Return DBNull.Value
            Case &H30 : Return br.ReadByte()
            Case &H32 : Return br.ReadByte() <> 0
            Case &H34 : Return br.ReadInt16()
            Case &H38 : Return br.ReadInt32()
            Case &H7F : Return br.ReadInt64()
            Case &H3B : Return br.ReadSingle()
            Case &H3E : Return br.ReadDouble()
            Case &H3D, &H3A : Return ReadDateTime(br, Size)
            Case &H3C, &H7A : Return ReadMoney(br, Size)
            Case INTN, BITN, FLTN, MONEYN, DATETIMN, GUIDTYPE
                n = br.ReadByte()
                If n = 0 Then Return DBNull.Value
                Select Case Id
                    Case INTN
                        Select Case n
                            Case 1 : Return br.ReadByte()
                            Case 2 : Return br.ReadInt16()
                            Case 4 : Return br.ReadInt32()
                            Case Else : Return br.ReadInt64()
                        End Select
                    Case BITN : Return br.ReadByte() <> 0
                    Case FLTN : Return If(n = 4, CDbl(br.ReadSingle()), br.ReadDouble())
                    Case MONEYN : Return ReadMoney(br, n)
                    Case DATETIMN : Return ReadDateTime(br, n)
                    Case Else : Return New Guid(br.ReadBytes(16))
                End Select
            Case DECIMALN, NUMERICN, &H37, &H3F
                n = br.ReadByte()
                If n = 0 Then Return DBNull.Value
                Dim positive = br.ReadByte() <> 0
                Dim magnitude As New BigInteger(br.ReadBytes(n - 1), isUnsigned:=True)
                ' This stub converts the magnitude to Decimal, so a value too large for Decimal
                ' (possible with precision above 28) throws OverflowException here, while SQL
                ' Server handles decimals of up to 38 digits.
                Dim bits = Decimal.GetBits(CType(magnitude, Decimal))
                Return New Decimal(bits(0), bits(1), bits(2), Not positive, Scale)
            Case DATEN
                If br.ReadByte() = 0 Then Return DBNull.Value
                Return DateTime.MinValue.AddDays(Read3(br))
            Case TIMEN, DATETIME2N, DATETIMEOFFSETN
                n = br.ReadByte()
                If n = 0 Then Return DBNull.Value
                Dim time = ReadTime(br, TimeLength())
                If Id = TIMEN Then Return time
                Dim value = DateTime.MinValue.AddDays(Read3(br)).Add(time)
                If Id = DATETIME2N Then Return value
                Dim offset = TimeSpan.FromMinutes(br.ReadInt16())
                Return New DateTimeOffset(value + offset, offset)
            Case NVARCHAR, NCHAR, BIGVARCHR, BIGCHAR, BIGVARBIN, BIGBINARY, XML
                Dim data As Byte()
                If IsPlp Then
                    data = ReadPlp(br)
                Else
                    n = br.ReadUInt16()
                    data = If(n = &HFFFF, Nothing, br.ReadBytes(n))
                End If
                Return Decode(data)
            Case NTEXT, TEXT, IMAGE
                n = br.ReadInt32()
                Return Decode(If(n = -1, Nothing, br.ReadBytes(n)))
        End Select
        Throw New SqlServerError(String.Format("The stand-in does not read data type 0x{0:X2}.", Id))
    End Function

    Private Function Decode(data As Byte()) As Object
        If data Is Nothing Then Return DBNull.Value
        Select Case Id
            Case NVARCHAR, NCHAR, NTEXT, XML : Return Encoding.Unicode.GetString(data)
            ' This stub decodes varchar bytes as Latin-1 whatever the type's collation says. SQL
            ' Server uses the collation's code page, which for the default collation is
            ' Windows-1252 and differs from Latin-1 in bytes 0x80 to 0x9F.
            Case BIGVARCHR, BIGCHAR, TEXT : Return Encoding.Latin1.GetString(data)
        End Select
        Return data
    End Function

    Private Shared Function ReadPlp(br As BinaryReader) As Byte()
        Dim total = br.ReadUInt64()
        If total = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Dim ms As New MemoryStream()
        Do
            Dim chunk = br.ReadInt32()
            If chunk = 0 Then Exit Do
            ms.Write(br.ReadBytes(chunk), 0, chunk)
        Loop
        Return ms.ToArray()
    End Function

    Private Shared Function Read3(br As BinaryReader) As Integer
        Dim b = br.ReadBytes(3)
        Return CInt(b(0)) Or (CInt(b(1)) << 8) Or (CInt(b(2)) << 16)
    End Function

    Private Function TimeLength() As Integer
        Return If(Scale <= 2, 3, If(Scale <= 4, 4, 5))
    End Function

    Private Function ReadTime(br As BinaryReader, length As Integer) As TimeSpan
        Dim b = br.ReadBytes(length)
        Dim v As Long = 0
        For i = length - 1 To 0 Step -1
            v = (v << 8) Or b(i)
        Next
        Return TimeSpan.FromTicks(v * CLng(Math.Pow(10, 7 - Scale)))
    End Function

    Private Shared Function ReadDateTime(br As BinaryReader, length As Integer) As DateTime
        If length = 4 Then Return Base1900.AddDays(br.ReadUInt16()).AddMinutes(br.ReadUInt16())
        Dim days = br.ReadInt32()
        Dim ticks300 = br.ReadUInt32()
        Return Base1900.AddDays(days).AddTicks(CLng(Math.Round(ticks300 * 10000000.0 / 300)))
    End Function

    Private Shared Function ReadMoney(br As BinaryReader, length As Integer) As Decimal
        If length = 4 Then Return br.ReadInt32() / 10000D
        Dim high As Long = br.ReadInt32()
        Dim low As Long = br.ReadUInt32()
        Return ((high << 32) Or low) / 10000D
    End Function

    ''' <summary>Writes a value (any .NET value, converted as SQL Server would) in this type; NULL for DBNull or Nothing.</summary>
    Public Sub WriteValue(w As Sink, v As Object)
        If v Is Nothing OrElse TypeOf v Is DBNull Then
            If IsPlp Then
                w.I64(-1)
            Else
                Select Case Id
                    Case NVARCHAR, NCHAR, BIGVARCHR, BIGCHAR, BIGVARBIN, BIGBINARY : w.U16(&HFFFF)
                    Case NTEXT, TEXT, IMAGE : w.U8(0)
                    Case Else : w.U8(0)
                End Select
            End If
            Return
        End If
        Select Case Id
            Case INTN
                w.U8(Size)
                Dim i = Conv.ToLong(v)
                Select Case Size
                    Case 1 : w.U8(CInt(i))
                    Case 2 : w.U16(CInt(i))
                    Case 4 : w.I32(CInt(i))
                    Case Else : w.I64(i)
                End Select
            Case BITN
                w.U8(1) : w.U8(If(Conv.ToBool(v), 1, 0))
            Case FLTN
                w.U8(Size)
                If Size = 4 Then w.Bytes(BitConverter.GetBytes(CSng(Conv.ToDouble(v)))) Else w.Bytes(BitConverter.GetBytes(Conv.ToDouble(v)))
            Case MONEYN
                Dim m = CLng(Decimal.Round(Conv.ToDecimal(v) * 10000D))
                w.U8(Size)
                If Size = 4 Then
                    w.I32(CInt(m))
                Else
                    w.I32(CInt(m >> 32)) : w.Bytes(BitConverter.GetBytes(CUInt(m And &HFFFFFFFFL)))
                End If
            Case DATETIMN
                Dim d = Conv.ToDateTime(v)
                w.U8(Size)
                If Size = 4 Then
                    w.U16(CInt((d.Date - Base1900).TotalDays)) : w.U16(CInt(Math.Round(d.TimeOfDay.TotalMinutes)))
                Else
                    Dim days = CInt((d.Date - Base1900).TotalDays)
                    Dim ticks300 = CLng(Math.Round(d.TimeOfDay.Ticks * 300.0 / 10000000))
                    If ticks300 >= 25920000 Then days += 1 : ticks300 = 0
                    w.I32(days) : w.I32(CInt(ticks300))
                End If
            Case GUIDTYPE
                w.U8(16) : w.Bytes(If(TypeOf v Is Guid, CType(v, Guid), Guid.Parse(Conv.ToText(v))).ToByteArray())
            Case DECIMALN, NUMERICN
                WriteDecimal(w, Conv.ToDecimal(v))
            Case DATEN
                w.U8(3) : Write3(w, CInt((Conv.ToDateTime(v).Date - DateTime.MinValue).TotalDays))
            Case TIMEN, DATETIME2N, DATETIMEOFFSETN
                Dim d As DateTime, offsetMinutes As Integer = 0
                If Id = TIMEN Then
                    d = DateTime.MinValue.Add(If(TypeOf v Is TimeSpan, CType(v, TimeSpan), Conv.ToDateTime(v).TimeOfDay))
                ElseIf Id = DATETIMEOFFSETN AndAlso TypeOf v Is DateTimeOffset Then
                    Dim dto = CType(v, DateTimeOffset)
                    d = dto.UtcDateTime : offsetMinutes = CInt(dto.Offset.TotalMinutes)
                Else
                    d = Conv.ToDateTime(v)
                End If
                Dim units = d.TimeOfDay.Ticks \ CLng(Math.Pow(10, 7 - Scale))
                Dim length = TimeLength() + If(Id = TIMEN, 0, 3) + If(Id = DATETIMEOFFSETN, 2, 0)
                w.U8(length)
                w.Bytes(BitConverter.GetBytes(units).Take(TimeLength()).ToArray())
                If Id <> TIMEN Then Write3(w, CInt((d.Date - DateTime.MinValue).TotalDays))
                If Id = DATETIMEOFFSETN Then w.U16(offsetMinutes)
            Case NVARCHAR, NCHAR, NTEXT, XML
                WriteData(w, Encoding.Unicode.GetBytes(Conv.ToText(v)))
            Case BIGVARCHR, BIGCHAR, TEXT
                WriteData(w, Encoding.Latin1.GetBytes(Conv.ToText(v)))
            Case Else
                WriteData(w, If(TypeOf v Is Byte(), CType(v, Byte()), Encoding.Unicode.GetBytes(Conv.ToText(v))))
        End Select
    End Sub

    Private Sub WriteData(w As Sink, data As Byte())
        If IsPlp Then
            w.Plp(data)
        ElseIf Id = NTEXT OrElse Id = TEXT OrElse Id = IMAGE Then
            ' This stub sends the text pointer and timestamp as all zeros, whereas SQL Server
            ' sends a real text pointer and timestamp with each non-null text, ntext or image
            ' value.
            w.U8(16) : w.Bytes(New Byte(15) {}) : w.Bytes(New Byte(7) {}) : w.I32(data.Length) : w.Bytes(data)
        Else
            w.U16(data.Length) : w.Bytes(data)
        End If
    End Sub

    Private Shared Sub Write3(w As Sink, v As Integer)
        w.Bytes({CByte(v And &HFF), CByte((v >> 8) And &HFF), CByte((v >> 16) And &HFF)})
    End Sub

    Private Sub WriteDecimal(w As Sink, d As Decimal)
        d = Math.Round(d, Math.Min(CInt(Scale), 28), MidpointRounding.AwayFromZero)
        Dim bits = Decimal.GetBits(d)
        Dim current = (bits(3) >> 16) And &HFF
        Dim magnitude = (New BigInteger(Unsigned(bits(2))) << 64) Or (New BigInteger(Unsigned(bits(1))) << 32) Or New BigInteger(Unsigned(bits(0)))
        If current < Scale Then magnitude *= BigInteger.Pow(10, Scale - current)
        If current > Scale Then magnitude /= BigInteger.Pow(10, current - Scale)
        Dim length = If(Precision <= 9, 5, If(Precision <= 19, 9, If(Precision <= 28, 13, 17)))
        Dim data(length - 2) As Byte
        Dim raw = magnitude.ToByteArray(isUnsigned:=True)
        Array.Copy(raw, data, Math.Min(raw.Length, data.Length))
        w.U8(length) : w.U8(If(d < 0, 0, 1)) : w.Bytes(data)
    End Sub

    Private Shared Function Unsigned(i As Integer) As UInteger
        Return CUInt(CLng(i) And &HFFFFFFFFL)
    End Function

    ''' <summary>The size of DECIMALN values for a precision.</summary>
    Public Shared Function DecimalSize(precision As Integer) As Integer
        Return If(precision <= 9, 5, If(precision <= 19, 9, If(precision <= 28, 13, 17)))
    End Function
End Class

''' <summary>A column of a result set as sent in COLMETADATA.</summary>
Public Class TdsColumn
    Public Name As String
    Public Type As TypeInfo
End Class

''' <summary>The response tokens.</summary>
Public Module Tokens
    Public Const DONE_FINAL As Integer = 0, DONE_MORE As Integer = 1, DONE_ERROR As Integer = 2
    Public Const DONE_COUNT As Integer = &H10, DONE_ATTN As Integer = &H20
    Public Const TOKEN_DONE As Byte = &HFD, TOKEN_DONEPROC As Byte = &HFE, TOKEN_DONEINPROC As Byte = &HFF
    Public Const CMD_SELECT As Integer = &HC1, CMD_EXECUTE As Integer = &HE0

    ''' <summary>Writes a token whose body starts with its two-byte length.</summary>
    Private Sub WithLength(w As Sink, token As Byte, body As ByteBuf)
        w.U8(token) : w.U16(CInt(body.Buf.Length)) : w.Bytes(body.Buf.ToArray())
    End Sub

    Public Sub EnvChange(w As Sink, type As Integer, newValue As String, oldValue As String)
        Dim b As New ByteBuf()
        b.U8(type) : b.BVarchar(newValue) : b.BVarchar(oldValue)
        WithLength(w, &HE3, b)
    End Sub

    Public Sub EnvChangeBytes(w As Sink, type As Integer, newValue As Byte(), oldValue As Byte())
        Dim b As New ByteBuf()
        b.U8(type) : b.U8(newValue.Length) : b.Bytes(newValue) : b.U8(oldValue.Length) : b.Bytes(oldValue)
        WithLength(w, &HE3, b)
    End Sub

    Public Sub LoginAck(w As Sink)
        Dim b As New ByteBuf()
        b.U8(1)                                   ' SQL_TSQL
        b.Bytes({&H74, 0, 0, 4})                  ' TDS 7.4, high byte first
        b.BVarchar("Microsoft SQL Server")
        b.Bytes({15, 0, 7, &HD0})                 ' version 15.0.2000
        WithLength(w, &HAD, b)
    End Sub

    Public Sub [Error](w As Sink, number As Integer, state As Integer, severity As Integer, message As String, Optional procName As String = "")
        Dim b As New ByteBuf()
        b.I32(number) : b.U8(state) : b.U8(severity)
        ' This stub fixes the server name as SQLSTANDIN and the line number as 1, where SQL Server
        ' reports its own instance name and the line of the batch or procedure that raised the
        ' error.
        b.UsVarchar(message) : b.BVarchar("SQLSTANDIN") : b.BVarchar(procName) : b.I32(1)
        WithLength(w, &HAA, b)
    End Sub

    Public Sub Done(w As Sink, token As Byte, status As Integer, curCmd As Integer, count As Long)
        w.U8(token) : w.U16(status) : w.U16(curCmd) : w.I64(count)
    End Sub

    Public Sub ColMetadata(w As Sink, columns As IList(Of TdsColumn))
        w.U8(&H81) : w.U16(columns.Count)
        For Each c In columns
            ' This stub gives every column user type 0 and marks it nullable whatever the column
            ' allows, while SQL Server takes both from the column's definition.
            w.I32(0)          ' user type
            w.U16(&H9)        ' nullable, updateable unknown
            c.Type.Write(w)
            w.BVarchar(c.Name)
        Next
    End Sub

    ''' <summary>A ROW, built whole first so that a value that can't be converted leaves no half token.</summary>
    Public Sub Row(w As Sink, columns As IList(Of TdsColumn), values As Object())
        Dim b As New ByteBuf()
        b.U8(&HD1)
        For i = 0 To columns.Count - 1
            columns(i).Type.WriteValue(b, values(i))
        Next
        w.Bytes(b.Buf.ToArray())
    End Sub

    Public Sub ReturnStatus(w As Sink, value As Integer)
        w.U8(&H79) : w.I32(value)
    End Sub

    Public Sub ReturnValue(w As Sink, ordinal As Integer, name As String, type As TypeInfo, value As Object)
        Dim b As New ByteBuf()
        b.U8(&HAC) : b.U16(ordinal) : b.BVarchar(name) : b.U8(1) : b.I32(0) : b.U16(&H1)
        type.Write(b)
        type.WriteValue(b, value)
        w.Bytes(b.Buf.ToArray())
    End Sub
End Module

''' <summary>An error to report to the client as an ERROR token.</summary>
Public Class SqlServerError
    Inherits Exception
    Public ReadOnly Number As Integer
    Public Sub New(message As String, Optional number As Integer = 50000)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class
