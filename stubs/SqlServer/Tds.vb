' SQL Server stand-in: the TDS 7.4 wire format as System.Data.SqlClient speaks it. Reads request
' messages, decodes RPC parameters, and writes reply tokens (COLMETADATA, ROW, DONE, ERROR,
' RETURNSTATUS, RETURNVALUE, LOGINACK) in type 0x04 packets.
Imports System.IO
Imports System.Numerics
Imports System.Text

Friend Module Tds
    Friend ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Friend ReadOnly Day0 As New Date(1900, 1, 1)

    ' PRELOGIN reply: VERSION 15.0.2000, ENCRYPTION = NOT_SUP (no TLS), INSTOPT, MARS off.
    Friend ReadOnly Prelogin As Byte() = {0, 0, &H1A, 0, 6, 1, 0, &H20, 0, 1, 2, 0, &H21, 0, 1, 3, 0, &H22, 0, 0, 4, 0, &H22, 0, 1, &HFF,
        &HF, 0, 7, &HD0, 0, 0, 2, 0, 0}

    Function Login() As Byte()
        Dim o As New TdsOut()
        ' Only the collation ENVCHANGE is sent after login. SQL Server also reports the database,
        ' language and packet size at that point.
        o.B(&HE3, 8, 0, 7, 5) : o.B(Collation) : o.B(0)                     ' ENVCHANGE collation
        Dim name = "Microsoft SQL Server"
        o.B(&HAD) : o.U16(10 + name.Length * 2) : o.B(1, &H74, 0, 0, 4) : o.BVar(name) : o.B(&HF, 0, 7, &HD0)
        o.Done(&HFD, 0, 0, 0)
        Return o.S.ToArray()
    End Function

    Function ReadFull(s As Stream, buf As Byte(), n As Integer) As Boolean
        Dim got = 0
        While got < n
            Dim k = s.Read(buf, got, n - got)
            If k <= 0 Then Return False
            got += k
        End While
        Return True
    End Function

    ' One whole request (its packets up to the one with the EOM bit); Nothing when the client has gone.
    Function ReadMessage(s As Stream, ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim ms As New MemoryStream(), hdr(7) As Byte, first = True
        Do
            If Not ReadFull(s, hdr, 8) Then Return Nothing
            If first Then type = hdr(0) : status = hdr(1) : first = False
            Dim len = ((CInt(hdr(2)) << 8) Or hdr(3)) - 8, body(Math.Max(len, 0) - 1) As Byte
            If Not ReadFull(s, body, len) Then Return Nothing
            ms.Write(body, 0, len)
            If (hdr(1) And 1) <> 0 Then Return ms.ToArray()
        Loop
    End Function

    Sub WriteMessage(s As Stream, data As Byte())
        Dim pos = 0, id = 1
        Do
            ' Packets are always cut at 4096 bytes and carry a fixed SPID, whatever packet size
            ' the client asked for. SQL Server uses the negotiated size and the session's own
            ' SPID.
            Dim n = Math.Min(4088, data.Length - pos), last = pos + n >= data.Length
            Dim h As Byte() = {4, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And &HFF), 0, &H33, CByte(id And &HFF), 0}
            s.Write(h, 0, 8) : s.Write(data, pos, n)
            pos += n : id += 1
            If last Then Exit Do
        Loop
        s.Flush()
    End Sub
End Module

