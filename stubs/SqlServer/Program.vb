' Stand-in for Microsoft SQL Server: listens on 127.0.0.1, speaks TDS 7.4 to SqlClient and runs the SQL on
' SQLite files (<dataDir>/<database>.db). Usage: SqlServer <port> <dataDir> [<database>=<script.sql>[,...]]...
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Program
    Private DataDir As String

    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: SqlServer <port> <dataDir> [<database>=<script.sql>[,<script2.sql>...]]...")
            Return 2
        End If
        Dim port = Integer.Parse(args(0))
        DataDir = Path.GetFullPath(args(1))
        Directory.CreateDirectory(DataDir)
        For Each a In args.Skip(2)
            Dim eq = a.IndexOf("="c)
            Dim file = Path.Combine(DataDir, If(eq < 0, a, a.Substring(0, eq)) & ".db")
            If Not IO.File.Exists(file) AndAlso Not CreateDatabase(file, If(eq < 0, {}, a.Substring(eq + 1).Split(","c))) Then Return 1
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & port)
        Console.Out.Flush()
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            t.Start()
        Loop
    End Function

    ' Creates the database file and runs the scripts into it; on failure removes the file again.
    Private Function CreateDatabase(file As String, scripts As String()) As Boolean
        Dim err As String = Nothing
        Try
            Using db As New SqlRunner(file, True)
                For Each s In scripts
                    For Each batch In SqlRunner.SplitBatches(IO.File.ReadAllText(s.Trim()))
                        Dim r = db.RunBatch(batch, Nothing)
                        If r.Err IsNot Nothing Then err = $"{s}: {r.Err.Message}{vbLf}in batch:{vbLf}{batch}" : Exit For
                    Next
                    If err IsNot Nothing Then Exit For
                Next
            End Using
        Catch ex As Exception
            err = ex.Message
        End Try
        If err Is Nothing Then Return True
        Console.Error.WriteLine("creating " & file & " failed: " & err)
        For Each f In {file, file & "-wal", file & "-shm"}
            IO.File.Delete(f)
        Next
        Return False
    End Function

    ' The database file for a login's database name (case-insensitive), or Nothing.
    Private Function FindDatabase(name As String) As String
        If name = "" OrElse name.IndexOfAny({"/"c, "\"c}) >= 0 OrElse name.Contains("..") Then Return Nothing
        Dim exact = Path.Combine(DataDir, name & ".db")
        If File.Exists(exact) Then Return exact
        Return Directory.GetFiles(DataDir, "*.db").FirstOrDefault(Function(f) Path.GetFileNameWithoutExtension(f).Equals(name, StringComparison.OrdinalIgnoreCase))
    End Function

    ' One client connection: one SQLite connection, requests answered in order.
    Private Sub Serve(client As TcpClient)
        Dim db As SqlRunner = Nothing
        Try
            Using client
                client.NoDelay = True
                Dim s = client.GetStream()
                Do
                    Dim m = Tds.ReadMessage(s)
                    If m Is Nothing Then Exit Do
                    Dim w As New TdsWriter()
                    Select Case m.Type
                        Case &H12 ' PRELOGIN
                            w.PreLogin()
                        Case &H10 ' LOGIN7
                            ' Only the database name is read from LOGIN7, so the user name and
                            ' password are never checked, while SQL Server rejects a failed login.
                            Dim name = Encoding.Unicode.GetString(m.Data, BitConverter.ToUInt16(m.Data, 68), BitConverter.ToUInt16(m.Data, 70) * 2)
                            Dim file = FindDatabase(name)
                            If file Is Nothing Then
                                w.ErrorToken(4060, 11, $"Cannot open database ""{name}"" requested by the login. The login failed.", "")
                                w.Done(&HFD, 2, 0, 0)
                                w.Send(s)
                                Exit Do
                            End If
                            db = New SqlRunner(file, False)
                            w.LoginAck(name)
                        Case 1 ' SQL batch: ALL_HEADERS then the text
                            Dim h = BitConverter.ToInt32(m.Data, 0)
                            w.Results(db.RunBatch(Encoding.Unicode.GetString(m.Data, h, m.Data.Length - h), Nothing), False)
                        Case 3 ' RPC
                            w.Results(RunRpc(db, m.Data), True)
                        Case 6 ' attention
                            ' Attention is only acknowledged, and nothing is cancelled because
                            ' requests are answered one at a time, while SQL Server stops the
                            ' running request.
                            w.Done(&HFD, &H20, 0, 0)
                        Case Else
                            w.ErrorToken(50000, 16, $"TDS message type {m.Type} is not supported.", "")
                            w.Done(&HFD, 2, 0, 0)
                    End Select
                    w.Send(s)
                Loop
            End Using
        Catch ex As IOException
        Catch ex As Exception
            Console.Error.WriteLine("connection failed: " & ex.ToString())
        Finally
            db?.Dispose()
        End Try
    End Sub

    ' RPC request: a stored procedure by name, or sp_executesql (ProcID 10) with statement, declarations, values.
    Private Function RunRpc(db As SqlRunner, data As Byte()) As BatchResult
        Dim name As String, args As New List(Of KeyValuePair(Of String, Object))
        Try
            Dim r As New TdsReader(data) With {.Pos = BitConverter.ToInt32(data, 0)}
            Dim n = r.U16()
            If n = &HFFFF Then
                Dim id = r.U16()
                ' Of the numbered system procedures only 10 is known here, so others such as
                ' sp_prepare become '#id' names and fail as unknown procedures, while SQL Server
                ' runs them.
                name = If(id = 10, "sp_executesql", "#" & id)
            Else
                name = r.Str(n)
            End If
            r.U16() ' option flags
            While r.Pos < data.Length AndAlso data(r.Pos) <> &HFF AndAlso data(r.Pos) <> &HFE AndAlso data(r.Pos) <> &H80
                Dim pn = r.Str(r.U8())
                r.U8() ' status flags
                args.Add(New KeyValuePair(Of String, Object)(pn, r.Value()))
            End While
        Catch ex As Exception
            Return New BatchResult With {.Err = New TSqlError(50000, ex.Message)}
        End Try
        If name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Dim ps As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            ' The declarations argument is skipped, so values keep the types they were sent with
            ' instead of the declared parameter types that SQL Server applies.
            For Each a In args.Skip(2)
                ps(If(a.Key.StartsWith("@"), a.Key, "@" & a.Key)) = a.Value
            Next
            Return db.RunBatch(If(args.Count > 0, CStr(args(0).Value), ""), ps)
        End If
        Return db.RunProc(name, args)
    End Function
End Module
