' Stands in for SQL Server: the TDS 7.4 wire format (packets, tokens, typed values).
Imports System.IO
Imports System.Numerics
Imports System.Text

''' <summary>Splits and joins TDS packets on one connection.</summary>
Public Class TdsStream
    Private ReadOnly s As Stream
    Private packetId As Byte
    Public PacketSize As Integer = 4096

    Public Sub New(stream As Stream)
        s = stream
    End Sub

    ''' <summary>Reads one whole message (all packets up to end-of-message); Nothing when the client has gone.</summary>
    Public Function Read(ByRef type As Byte) As Byte()
        Dim body As New MemoryStream()
        Dim head(7) As Byte
        Do
            If Not Fill(head) Then Return Nothing
            type = head(0)
            Dim data(((CInt(head(2)) << 8) Or head(3)) - 9) As Byte
            If Not Fill(data) Then Return Nothing
            body.Write(data, 0, data.Length)
            If (head(1) And 1) <> 0 Then Return body.ToArray()
        Loop
    End Function

    Private Function Fill(buf As Byte()) As Boolean
        Dim got = 0
        While got < buf.Length
            Dim n = s.Read(buf, got, buf.Length - got)
            If n <= 0 Then Return False
            got += n
        End While
        Return True
    End Function

    ''' <summary>Sends a message as packets of the negotiated size.</summary>
    Public Sub Send(type As Byte, msg As Byte())
        Dim room = PacketSize - 8, pos = 0
        Do
            Dim n = Math.Min(room, msg.Length - pos)
            Dim last = pos + n >= msg.Length
            Dim len = n + 8
            ' Bytes 4 and 5 give SPID 51 on every packet of every connection, where SQL Server
            ' puts the session's own id.
            Dim head As Byte() = {type, CByte(If(last, 1, 0)), CByte(len >> 8), CByte(len And 255), 0, 51, packetId, 0}
            packetId = CByte((packetId + 1) And 255)
            s.Write(head, 0, 8)
            s.Write(msg, pos, n)
            pos += n
        Loop While pos < msg.Length
        s.Flush()
    End Sub
End Class

''' <summary>Builds a reply: little-endian numbers and the token streams.</summary>
Public Class TdsWriter
    Public ReadOnly M As New MemoryStream()
    Private ReadOnly w As New BinaryWriter(M, Encoding.Unicode)
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Public Sub B(v As Integer)
        w.Write(CByte(v And 255))
    End Sub
    Public Sub U16(v As Integer)
        w.Write(CUShort(v And &HFFFF))
    End Sub
    Public Sub I32(v As Integer)
        w.Write(v)
    End Sub
    Public Sub I64(v As Long)
        w.Write(v)
    End Sub
    Public Sub Bytes(v As Byte())
        w.Write(v)
    End Sub
    Public Sub BVarChar(v As String)
        B(v.Length) : Bytes(Encoding.Unicode.GetBytes(v))
    End Sub
    Public Sub UsVarChar(v As String)
        U16(v.Length) : Bytes(Encoding.Unicode.GetBytes(v))
    End Sub

    ''' <summary>A token with a 2-byte length in front of its body.</summary>
    Public Sub Token(tok As Integer, body As Action(Of TdsWriter))
        Dim t As New TdsWriter()
        body(t)
        Dim bytes = t.M.ToArray()
        B(tok) : U16(bytes.Length) : Me.Bytes(bytes)
    End Sub

    Public Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        Token(&HE3, Sub(t)
                        t.B(type) : t.BVarChar(newValue) : t.BVarChar(oldValue)
                    End Sub)
    End Sub

    Public Sub Done(tok As Integer, status As Integer, curCmd As Integer, count As Long)
        B(tok) : U16(status) : U16(curCmd) : I64(count)
    End Sub

    Public Sub [Error](number As Integer, message As String, Optional cls As Integer = 16)
        Token(&HAA, Sub(t)
                        t.I32(number) : t.B(1) : t.B(cls) : t.UsVarChar(message)
                        ' The server name is always localhost, the procedure name is empty and the
                        ' line number is 1, whatever statement failed.
                        t.BVarChar("localhost") : t.BVarChar("") : t.I32(1)
                    End Sub)
    End Sub

    ''' <summary>COLMETADATA for the column kinds chosen by Engine.Shape.</summary>
    Public Sub ColMetadata(names As String(), kinds As String())
        B(&H81) : U16(names.Length)
        For i = 0 To names.Length - 1
            ' Every column is sent as nullable (flags 1) with user type 0, whatever the source
            ' column's nullability.
            I32(0) : U16(1)
            Select Case kinds(i)
                Case "bit" : B(&H68) : B(1)
                Case "int1" : B(&H26) : B(1)
                Case "int2" : B(&H26) : B(2)
                Case "int4" : B(&H26) : B(4)
                Case "int8" : B(&H26) : B(8)
                Case "float" : B(&H6D) : B(8)
                Case "dec0" To "dec9"
                    ' Precision is always 38 and only the scale comes from the kind, where SQL
                    ' Server reports the column's declared precision.
                    B(&H6A) : B(17) : B(38) : B(AscW(kinds(i)(3)) - 48)
                Case "date" : B(&H6F) : B(8)
                Case "bin" : B(&HA5) : U16(&HFFFF)
                Case "str" : B(&HE7) : U16(8000) : Bytes(Collation)
                Case Else : B(&HE7) : U16(&HFFFF) : Bytes(Collation)  ' "max": nvarchar(max)
            End Select
            BVarChar(names(i))
        Next
    End Sub

    ''' <summary>One ROW token; values are already converted by Engine.Shape.</summary>
    Public Sub Row(kinds As String(), values As Object())
        B(&HD1)
        For i = 0 To kinds.Length - 1
            Dim v = values(i)
            Dim k = kinds(i)
            If v Is Nothing Then
                Select Case k
                    Case "str" : U16(&HFFFF)
                    Case "max", "bin" : I64(-1)
                    Case Else : B(0)
                End Select
                Continue For
            End If
            Select Case k
                Case "bit" : B(1) : B(If(CBool(v), 1, 0))
                Case "int1" : B(1) : B(CInt(v))
                Case "int2" : B(2) : w.Write(CShort(v))
                Case "int4" : B(4) : I32(CInt(v))
                Case "int8" : B(8) : I64(CLng(v))
                Case "float" : B(8) : w.Write(CDbl(v))
                Case "dec0" To "dec9"
                    B(17) : WriteDecimal(CDec(v), AscW(k(3)) - 48)
                Case "date" : B(8) : WriteDateTime(CDate(v))
                Case "str"
                    Dim s = Encoding.Unicode.GetBytes(CStr(v))
                    U16(s.Length) : Bytes(s)
                Case Else
                    Dim s = If(TypeOf v Is Byte(), CType(v, Byte()), Encoding.Unicode.GetBytes(CStr(v)))
                    I64(s.Length)
                    If s.Length > 0 Then I32(s.Length) : Bytes(s)
                    I32(0)
            End Select
        Next
    End Sub

    Private Sub WriteDecimal(v As Decimal, scale As Integer)
        B(If(v < 0, 0, 1))
        Dim n = BigInteger.Abs(New BigInteger(Decimal.Round(v, scale) * CDec(Math.Pow(10, scale))))
        Dim raw = n.ToByteArray()
        Dim buf(15) As Byte
        Array.Copy(raw, buf, Math.Min(16, raw.Length))
        Bytes(buf)
    End Sub

    Private Sub WriteDateTime(d As DateTime)
        Dim base As New DateTime(1900, 1, 1)
        Dim days = CInt(Math.Floor((d - base).TotalDays))
        Dim ticks = CLng(Math.Round((d - base.AddDays(days)).TotalMilliseconds * 0.3))
        If ticks >= 25920000 Then days += 1 : ticks = 0
        I32(days) : I32(CInt(ticks))
    End Sub
End Class

''' <summary>Reads a request body: numbers, strings and typed parameter values.</summary>
Public Class TdsReader
    Private ReadOnly d As Byte()
    Public Pos As Integer

    Public Sub New(data As Byte())
        d = data
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Pos >= d.Length
        End Get
    End Property
    Public Function Peek() As Integer
        Return d(Pos)
    End Function
    Public Function B() As Integer
        Pos += 1 : Return d(Pos - 1)
    End Function
    Public Function U16() As Integer
        Pos += 2 : Return BitConverter.ToUInt16(d, Pos - 2)
    End Function
    Public Function I32() As Integer
        Pos += 4 : Return BitConverter.ToInt32(d, Pos - 4)
    End Function
    Public Function Take(n As Integer) As Byte()
        Dim r(n - 1) As Byte
        Array.Copy(d, Pos, r, 0, n)
        Pos += n : Return r
    End Function
    Public Function Chars(n As Integer) As String
        Pos += n * 2 : Return Encoding.Unicode.GetString(d, Pos - n * 2, n * 2)
    End Function
    ''' <summary>Unsigned little-endian integer of n bytes.</summary>
    Public Function UInt(n As Integer) As Long
        Dim v = 0L
        For i = n - 1 To 0 Step -1
            v = (v << 8) Or d(Pos + i)
        Next
        Pos += n : Return v
    End Function

    ''' <summary>Reads TYPE_INFO and the value after it (RPC parameter); Nothing for NULL.</summary>
    Public Function TypedValue() As Object
        Dim t = B()
        Select Case t
            Case &H30 : Return UInt(1)                                  ' tinyint
            Case &H32 : Return B() <> 0                                 ' bit
            Case &H34 : Return FixedInt(2)
            Case &H38 : Return FixedInt(4)
            Case &H7F : Return FixedInt(8)
            Case &H3B : Return CDbl(BitConverter.ToSingle(Take(4), 0))
            Case &H3E : Return BitConverter.ToDouble(Take(8), 0)
            Case &H3C, &H7A : Return Money(If(t = &H3C, 8, 4))
            Case &H3A, &H3D : Return OldDate(If(t = &H3D, 8, 4))
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24
                B()
                Dim n = B()
                If n = 0 Then Return Nothing
                Select Case t
                    Case &H26 : Return FixedInt(n)
                    Case &H68 : Return B() <> 0
                    Case &H6D : Return If(n = 4, CDbl(BitConverter.ToSingle(Take(4), 0)), BitConverter.ToDouble(Take(8), 0))
                    Case &H6E : Return Money(n)
                    Case &H6F : Return OldDate(n)
                    Case Else : Return New Guid(Take(16)).ToString()
                End Select
            Case &H6A, &H6C
                B() : B()
                Dim scale = B(), n = B()
                If n = 0 Then Return Nothing
                Dim sign = B()
                Dim mag As New BigInteger(Take(n - 1), isUnsigned:=True)
                Dim v = CDec(mag) / CDec(Math.Pow(10, scale))
                Return If(sign = 0, -v, v)
            Case &H28
                Dim n = B()
                If n = 0 Then Return Nothing
                Return New DateTime(1, 1, 1).AddDays(UInt(3))
            Case &H29, &H2A, &H2B
                Dim scale = B(), n = B()
                If n = 0 Then Return Nothing
                Dim timeLen = If(scale <= 2, 3, If(scale <= 4, 4, 5))
                Dim time = New TimeSpan(UInt(timeLen) * CLng(Math.Pow(10, 7 - scale)))
                If t = &H29 Then Return New DateTime(1900, 1, 1).Add(time)
                Dim dt = New DateTime(1, 1, 1).AddDays(UInt(3)).Add(time)
                If t = &H2B Then dt = dt.AddMinutes(CShort(UInt(2) << 48 >> 48))
                Return dt
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD
                Dim max = U16()
                Dim text = t <> &HA5 AndAlso t <> &HAD
                ' The five collation bytes are skipped, and Decode reads every varchar value as
                ' Latin-1 whatever code page that collation names.
                If text Then Pos += 5
                Dim raw As Byte()
                If max = &HFFFF Then
                    raw = Plp()
                Else
                    Dim n = U16()
                    raw = If(n = &HFFFF, Nothing, Take(n))
                End If
                Return Decode(raw, t)
            Case &H63, &H23, &H22
                I32()
                If t <> &H22 Then Pos += 5
                Dim n = I32()
                Return Decode(If(n = -1, Nothing, Take(n)), t)
            Case Else
                ' Types not listed, such as xml or sql_variant, end here. This exception is not a
                ' SqlFail, so Rpc does not catch it, and Session.Run's general handler logs it and
                ' closes the connection instead of returning an error token as SQL Server would.
                Throw New NotSupportedException("parameter type 0x" & t.ToString("X2"))
        End Select
    End Function

    Private Function FixedInt(n As Integer) As Long
        Dim v = UInt(n)
        Dim shift = 64 - 8 * n
        Return If(shift = 0, v, (v << shift) >> shift)
    End Function

    Private Function Money(n As Integer) As Decimal
        If n = 4 Then Return CDec(I32()) / 10000D
        Dim hi = CLng(I32()), lo = I32() And &HFFFFFFFFL
        Return CDec((hi << 32) Or lo) / 10000D
    End Function

    Private Function OldDate(n As Integer) As DateTime
        Dim base As New DateTime(1900, 1, 1)
        If n = 4 Then Return base.AddDays(UInt(2)).AddMinutes(UInt(2))
        Dim days = I32()
        Return base.AddDays(days).AddMilliseconds(Math.Round(UInt(4) / 0.3))
    End Function

    Private Function Plp() As Byte()
        Dim total = UInt(8)
        If total = -1 Then Return Nothing
        Dim m As New MemoryStream()
        Do
            Dim n = I32()
            If n = 0 Then Exit Do
            m.Write(d, Pos, n) : Pos += n
        Loop
        Return m.ToArray()
    End Function

    Private Shared Function Decode(raw As Byte(), t As Integer) As Object
        If raw Is Nothing Then Return Nothing
        Select Case t
            Case &HE7, &HEF, &H63 : Return Encoding.Unicode.GetString(raw)
            Case &HA7, &HAF, &H23 : Return Encoding.Latin1.GetString(raw)
            Case Else : Return raw
        End Select
    End Function
End Class
