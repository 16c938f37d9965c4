' Stand-in for the outside hosts mivoVan names, all on this machine:
' - the BHD and BURST pools of the settings (the /burst API, each on its own chain),
' - bhd.hpool.com (socket.io polling with the BHD block's progress),
' - hdminer.hdpool.com (the pool's web socket, framed by hand),
' - sc.ftqq.com (ServerChan: each message is shown here),
' - app-versions.example (the version file, with the version given at start).
' The web hosts share one plain port, told apart by their Host header; stubs/start ends TLS in front
' of it.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json.Linq

Module Program
    Private ReadOnly Bhd As New Chain("BHD", 200000, 18325193796, 20)
    Private ReadOnly Burst As New Chain("BURST", 700000, 52000, 15)
    Private ReadOnly Sessions As New List(Of Stream)
    Private Sids As New HashSet(Of String)
    Private Version As String = "1.0.0.1"

    Sub Main(Args As String())
        If Args.Length > 0 Then Version = Args(0)
        Dim WebPort As Integer = If(Args.Length > 1, CInt(Args(1)), 80)
        Listen(8124, AddressOf ServeBhdPool)
        Listen(8732, AddressOf ServeBhdPool)
        Listen(8125, AddressOf ServeBurstPool)
        Listen(WebPort, AddressOf ServeWeb)
        AddHandler Bhd.NewBlock, AddressOf PushMiningInfo
        Console.WriteLine("Stand-ins ready: BHD pool on 8124 and 8732, BURST pool on 8125, web hosts on {0}, version {1}", WebPort, Version)
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Private Sub Listen(Port As Integer, Serve As Action(Of Stream, String))
        Dim Listener As New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Dim Acceptor As New Thread(Sub()
                                       Do
                                           Dim Client As TcpClient = Listener.AcceptTcpClient()
                                           ThreadPool.QueueUserWorkItem(Sub() Handle(Client, Serve))
                                       Loop
                                   End Sub) With {.IsBackground = True}
        Acceptor.Start()
    End Sub

    Private Sub Handle(Client As TcpClient, Serve As Action(Of Stream, String))
        Try
            Using Client
                Dim Stream As Stream = Client.GetStream()
                Dim Head As New StringBuilder
                Do
                    Dim B As Integer = Stream.ReadByte()
                    If B < 0 Then Return
                    Head.Append(ChrW(B))
                Loop Until Head.ToString.EndsWith(vbLf & vbLf) OrElse Head.ToString.EndsWith(vbLf & vbCrLf)
                Serve(Stream, Head.ToString)
            End Using
        Catch ex As IOException
            ' The peer went away.
        Catch ex As Exception
            Console.WriteLine("[stand-in] {0}", ex)
        End Try
    End Sub

    Private Function Header(Head As String, Name As String) As String
        For Each Line As String In Head.Split(ChrW(10))
            If Line.StartsWith(Name & ":", StringComparison.OrdinalIgnoreCase) Then Return Line.Substring(Name.Length + 1).Trim()
        Next
        Return ""
    End Function

    Private Function Query(Head As String) As Dictionary(Of String, String)
        Dim Target As String = Head.Split(" "c)(1)
        Dim Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If Target.Contains("?") Then
            For Each Pair As String In Target.Substring(Target.IndexOf("?") + 1).Split("&"c)
                Dim Parts As String() = Pair.Split({"="c}, 2)
                Values(Parts(0)) = If(Parts.Length > 1, Uri.UnescapeDataString(Parts(1).Replace("+", " ")), "")
            Next
        End If
        Return Values
    End Function

    Private Sub Reply(Stream As Stream, Status As String, ContentType As String, Body As String)
        Dim Data As Byte() = Encoding.UTF8.GetBytes(Body)
        Dim Text As String = String.Format("HTTP/1.1 {0}{3}Content-Type: {1}{3}Content-Length: {2}{3}Connection: close{3}{3}", Status, ContentType, Data.Length, vbCrLf)
        Dim HeadBytes As Byte() = Encoding.ASCII.GetBytes(Text)
        Stream.Write(HeadBytes, 0, HeadBytes.Length)
        Stream.Write(Data, 0, Data.Length)
    End Sub

    Private Sub ServeBhdPool(Stream As Stream, Head As String)
        ServePool(Bhd, Stream, Head)
    End Sub

    Private Sub ServeBurstPool(Stream As Stream, Head As String)
        ServePool(Burst, Stream, Head)
    End Sub

    ''' <summary>
    ''' The pool API: getMiningInfo, and submitNonce checked against the chain.
    ''' </summary>
    Private Sub ServePool(Chain As Chain, Stream As Stream, Head As String)
        Dim Values As Dictionary(Of String, String) = Query(Head)
        Dim Miner As String = Header(Head, "X-MinerName")
        Dim Account As String = Header(Head, "X-Account")
        Dim From As String = If(Miner = "", "", String.Format(" from {0} (X-Account {1})", Miner, If(Account = "", "none", "given")))
        Dim RequestType As String = If(Values.ContainsKey("requestType"), Values("requestType"), "")
        Select Case RequestType
            Case "getMiningInfo"
                Console.WriteLine("[{0} pool] getMiningInfo{1}", Chain.Name, From)
                Reply(Stream, "200 OK", "application/json", Chain.MiningInfo())
            Case "submitNonce"
                Dim Height, Deadline, Scaled As Long
                If Values.ContainsKey("blockheight") Then Long.TryParse(Values("blockheight"), Height) Else If Values.ContainsKey("height") Then Long.TryParse(Values("height"), Height)
                If Values.ContainsKey("deadline") Then Long.TryParse(Values("deadline"), Deadline)
                ' The deadline is taken as the miner sends it, and the nonce and account id are
                ' not checked, whereas a real Burst pool or wallet works out the deadline from the
                ' nonce itself. For example, on BURST a deadline of 5200000 divided by the base
                ' target 52000 scales to 100.
                Dim Refusal As String = Chain.Submit(Height, Deadline, Scaled)
                Console.WriteLine("[{0} pool] submitNonce{1}: nonce {2}, deadline {3}: {4}", Chain.Name, From, Values("nonce"), Scaled, If(Refusal, "accepted"))
                If Refusal Is Nothing Then
                    Reply(Stream, "200 OK", "application/json", String.Format("{{""result"":""success"",""deadline"":{0},""requestProcessingTime"":0}}", Scaled))
                Else
                    Reply(Stream, "200 OK", "application/json", String.Format("{{""result"":""failure"",""errorCode"":""1005"",""errorDescription"":""{0}""}}", Refusal))
                End If
            Case Else
                Reply(Stream, "400 Bad Request", "application/json", "{""errorCode"":""1"",""errorDescription"":""Incorrect request""}")
        End Select
    End Sub

    Private Sub ServeWeb(Stream As Stream, Head As String)
        Dim Host As String = Header(Head, "Host").Split(":"c)(0).ToLower()
        Dim Path As String = Head.Split(" "c)(1)
        Select Case Host
            Case "bhd.hpool.com"
                ServeHpool(Stream, Head)
            Case "hdminer.hdpool.com"
                ServeHdpool(Stream, Head)
            Case "sc.ftqq.com"
                Dim Values As Dictionary(Of String, String) = Query(Head)
                Dim Key As String = Path.Split("?"c)(0).TrimStart("/"c).Replace(".send", "")
                Console.WriteLine("[ServerChan] to {0}: {1}{2}    {3}", Key, If(Values.ContainsKey("text"), Values("text"), ""), vbLf, If(Values.ContainsKey("desp"), Values("desp").Replace(vbLf, vbLf & "    "), ""))
                ' Every key gets errno 0 here; the real ServerChan answers an unknown key with an
                ' error.
                Reply(Stream, "200 OK", "application/json", "{""errno"":0,""errmsg"":""success""}")
            Case "app-versions.example"
                If Path = "/mivovan/version.json" Then
                    Reply(Stream, "200 OK", "application/json", String.Format("{{""Version"":""{0}"",""Desc"":[""Version {0} is out."",""Published by the stand-in.""]}}", Version))
                Else
                    Reply(Stream, "404 Not Found", "text/plain", "Not found")
                End If
            Case Else
                Reply(Stream, "404 Not Found", "text/plain", "Unknown host " & Host)
        End Select
    End Sub

    ''' <summary>
    ''' socket.io polling: a handshake gives a sid, a poll with a known sid gives the BHD block's
    ''' progress.
    ''' </summary>
    Private Sub ServeHpool(Stream As Stream, Head As String)
        Dim Values As Dictionary(Of String, String) = Query(Head)
        If Not Values.ContainsKey("sid") Then
            Dim Sid As String = Guid.NewGuid.ToString("N").Substring(0, 20)
            SyncLock Sids
                Sids.Add(Sid)
            End SyncLock
            Dim Open As String = String.Format("0{{""sid"":""{0}"",""upgrades"":[],""pingInterval"":25000,""pingTimeout"":60000}}", Sid)
            Reply(Stream, "200 OK", "text/plain; charset=UTF-8", String.Format("{0}:{1}", Open.Length, Open))
            Return
        End If
        SyncLock Sids
            ' A sid is dropped after its first poll, so each handshake serves one poll only, and a
            ' second poll with that sid gets this error. A real socket.io session keeps its sid
            ' for every poll until it closes or times out.
            If Not Sids.Remove(Values("sid")) Then
                Reply(Stream, "400 Bad Request", "application/json", "{""code"":1,""message"":""Session ID unknown""}")
                Return
            End If
        End SyncLock
        Dim Message As String = String.Format("42[""miningInfo"",""{0}""]", Bhd.Progress().Replace("""", "\"""))
        Reply(Stream, "200 OK", "text/plain; charset=UTF-8", String.Format("{0}:{1}", Message.Length, Message))
    End Sub

    ''' <summary>
    ''' The hdpool web socket: the upgrade, then one JSON command per text frame, until either side ends
    ''' the session.
    ''' </summary>
    Private Sub ServeHdpool(Stream As Stream, Head As String)
        Dim Key As String = Header(Head, "Sec-WebSocket-Key")
        If Key = "" Then
            Reply(Stream, "400 Bad Request", "text/plain", "Web socket only")
            Return
        End If
        Dim Accept As String
        Using Sha As SHA1 = SHA1.Create()
            Accept = Convert.ToBase64String(Sha.ComputeHash(Encoding.ASCII.GetBytes(Key & "258EAFA5-E914-47DA-95CA-C5AB0DC85B11")))
        End Using
        Dim Upgrade As Byte() = Encoding.ASCII.GetBytes(String.Format("HTTP/1.1 101 Switching Protocols{1}Upgrade: websocket{1}Connection: Upgrade{1}Sec-WebSocket-Accept: {0}{1}{1}", Accept, vbCrLf))
        Stream.Write(Upgrade, 0, Upgrade.Length)
        Console.WriteLine("[hdpool] web socket open")
        SyncLock Sessions
            Sessions.Add(Stream)
        End SyncLock
        Try
            Do
                Dim Opcode As Integer
                Dim Payload As Byte() = ReadFrame(Stream, Opcode)
                If Payload Is Nothing OrElse Opcode = 8 Then Exit Do
                If Opcode = 9 Then WriteFrame(Stream, 10, Payload)
                If Opcode = 1 AndAlso Not Command(Stream, JObject.Parse(Encoding.UTF8.GetString(Payload))) Then Exit Do
            Loop
        Finally
            SyncLock Sessions
                Sessions.Remove(Stream)
            End SyncLock
            Console.WriteLine("[hdpool] web socket closed")
        End Try
    End Sub

    ''' <summary>
    ''' Answers one command; False when the session is ended, as a heartbeat without an account key
    ''' ends it: the refusal, then a close frame (1008).
    ''' </summary>
    Private Function Command(Stream As Stream, Cmd As JObject) As Boolean
        Dim Para As JObject = If(TryCast(Cmd("para"), JObject), New JObject)
        Select Case CStr(Cmd("cmd"))
            Case "mining_info"
                Send(Stream, "mining_info", Bhd.MiningInfo())
            Case "poolmgr.heartbeat"
                If CStr(Para("account_key")) = "" Then
                    Console.WriteLine("[hdpool] heartbeat from {0} without an account key: session closed", Para("miner_name"))
                    Send(Stream, "poolmgr.heartbeat", "{""code"":1,""msg"":""account_key missing""}")
                    WriteFrame(Stream, 8, {3, 240})
                    Return False
                End If
                Console.WriteLine("[hdpool] heartbeat from {0}, {1} GB", Para("miner_name"), Para("capacity"))
                Send(Stream, "poolmgr.heartbeat", "{""code"":0}")
            Case "poolmgr.submit_nonce"
                For Each Submission As JObject In Para("submit")
                    Dim Scaled As Long
                    Dim Refusal As String = Bhd.Submit(CLng(Submission("height")), CLng(Submission("deadline")), Scaled)
                    Console.WriteLine("[hdpool] submit_nonce from {0}: nonce {1}, deadline {2}: {3}", Para("miner_name"), Submission("nonce"), Scaled, If(Refusal, "accepted"))
                    Send(Stream, "poolmgr.submit_nonce", String.Format("{{""code"":{0},""msg"":""{1}""}}", If(Refusal Is Nothing, 0, 1), If(Refusal, "success")))
                Next
            Case Else
                Send(Stream, "error", "{""code"":1,""msg"":""unknown command""}")
        End Select
        Return True
    End Function

    Private Sub PushMiningInfo(sender As Object, e As EventArgs)
        SyncLock Sessions
            For Each Stream As Stream In Sessions.ToArray
                Try
                    Send(Stream, "poolmgr.mining_info", Bhd.MiningInfo())
                Catch ex As IOException
                    Sessions.Remove(Stream)
                End Try
            Next
        End SyncLock
    End Sub

    Private Sub Send(Stream As Stream, Cmd As String, Para As String)
        WriteFrame(Stream, 1, Encoding.UTF8.GetBytes(String.Format("{{""cmd"":""{0}"",""para"":{1}}}", Cmd, Para)))
    End Sub

    ''' <summary>
    ''' One whole frame from the client, unmasked; Nothing when the stream ends.
    ''' </summary>
    Private Function ReadFrame(Stream As Stream, ByRef Opcode As Integer) As Byte()
        ' The FIN bit and the reserved bits are ignored, so a message split into continuation
        ' frames is not joined, and an unmasked client frame is read with a zero mask. A web
        ' socket server that follows the standard reassembles fragments and closes the connection
        ' on an unmasked client frame.
        Dim First As Byte() = ReadExactly(Stream, 2)
        If First Is Nothing Then Return Nothing
        Opcode = First(0) And &HF
        Dim Length As Long = First(1) And &H7F
        If Length >= 126 Then
            Dim Extended As Byte() = ReadExactly(Stream, If(Length = 126, 2, 8))
            Length = 0
            For Each B As Byte In Extended
                Length = Length * 256 + B
            Next
        End If
        Dim Mask As Byte() = If((First(1) And &H80) <> 0, ReadExactly(Stream, 4), {0, 0, 0, 0})
        Dim Payload As Byte() = ReadExactly(Stream, CInt(Length))
        For i As Integer = 0 To Payload.Length - 1
            Payload(i) = Payload(i) Xor Mask(i Mod 4)
        Next
        Return Payload
    End Function

    Private Function ReadExactly(Stream As Stream, Count As Integer) As Byte()
        Dim Data(Count - 1) As Byte
        Dim Done As Integer = 0
        While Done < Count
            Dim N As Integer = Stream.Read(Data, Done, Count - Done)
            If N = 0 Then Return Nothing
            Done += N
        End While
        Return Data
    End Function

    Private Sub WriteFrame(Stream As Stream, Opcode As Integer, Payload As Byte())
        Dim Frame As New List(Of Byte) From {CByte(&H80 Or Opcode)}
        If Payload.Length < 126 Then
            Frame.Add(CByte(Payload.Length))
        Else
            Frame.AddRange({126, CByte(Payload.Length >> 8), CByte(Payload.Length And &HFF)})
        End If
        Frame.AddRange(Payload)
        SyncLock Stream
            Stream.Write(Frame.ToArray, 0, Frame.Count)
        End SyncLock
    End Sub
End Module
