' Stand-in for Microsoft SQL Server: TDS 7.4 messages (reading packets and RPC parameters, writing tokens).
Imports System.Globalization
Imports System.IO
Imports System.Numerics
Imports System.Text

Public Class TdsMessage
    Public Type As Byte, Data As Byte()
End Class

Public Module Tds
    ' Reads one whole message (packets up to the one with the EOM status bit); Nothing at end of stream.
    Public Function ReadMessage(s As Stream) As TdsMessage
        Dim msg As New TdsMessage(), buf As New MemoryStream(), h(7) As Byte
        Do
            If Not ReadFull(s, h) Then Return Nothing
            ' The stub trusts the header's length field and never checks the packet type, SPID or
            ' window bytes.
            Dim body(((CInt(h(2)) << 8) Or h(3)) - 9) As Byte
            If Not ReadFull(s, body) Then Return Nothing
            msg.Type = h(0)
            buf.Write(body, 0, body.Length)
            If (h(1) And 1) <> 0 Then Exit Do
        Loop
        msg.Data = buf.ToArray()
        Return msg
    End Function

    Private Function ReadFull(s As Stream, b As Byte()) As Boolean
        Dim got = 0
        While got < b.Length
            Dim n = s.Read(b, got, b.Length - got)
            If n <= 0 Then Return False
            got += n
        End While
        Return True
    End Function

    Public Function DateText(d As DateTime) As String
        Return d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
    End Function
End Module

' Little-endian reader over one request message.
Public Class TdsReader
    Public Data As Byte(), Pos As Integer

    Public Sub New(data As Byte())
        Me.Data = data
    End Sub

    Public Function U8() As Integer
        Pos += 1
        Return Data(Pos - 1)
    End Function

    Public Function U16() As Integer
        Pos += 2
        Return BitConverter.ToUInt16(Data, Pos - 2)
    End Function

    Public Function Bytes(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Array.Copy(Data, Pos, b, 0, n)
        Pos += n
        Return b
    End Function

    Public Function Str(chars As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(chars * 2))
    End Function

    ' TYPE_INFO then the value: Long, Double, String, Byte() or DBNull (dates become 'yyyy-MM-dd HH:mm:ss' text).
    Public Function Value() As Object
        Dim t = U8()
        Select Case t
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24 ' INTN BITN FLTN MONEYN DATETIMEN GUID
                U8()
                Dim n = U8()
                If n = 0 Then Return DBNull.Value
                Dim b = Bytes(n)
                Select Case t
                    Case &H26
                        If n = 1 Then Return CLng(b(0))
                        If n = 2 Then Return CLng(BitConverter.ToInt16(b, 0))
                        If n = 4 Then Return CLng(BitConverter.ToInt32(b, 0))
                        Return BitConverter.ToInt64(b, 0)
                    Case &H68
                        Return If(b(0) <> 0, 1L, 0L)
                    Case &H6D
                        Return If(n = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
                    Case &H6E
                        ' MONEY is turned into a Double here, so amounts lose exactness; SQL
                        ' Server keeps money as exact fixed-point values in units of 1/10000.
                        Return If(n = 4, CLng(BitConverter.ToInt32(b, 0)), (CLng(BitConverter.ToInt32(b, 0)) << 32) Or BitConverter.ToUInt32(b, 4)) / 10000.0
                    Case &H6F
                        Dim d = New DateTime(1900, 1, 1)
                        If n = 4 Then Return DateText(d.AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2)))
                        Return DateText(d.AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) * 10 / 3.0)))
                    Case Else
                        Return New Guid(b).ToString()
                End Select
            Case &H6A, &H6C ' DECIMALN NUMERICN
                U8()
                U8()
                Dim scale = U8(), n = U8()
                If n = 0 Then Return DBNull.Value
                Dim sign = U8()
                ' DECIMAL and NUMERIC come back as a Double in this stub. SQL Server keeps up to
                ' 38 exact digits, but here anything past about 15 to 17 significant digits is
                ' lost.
                Dim digits = New BigInteger(Bytes(n - 1).Concat({CByte(0)}).ToArray()).ToString().PadLeft(scale + 1, "0"c)
                If scale > 0 Then digits = digits.Insert(digits.Length - scale, ".")
                Return If(sign = 0, -1, 1) * Double.Parse(digits, CultureInfo.InvariantCulture)
            Case &H28 ' DATEN
                If U8() = 0 Then Return DBNull.Value
                Return New DateTime(1, 1, 1).AddDays(Int3()).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            Case &H2A, &H29 ' DATETIME2N TIMEN
                Dim scale = U8(), n = U8()
                If n = 0 Then Return DBNull.Value
                Dim tb = Bytes(If(t = &H29, n, n - 3)), units As Long = 0
                For i = tb.Length - 1 To 0 Step -1
                    units = units * 256 + tb(i)
                Next
                Dim ticks = units * CLng(Math.Pow(10, 7 - scale))
                If t = &H29 Then Return New TimeSpan(ticks).ToString("hh\:mm\:ss")
                Return DateText(New DateTime(1, 1, 1).AddDays(Int3()).AddTicks(ticks))
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' NVARCHAR NCHAR VARCHAR CHAR VARBINARY BINARY
                Dim max = U16()
                If t <> &HA5 AndAlso t <> &HAD Then Bytes(5) ' collation
                Dim b As Byte()
                If max = &HFFFF Then
                    b = Plp()
                Else
                    Dim n = U16()
                    b = If(n = &HFFFF, Nothing, Bytes(n))
                End If
                If b Is Nothing Then Return DBNull.Value
                If t = &HE7 OrElse t = &HEF Then Return Encoding.Unicode.GetString(b)
                ' VARCHAR and CHAR are always decoded as Latin-1 and the collation bytes skipped
                ' above are ignored. SQL Server decodes them with the code page of the parameter's
                ' collation.
                If t = &HA7 OrElse t = &HAF Then Return Encoding.Latin1.GetString(b)
                Return b
            Case Else
                ' Parameter types such as XML, sql_variant, DATETIMEOFFSETN and table-valued
                ' parameters end here with an exception, whereas SQL Server accepts them.
                Throw New NotSupportedException($"TDS parameter type 0x{t:X2} is not supported.")
        End Select
    End Function

    Private Function Int3() As Integer
        Dim b = Bytes(3)
        Return b(0) Or (CInt(b(1)) << 8) Or (CInt(b(2)) << 16)
    End Function

    ' Partially length-prefixed value (max types): total length, chunks, zero terminator.
    Private Function Plp() As Byte()
        Pos += 8
        If BitConverter.ToUInt64(Data, Pos - 8) = ULong.MaxValue Then Return Nothing
        Dim ms As New MemoryStream()
        Do
            Dim n = BitConverter.ToInt32(Data, Pos)
            Pos += 4
            If n = 0 Then Exit Do
            ms.Write(Data, Pos, n)
            Pos += n
        Loop
        Return ms.ToArray()
    End Function
