' A small stand-in for SQL Server (which can't be had here): it speaks TDS 7.4 to the program's SqlClient on
' 127.0.0.1 and hands the SQL to PostgreSQL 15 through Npgsql. This file: arguments, the start scripts, the
' listener, and one client connection (PRELOGIN, LOGIN7, SQL batch, RPC sp_executesql, attention).
'   SqlServerStandIn [port] [--pg "Host=…;Port=…;Username=…"] [--db name] [--script file.sql]…
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Npgsql

Module Program
    Private pgBase As String = "Host=127.0.0.1;Port=54330;Username=postgres;Pooling=false"
    Private ReadOnly ready As New HashSet(Of String)

    Sub Main(args As String())
        Dim port = 14330, db = "holzliste", scripts As New List(Of String)
        Dim i = 0
        While i < args.Length
            Select Case args(i)
                Case "--pg" : i += 1 : pgBase = args(i)
                Case "--db" : i += 1 : db = args(i)
                Case "--script" : i += 1 : scripts.Add(args(i))
                Case Else : port = Integer.Parse(args(i))
            End Select
            i += 1
        End While
        Dim failed = False
        Using conn = Open(db)
            Dim ex As New Executor(conn)
            For Each f In scripts
                Dim batches = Text.RegularExpressions.Regex.Split(File.ReadAllText(f), "^[ \t]*GO[ \t]*\r?$",
                    Text.RegularExpressions.RegexOptions.Multiline Or Text.RegularExpressions.RegexOptions.IgnoreCase)
                For Each b In batches
                    For Each k In Tokenize(b)
                        If k.Kind = TK.Word OrElse k.Kind = TK.QName Then Executor.SchemaCase.TryAdd(k.Text.ToLowerInvariant(), k.Text)
                    Next
                    Dim err = ex.RunBatch(b, New Dictionary(Of String, Object), New TdsWriter(), False)
                    If err IsNot Nothing Then Console.WriteLine("SCRIPT ERROR in " & f & ": " & err) : failed = True
                Next
                Using cmd As New NpgsqlCommand("SELECT tsql_sync_identities()", conn) : cmd.ExecuteNonQuery() : End Using
                Console.WriteLine("script done: " & f)
            Next
        End Using
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine($"listening on 127.0.0.1:{port}" & If(failed, " (with script errors)", ""))
        Do
            Dim client = listener.AcceptTcpClient()
            Dim th As New Thread(Sub() Call New Connection(client).Run()) With {.IsBackground = True}
            th.Start()
        Loop
    End Sub

    ''' <summary>Opens a PostgreSQL connection to the catalog, installing the T-SQL helpers there once.</summary>
    Public Function Open(catalog As String) As NpgsqlConnection
        Dim conn As New NpgsqlConnection(pgBase & ";Database=" & catalog.ToLowerInvariant())
        conn.Open()
        SyncLock ready
            If Not ready.Contains(catalog.ToLowerInvariant()) Then
                Using cmd As New NpgsqlCommand("SELECT count(*) FROM pg_proc WHERE proname = 'tsql_sync_identities'", conn)
                    If Convert.ToInt64(cmd.ExecuteScalar()) = 0 Then
                        Using c2 As New NpgsqlCommand(PgHelpers.Sql, conn) : c2.ExecuteNonQuery() : End Using
                    End If
                End Using
                ready.Add(catalog.ToLowerInvariant())
            End If
        End SyncLock
        Return conn
    End Function
End Module

Public Class Connection
    Private ReadOnly client As TcpClient
    Private ReadOnly ns As NetworkStream
    Private packetSize As Integer = 4096
    Private db As NpgsqlConnection
    Private ex As Executor

    Public Sub New(c As TcpClient)
        client = c : ns = c.GetStream() : c.NoDelay = True   ' each packet goes out in two writes; Nagle would hold the second back
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Integer, msg As Byte() = Nothing
                If Not ReadMessage(type, msg) Then Exit Do
                Select Case type
                    Case &H12 : Prelogin()
                    Case &H10 : Login(msg)
                    Case &H1 : Batch(msg)
                    Case &H3 : Rpc(msg)
                    ' An attention gets only a DONE with the attention bit. The batch has already
                    ' run to its end, because its reply is sent only after it finishes, whereas
                    ' SQL Server would cancel it. A transaction manager request gets a plain DONE
                    ' and starts or ends no transaction.
                    Case Else   ' attention (6), transaction manager (14): acknowledge
                        Console.WriteLine("packet type " & type & " acknowledged")
                        Dim w As New TdsWriter()
                        w.Done(&HFD, If(type = 6, TdsWriter.DONE_ATTN, 0), 0, 0)
                        w.Send(ns, packetSize)
                End Select
            Loop
        Catch e As Exception When TypeOf e Is IOException OrElse TypeOf e Is SocketException
        Catch e As Exception
            Console.WriteLine("connection error: " & e.ToString())
        Finally
            db?.Dispose()
            client.Close()
        End Try
    End Sub

    Private Function ReadFull(buf As Byte(), n As Integer) As Boolean
        Dim got = 0
        While got < n
            Dim r = ns.Read(buf, got, n - got)
            If r <= 0 Then Return False
            got += r
        End While
        Return True
    End Function

    ''' <summary>Reads packets up to the one marked end of message.</summary>
    Private Function ReadMessage(ByRef type As Integer, ByRef msg As Byte()) As Boolean
        Dim ms As New MemoryStream(), hdr(7) As Byte
        Do
            If Not ReadFull(hdr, 8) Then Return False
            type = hdr(0)
            Dim len = (CInt(hdr(2)) << 8) Or hdr(3)
            Dim body(len - 9) As Byte
            If Not ReadFull(body, len - 8) Then Return False
            ms.Write(body, 0, body.Length)
            If (hdr(1) And 1) = 1 Then Exit Do
        Loop
        msg = ms.ToArray()
        Return True
    End Function

    ''' <summary>
    ''' The reply always reports encryption as not supported, so a client that requires encryption
    ''' cannot connect, unlike SQL Server, which can offer TLS.
    ''' </summary>
    Private Sub Prelogin()
        ' options: VERSION, ENCRYPTION = NOT_SUP, INSTOPT, THREADID, MARS = off
        Dim data As New List(Of Byte())({New Byte() {16, 0, 3, &HE8, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}})
        Dim w As New TdsWriter(), off = data.Count * 5 + 1
        For k = 0 To data.Count - 1
            w.B(k) : w.B(off >> 8) : w.B(off) : w.B(0) : w.B(data(k).Length)
            off += data(k).Length
        Next
        w.B(&HFF)
        For Each d In data : w.Bytes(d) : Next
        w.Send(ns, packetSize)
    End Sub

    Private Shared Function U16(m As Byte(), p As Integer) As Integer
        Return m(p) Or (CInt(m(p + 1)) << 8)
    End Function

    ''' <summary>
    ''' The user name and password are never read, so any login succeeds. An empty database name
    ''' falls back to holzliste rather than to the login's default database.
    ''' </summary>
    Private Sub Login(m As Byte())
        Dim size = BitConverter.ToInt32(m, 8)
        Dim catalog = Encoding.Unicode.GetString(m, U16(m, 68), U16(m, 70) * 2)
        If catalog = "" Then catalog = "holzliste"
        Dim w As New TdsWriter()
        Try
            db = Program.Open(catalog)
            ex = New Executor(db)
        Catch e As Exception
            w.ErrorToken("Cannot open database """ & catalog & """ requested by the login. " & e.Message, 4060)
            w.Done(&HFD, TdsWriter.DONE_ERROR, 0, 0)
            w.Send(ns, packetSize)
            Return
        End Try
        w.EnvChange(1, catalog, "master")
        w.B(&HE3) : w.U16(1 + 1 + 5 + 1) : w.B(7) : w.B(5) : w.Bytes(TdsWriter.Collation) : w.B(0)
        w.LoginAck()
        If size >= 512 AndAlso size <= 32767 Then
            w.EnvChange(4, size.ToString(), packetSize.ToString())
            packetSize = size
        End If
        w.Done(&HFD, 0, 0, 0)
        w.Send(ns, packetSize)
        Console.WriteLine("login: database " & catalog)
    End Sub

    Private Shared Function SkipHeaders(m As Byte()) As Integer
        Return BitConverter.ToInt32(m, 0)   ' ALL_HEADERS: its total length comes first
    End Function

    Private Sub Batch(m As Byte())
        Dim p = SkipHeaders(m)
        Dim sql = Encoding.Unicode.GetString(m, p, m.Length - p)
        Dim w As New TdsWriter()
        ex.RunBatch(sql, New Dictionary(Of String, Object), w, False)
        w.FinishBatch()
        w.Send(ns, packetSize)
    End Sub

    ''' <summary>RPC: only sp_executesql (statement, declarations, then the named values).</summary>
    Private Sub Rpc(m As Byte())
        Dim p = SkipHeaders(m)
        Dim nameLen = U16(m, p) : p += 2
        Dim proc As String
        ' Procedure ids other than 10, and any named procedure other than sp_executesql, get error
        ' 2812, whereas SQL Server would run them.
        If nameLen = &HFFFF Then
            proc = If(U16(m, p) = 10, "sp_executesql", "#" & U16(m, p)) : p += 2
        Else
            proc = Encoding.Unicode.GetString(m, p, nameLen * 2) : p += nameLen * 2
        End If
        p += 2 ' option flags
        Dim values As New List(Of KeyValuePair(Of String, Object))
        While p < m.Length
            Dim nl = m(p) : p += 1
            Dim name = Encoding.Unicode.GetString(m, p, nl * 2) : p += nl * 2
            p += 1 ' status flags
            values.Add(New KeyValuePair(Of String, Object)(name, ReadValue(m, p)))
        End While
        Dim w As New TdsWriter()
        If Not proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) OrElse values.Count = 0 Then
            w.ErrorToken("Could not find stored procedure '" & proc & "'.", 2812)
            w.Done(&HFE, TdsWriter.DONE_ERROR, 0, 0)
        Else
            Dim params As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For k = 2 To values.Count - 1
                params(If(values(k).Key.StartsWith("@"), values(k).Key, "@" & values(k).Key)) = values(k).Value
            Next
            Dim err = ex.RunBatch(CStr(values(0).Value), params, w, True)
            w.B(&H79) : w.I32(If(err Is Nothing, 0, 1))
            w.Done(&HFE, If(err Is Nothing, 0, TdsWriter.DONE_ERROR), 0, 0)
        End If
        w.Send(ns, packetSize)
    End Sub

    ''' <summary>One typed value of an RPC parameter: TYPE_INFO, then the value. The program and its tests pass
    ''' strings (nvarchar) and bytes (varbinary), short or (max).</summary>
    Private Shared Function ReadValue(m As Byte(), ByRef p As Integer) As Object
        Dim type = m(p) : p += 1
        ' Only nvarchar and varbinary parameters are read. Any other type throws, and Run then
        ' logs a connection error and closes the connection instead of returning an error to the
        ' client.
        If type <> &HE7 AndAlso type <> &HA5 Then Throw New NotSupportedException("TDS parameter type 0x" & type.ToString("X2"))
        Dim maxLen = U16(m, p) : p += 2
        If type = &HE7 Then p += 5 ' collation
        Dim data As Byte()
        If maxLen = &HFFFF Then
            Dim total = BitConverter.ToInt64(m, p) : p += 8
            If total = -1 Then Return Nothing
            Dim ms As New MemoryStream()
            Do
                Dim chunk = BitConverter.ToInt32(m, p) : p += 4
                If chunk = 0 Then Exit Do
                ms.Write(m, p, chunk) : p += chunk
            Loop
            data = ms.ToArray()
        Else
            Dim len = U16(m, p) : p += 2
            If len = &HFFFF Then Return Nothing
            data = m.AsSpan(p, len).ToArray() : p += len
        End If
        Return If(type = &HE7, CObj(Encoding.Unicode.GetString(data)), data)
    End Function
End Class