' Decodes a request: integers, strings and RPC parameters.
Friend Class TdsIn
    Public B As Byte(), P As Integer
    Sub New(b As Byte(), p As Integer)
        Me.B = b : Me.P = p
    End Sub
    Function Bytes(n As Integer) As Byte()
        Dim r(n - 1) As Byte
        Array.Copy(B, P, r, 0, n) : P += n
        Return r
    End Function
    Function U8() As Integer
        P += 1
        Return B(P - 1)
    End Function
    Function U16() As Integer
        P += 2
        Return BitConverter.ToUInt16(B, P - 2)
    End Function
    Function I32() As Integer
        P += 4
        Return BitConverter.ToInt32(B, P - 4)
    End Function
    Function Str(nbytes As Integer) As String
        P += nbytes
        Return Encoding.Unicode.GetString(B, P - nbytes, nbytes)
    End Function
    Function UInt(n As Integer) As Long                 ' little-endian unsigned integer of n bytes
        Dim v = 0L
        For k = n - 1 To 0 Step -1 : v = (v << 8) Or B(P + k) : Next
        P += n
        Return v
    End Function
    Function Plp() As Byte()
        If BitConverter.ToInt64(B, P) = -1 Then P += 8 : Return Nothing
        P += 8
        Dim ms As New MemoryStream()
        Do
            Dim n = I32()
            If n = 0 Then Return ms.ToArray()
            ms.Write(B, P, n) : P += n
        Loop
    End Function
    Function Money(n As Integer) As Decimal
        If n = 4 Then Return I32() / 10000D
        Dim hi = CLng(I32()), lo = CLng(CUInt(I32()))
        Return ((hi << 32) Or lo) / 10000D
    End Function
    Function DateTm(n As Integer) As Date
        If n = 4 Then
            Dim d = U16(), m = U16()
            Return Day0.AddDays(d).AddMinutes(m)
        End If
        Dim days = I32(), ticks = CLng(CUInt(I32()))
        Return Day0.AddDays(days).AddTicks(ticks * 100000L \ 3L)
    End Function

    ' One RPC parameter: name, status, TYPE_INFO, value.
    Function Param() As Arg
        Dim a As New Arg, nl = U8()
        a.Name = Str(nl * 2)
        Dim st = U8()
        a.IsOut = (st And 1) <> 0 : a.Missing = (st And 2) <> 0
        Dim ty = U8(), v As Object = DBNull.Value
        Select Case ty
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24                  ' INTN BITN FLTN MONEYN DATETIMN GUIDN
                U8()
                Dim n = U8()
                If n > 0 Then
                    Select Case ty
                        Case &H26 : v = If(n = 8, CObj(BitConverter.ToInt64(B, P)), If(n = 4, CObj(BitConverter.ToInt32(B, P)), If(n = 2, CObj(BitConverter.ToInt16(B, P)), CObj(B(P))))) : P += n
                        Case &H68 : v = B(P) <> 0 : P += 1
                        Case &H6D : v = If(n = 8, BitConverter.ToDouble(B, P), CDbl(BitConverter.ToSingle(B, P))) : P += n
                        Case &H6E : v = Money(n)
                        Case &H6F : v = DateTm(n)
                        Case &H24 : v = New Guid(Bytes(16))
                    End Select
                End If
            Case &H30 : v = CByte(U8())
            Case &H32 : v = U8() <> 0
            Case &H34 : v = BitConverter.ToInt16(Bytes(2), 0)
            Case &H38 : v = I32()
            Case &H7F : v = BitConverter.ToInt64(Bytes(8), 0)
            Case &H3B : v = CDbl(BitConverter.ToSingle(Bytes(4), 0))
            Case &H3E : v = BitConverter.ToDouble(Bytes(8), 0)
            Case &H3A : v = DateTm(4)
            Case &H3D : v = DateTm(8)
            Case &H3C : v = Money(8)
            Case &H7A : v = Money(4)
            Case &H6A, &H6C                                          ' DECIMALN NUMERICN
                U8()
                U8()
                Dim sc = U8(), n = U8()
                If n > 0 Then
                    Dim sign = U8(), mag(15) As Byte
                    Array.Copy(Bytes(n - 1), mag, n - 1)
                    v = New Decimal(BitConverter.ToInt32(mag, 0), BitConverter.ToInt32(mag, 4), BitConverter.ToInt32(mag, 8), sign = 0, CByte(sc))
                End If
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD                  ' n/var/char and var/binary
                Dim ml = U16()
                If ty <> &HA5 AndAlso ty <> &HAD Then P += 5
                Dim data As Byte()
                If ml = &HFFFF Then
                    data = Plp()
                Else
                    Dim n = U16()
                    data = If(n = &HFFFF, Nothing, Bytes(n))
                End If
                If data IsNot Nothing Then v = If(ty = &HA5 OrElse ty = &HAD, CObj(data), If(ty = &HE7 OrElse ty = &HEF, Encoding.Unicode.GetString(data), Encoding.Latin1.GetString(data)))
            Case &H22, &H23, &H63                                    ' IMAGE TEXT NTEXT
                I32()
                If ty <> &H22 Then P += 5
                Dim n = I32()
                If n <> -1 Then
                    Dim data = Bytes(n)
                    v = If(ty = &H22, CObj(data), If(ty = &H63, Encoding.Unicode.GetString(data), Encoding.Latin1.GetString(data)))
                End If
            Case &H28                                                ' DATEN
                If U8() = 3 Then v = New Date(1, 1, 1).AddDays(UInt(3))
            Case &H2A                                                ' DATETIME2N
                Dim sc = U8(), n = U8()
                If n > 0 Then
                    Dim tm = UInt(n - 3)
                    v = New Date(1, 1, 1).AddDays(UInt(3)).AddTicks(tm * CLng(Math.Pow(10, 7 - sc)))
                End If
            Case Else
                Throw New TsqlError("Parameter " & a.Name & ": TDS type 0x" & ty.ToString("X2") & " is not supported by the stand-in.")
        End Select
        a.Value = v
        Return a
    End Function
End Class