End Class

' Builds one reply message from tokens and sends it in packets of at most 4096 bytes.
Public Class TdsWriter
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34} ' SQL_Latin1_General_CP1_CI_AS
    Private ReadOnly Ms As New MemoryStream()
    Private ReadOnly W As BinaryWriter

    Public Sub New()
        W = New BinaryWriter(Ms)
    End Sub

    Private Sub B(v As Integer)
        W.Write(CByte(v))
    End Sub

    Private Sub U16(v As Integer)
        W.Write(CUShort(v))
    End Sub

    Private Sub BVar(s As String)
        B(s.Length)
        W.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub Send(s As Stream)
        Dim data = Ms.ToArray(), pos = 0, id = 1
        Do
            Dim n = Math.Min(4088, data.Length - pos), last = pos + n >= data.Length
            Dim p(n + 7) As Byte
            p(0) = 4
            p(1) = If(last, 1, 0)
            p(2) = CByte((n + 8) >> 8)
            p(3) = CByte((n + 8) And &HFF)
            ' Packet bytes 4 and 5 are always left zero. SQL Server puts the session's SPID there.
            p(6) = CByte(id And &HFF)
            Array.Copy(data, pos, p, 8, n)
            s.Write(p, 0, p.Length)
            pos += n
            id += 1
            If last Then Exit Do
        Loop
        s.Flush()
    End Sub

    ' PRELOGIN answer: VERSION, ENCRYPTION = 2 (not supported), INSTOPT, THREADID, MARS.
    Public Sub PreLogin()
        W.Write(New Byte() {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 4, 4, 0, 38, 0, 1, &HFF,
                            13, 0, 15, 161, 0, 0, 2, 0, 0, 0, 0, 0, 0})
    End Sub

    Public Sub LoginAck(database As String)
        EnvChange(1, database, "master")
        B(&HE3) : U16(8) : B(7) : B(5) : W.Write(Collation) : B(0) ' ENVCHANGE SQL collation
        EnvChange(4, "4096", "4096")
        Dim prog = Encoding.Unicode.GetBytes("Microsoft SQL Server")
        B(&HAD) : U16(10 + prog.Length) : B(1)
        W.Write(New Byte() {&H74, 0, 0, 4}) ' TDS 7.4
        B(prog.Length \ 2) : W.Write(prog)
        W.Write(New Byte() {13, 0, 15, 161})
        Done(&HFD, 0, 0, 0)
    End Sub

    Private Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        B(&HE3) : U16(3 + 2 * (newValue.Length + oldValue.Length)) : B(type)
        BVar(newValue) : BVar(oldValue)
    End Sub

    Public Sub Done(token As Integer, status As Integer, curCmd As Integer, count As Long)
        B(token) : U16(status) : U16(curCmd) : W.Write(count)
    End Sub

    Public Sub ErrorToken(number As Integer, severity As Integer, message As String, proc As String)
        If message.Length > 4000 Then message = message.Substring(0, 4000)
        Const server = "127.0.0.1"
        B(&HAA) : U16(4 + 1 + 1 + 2 + 2 * message.Length + 1 + 2 * server.Length + 1 + 2 * proc.Length + 4)
        W.Write(number) : B(1) : B(severity)
        U16(message.Length) : W.Write(Encoding.Unicode.GetBytes(message))
        BVar(server) : BVar(proc) : W.Write(1)
    End Sub

    ' Result sets, the rows-affected count and an error, ending in DONE (batch) or RETURNSTATUS + DONEPROC (RPC).
    Public Sub Results(res As BatchResult, rpc As Boolean)
        Dim tok = If(rpc, &HFF, &HFD)
        For Each rs In res.Sets
            ColMetadata(rs)
            For Each row In rs.Rows
                RowToken(rs, row)
            Next
            Done(tok, &H11, &HC1, rs.Rows.Count)
        Next
        If res.Affected >= 0 Then Done(tok, &H11, &HC5, res.Affected)
        ' Severity is always 16 and the state byte in ErrorToken is always 1. SQL Server sends
        ' each error's own severity and state.
        If res.Err IsNot Nothing Then ErrorToken(res.Err.Number, 16, res.Err.Message, res.Err.Proc)
        Dim status = If(res.Err Is Nothing, 0, 2)
        If Not rpc Then
            Done(&HFD, status, 0, 0)
            Return
        End If
        If res.Err Is Nothing Then
            B(&H79) : W.Write(0)
        End If
        Done(&HFE, status, 0, 0)
    End Sub

    ' Kinds: 0 bigint, 1 float, 2 nvarchar(4000), 3 nvarchar(max).
    Private Sub ColMetadata(rs As ResultSet)
        B(&H81) : U16(rs.Names.Length)
        For i = 0 To rs.Names.Length - 1
            W.Write(0) : U16(1) ' user type, flags: nullable
            Select Case rs.Kinds(i)
                Case 0 : B(&H26) : B(8)
                Case 1 : B(&H6D) : B(8)
                Case Else : B(&HE7) : U16(If(rs.Kinds(i) = 2, 8000, &HFFFF)) : W.Write(Collation)
            End Select
            Dim name = rs.Names(i)
            BVar(If(name.Length > 128, name.Substring(0, 128), name))
        Next
    End Sub

    Private Sub RowToken(rs As ResultSet, row As Object())
        B(&HD1)
        For i = 0 To row.Length - 1
            Dim v = row(i), isNull = TypeOf v Is DBNull
            Select Case rs.Kinds(i)
                Case 0, 1
                    B(If(isNull, 0, 8))
                    If Not isNull AndAlso rs.Kinds(i) = 0 Then W.Write(CLng(v))
                    If Not isNull AndAlso rs.Kinds(i) = 1 Then W.Write(CDbl(v))
                Case 2
                    If isNull Then
                        U16(&HFFFF)
                    Else
                        Dim b = Encoding.Unicode.GetBytes(CStr(v))
                        U16(b.Length) : W.Write(b)
                    End If
                Case Else
                    If isNull Then
                        W.Write(ULong.MaxValue)
                    Else
                        Dim b = Encoding.Unicode.GetBytes(CStr(v))
                        W.Write(CULng(b.Length))
                        If b.Length > 0 Then W.Write(b.Length) : W.Write(b)
                        W.Write(0) ' PLP terminator
                    End If
            End Select
        Next
    End Sub
End Class