' Builds a reply: tokens into a buffer that WriteMessage sends.
Friend Class TdsOut
    Public ReadOnly S As New MemoryStream()
    Sub B(ParamArray v As Byte())
        S.Write(v, 0, v.Length)
    End Sub
    Sub U16(v As Integer)
        B(CByte(v And &HFF), CByte((v >> 8) And &HFF))
    End Sub
    Sub I32(v As Integer)
        B(BitConverter.GetBytes(v))
    End Sub
    Sub I64(v As Long)
        B(BitConverter.GetBytes(v))
    End Sub
    Sub BVar(s As String)
        If s.Length > 255 Then s = s.Substring(0, 255)
        B(CByte(s.Length)) : B(Encoding.Unicode.GetBytes(s))
    End Sub
    Sub Done(tok As Integer, status As Integer, cmd As Integer, n As Long)
        B(CByte(tok)) : U16(status) : U16(cmd) : I64(n)
    End Sub
    Sub ReturnStatus(n As Integer)
        B(&H79) : I32(n)
    End Sub
    Sub ReturnValue(ord As Integer, name As String, type As String, v As Object)
        Dim c = Cls(type)
        B(&HAC) : U16(ord) : BVar(name) : B(1) : I32(0) : U16(9) : TypeInfo(c, Scale(type)) : Value(c, v, Scale(type))
    End Sub
    Sub Err(msg As String, sev As Integer, proc As String)
        If msg.Length > 4000 Then msg = msg.Substring(0, 4000)
        Dim t As New TdsOut()
        t.I32(50000) : t.B(1, CByte(sev)) : t.U16(msg.Length) : t.B(Encoding.Unicode.GetBytes(msg)) : t.BVar("") : t.BVar(proc) : t.I32(1)
        B(CByte(If(sev > 10, &HAA, &HAB))) : U16(CInt(t.S.Length)) : B(t.S.ToArray())
    End Sub

    ' TYPE_INFO of a column class: nullable INTN/BITN/FLTN/DATETIMN/DECIMALN/GUIDN, nvarchar(max), varbinary(max).
    Sub TypeInfo(c As String, sc As Integer)
        Select Case c
            Case "int" : B(&H26, 4)
            Case "bigint" : B(&H26, 8)
            Case "smallint" : B(&H26, 2)
            Case "tinyint" : B(&H26, 1)
            Case "bit" : B(&H68, 1)
            Case "float" : B(&H6D, 8)
            Case "real" : B(&H6D, 4)
            ' Date columns are described as 8-byte DATETIMN, so clients see a datetime. SQL Server
            ' describes date columns with the DATEN type.
            Case "datetime", "date" : B(&H6F, 8)
            Case "decimal" : B(&H6C, 17, 38, CByte(sc))
            Case "guid" : B(&H24, 16)
            Case "bin" : B(&HA5, &HFF, &HFF)
            ' Every column of the string class goes out as nvarchar(max), whatever its declared
            ' type or length. SQL Server describes each column with its own declared type.
            Case Else : B(&HE7, &HFF, &HFF) : B(Collation)
        End Select
    End Sub

    Sub Plp(d As Byte())
        I64(d.Length)
        If d.Length > 0 Then I32(d.Length) : B(d)
        I32(0)
    End Sub

    Sub Value(c As String, v As Object, sc As Integer)
        If v Is Nothing OrElse IsDBNull(v) Then
            If c = "str" OrElse c = "bin" Then I64(-1) Else B(0)
            Return
        End If
        Select Case c
            Case "int" : B(4) : I32(Convert.ToInt32(v))
            Case "bigint" : B(8) : I64(Convert.ToInt64(v))
            Case "smallint" : B(2) : B(BitConverter.GetBytes(Convert.ToInt16(v)))
            Case "tinyint" : B(1, Convert.ToByte(v))
            Case "bit" : B(1, CByte(If(Convert.ToBoolean(v), 1, 0)))
            Case "float" : B(8) : B(BitConverter.GetBytes(Convert.ToDouble(v)))
            Case "real" : B(4) : B(BitConverter.GetBytes(Convert.ToSingle(v)))
            Case "guid" : B(16) : B(If(TypeOf v Is Guid, CType(v, Guid), Guid.Parse(v.ToString())).ToByteArray())
            Case "bin" : Plp(CType(v, Byte()))
            Case "datetime", "date"
                Dim d = Convert.ToDateTime(v), days = CInt((d.Date - Day0).TotalDays)
                Dim ticks = CLng(Math.Round(d.TimeOfDay.Ticks * 3 / 100000.0))
                If ticks >= 25920000 Then days += 1 : ticks = 0
                B(8) : I32(days) : I32(CInt(ticks))
            Case "decimal"
                Dim d = Math.Round(Convert.ToDecimal(v), sc)
                Dim m = BigInteger.Parse(Math.Abs(d).ToString("F" & sc, Inv).Replace(".", "")).ToByteArray()
                Dim mag(15) As Byte
                Array.Copy(m, mag, Math.Min(16, m.Length))
                B(17, CByte(If(d < 0, 0, 1))) : B(mag)
            Case Else
                Plp(Encoding.Unicode.GetBytes(If(TypeOf v Is Date, CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", Inv),
                    If(TypeOf v Is Boolean, If(CBool(v), "1", "0"), Convert.ToString(v, Inv)))))
        End Select
    End Sub
End Class
