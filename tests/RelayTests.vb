Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Xunit

''' <summary>
''' A loopback listener standing in for a pool: it keeps each request head it is sent and answers
''' getMiningInfo with MiningJson and anything else with SubmitJson.
''' </summary>
Friend Class TestPool
    Implements IDisposable
    ''' <summary>
    ''' Port 0 lets the system pick a free port, which Port reads back for the code under test.
    ''' </summary>
    Private ReadOnly Listener As New TcpListener(IPAddress.Loopback, 0)
    ''' <summary>
    ''' Served requests are queued on the server thread and read by the test thread, so a concurrent
    ''' queue is used.
    ''' </summary>
    Public ReadOnly Requests As New Concurrent.ConcurrentQueue(Of String)

    Public Sub New(MiningJson As String, SubmitJson As String)
        Listener.Start()
        Dim Server As New Thread(Sub() Serve(MiningJson, SubmitJson)) With {.IsBackground = True}
        Server.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(Listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Private Sub Serve(MiningJson As String, SubmitJson As String)
        Try
            ' One connection is served at a time: read the request, reply, close, then accept the
            ' next.
            Do
                Using Client As TcpClient = Listener.AcceptTcpClient(), Stream As NetworkStream = Client.GetStream()
                    Dim Head As String = ""
                    Dim Buffer(1023) As Byte
                    Do
                        Dim Count As Integer = Stream.Read(Buffer, 0, Buffer.Length)
                        If Count = 0 Then Exit Do
                        Head &= Encoding.ASCII.GetString(Buffer, 0, Count)
                    Loop Until Head.Replace(vbCr, "").Contains(vbLf & vbLf)
                    Requests.Enqueue(Head)
                    ' The reply has no Content-Length, so its end is marked when the connection
                    ' closes at the end of the Using block.
                    Dim Reply As String = "HTTP/1.1 200 OK" & vbCrLf & "Content-Type: application/json" & vbCrLf & vbCrLf &
                        If(Head.Contains("requestType=getMiningInfo"), MiningJson, SubmitJson)
                    Dim Bytes As Byte() = Encoding.ASCII.GetBytes(Reply)
                    Stream.Write(Bytes, 0, Bytes.Length)
                End Using
            Loop
        Catch ex As SocketException
            ' The listener was stopped.
        End Try
    End Sub

    ''' <summary>
    ''' Stopping the listener makes the pending AcceptTcpClient throw a SocketException, which ends
    ''' Serve.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Stop()
    End Sub
End Class

Public Class RelayTests
    Private Const MiningJson As String = "{""height"":100,""generationSignature"":""ab"",""baseTarget"":400,""targetDeadline"":5000}"
    Private Const SubmitJson As String = "{""result"":""success"",""deadline"":77}"
    Private Const GetMiningInfo As String = "GET /burst?requestType=getMiningInfo HTTP/1.1"
    Private Const SubmitNonce As String = "POST /burst?requestType=submitNonce&accountId=7&nonce=9&deadline=1200000&blockheight=100 HTTP/1.1"

    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test begins with this fresh global
    ''' MySetting.
    ''' </summary>
    Public Sub New()
        MySetting = New Config With {.MinerName = "m1", .Capacity = 42}
        MySetting.BHD.BhdAccountKey = "KEY"
    End Sub

    Private Shared Function FreePort() As Integer
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        ' The port is released before it is returned so that the server under test can bind it.
        FreePort = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Listener.Stop()
    End Function

    ''' <summary>
    ''' Sends one request line as a miner does and reads the whole reply.
    ''' </summary>
    Private Shared Function Miner(Port As Integer, RequestLine As String) As String
        Using Client As New TcpClient("127.0.0.1", Port)
            ' ReadToEnd returns only when the server closes the connection; the 10 s timeout
            ' bounds that wait.
            Client.ReceiveTimeout = 10000
            Dim Bytes As Byte() = Encoding.ASCII.GetBytes(RequestLine & vbCrLf & "Host: 127.0.0.1" & vbCrLf & vbCrLf)
            Client.GetStream().Write(Bytes, 0, Bytes.Length)
            Using Reader As New IO.StreamReader(Client.GetStream(), Encoding.ASCII)
                Return Reader.ReadToEnd()
            End Using
        End Using
    End Function

    <Fact>
    Public Sub BurstPortRelaysBothRequestsToAPlainPool()
        Using Pool As New TestPool(MiningJson, SubmitJson)
            Dim Server As New BurstServer
            Dim Seen As New ManualResetEventSlim
            ' Received is raised once the relay has the getMiningInfo request; the test waits for
            ' it before sending the submission.
            AddHandler Server.Received, Sub(sender, e) If e.CommState.ReqData.ToString.StartsWith(GetMiningInfo) Then Seen.Set()
            Dim Port As Integer = FreePort()
            Server.Start("127.0.0.1", Port, New BurstPool("http://127.0.0.1:" & Pool.Port))

            Dim Reply As String = Miner(Port, GetMiningInfo)
            Assert.StartsWith("HTTP/1.1 200 OK", Reply)
            Assert.EndsWith(MiningJson, Reply)
            Assert.True(Seen.Wait(5000))
            Assert.EndsWith(SubmitJson, Miner(Port, SubmitNonce))

            Dim Requests As String() = Pool.Requests.ToArray
            ' The miner sent GET with a path, but the pool must receive a POST with an absolute
            ' URI, and the submitNonce parameters in the pool's order with secretPhrase empty.
            Assert.StartsWith("POST http://127.0.0.1:" & Pool.Port & "/burst?requestType=getMiningInfo HTTP/1.1", Requests(0))
            Assert.StartsWith("POST http://127.0.0.1:" & Pool.Port & "/burst?requestType=submitNonce&accountId=7&blockheight=100&nonce=9&secretPhrase=&deadline=1200000 HTTP/1.1", Requests(1))
        End Using
    End Sub

    <Fact>
    Public Sub HpoolGetsTheAccountHeaders()
        Using Pool As New TestPool(MiningJson, SubmitJson)
            Dim Server As New BhdServer
            Dim Port As Integer = FreePort()
            Server.Start("127.0.0.1", Port, New BhdPool("http://bhd.hpool.com") With {.Server = "127.0.0.1", .Port = Pool.Port})

            Assert.EndsWith(MiningJson, Miner(Port, GetMiningInfo))
            Assert.EndsWith(SubmitJson, Miner(Port, SubmitNonce))

            ' Every request to hpool, for mining info and for submissions alike, must carry the
            ' key and capacity from MySetting.
            For Each Request As String In Pool.Requests
                Assert.Contains("X-Account: KEY", Request)
                Assert.Contains("X-Capacity: 42", Request)
            Next
            Assert.Contains("requestType=submitNonce&accountId=7&blockheight=100&nonce=9", Pool.Requests.Last)
        End Using
    End Sub

    <Fact>
    Public Sub HdpoolSubmissionIsAnsweredByBhdPoolWithTheScaledDeadline()
        ' The base target and target deadline are those of the BHD chain in stubs/Hosts, whose
        ' pushed mining info this pool also gets when the stand-ins run.
        Dim HdpoolJson As String = "{""height"":100,""generationSignature"":""ab"",""baseTarget"":18325193796,""targetDeadline"":2592000}"
        Using Pool As New TestPool(HdpoolJson, SubmitJson)
            Dim Server As New BhdServer
            Dim Port As Integer = FreePort()
            Server.Start("127.0.0.1", Port, New BhdPool("http://hdminer.hdpool.com") With {.Server = "127.0.0.1", .Port = Pool.Port})

            Assert.EndsWith(HdpoolJson, Miner(Port, GetMiningInfo))
            ' The miner's raw deadline is 18325193796 × 3000 + 5 = 54975581388005; dividing by the
            ' base target gives 3000 with the remainder dropped, and the target deadline and
            ' height come from the mining info.
            Assert.EndsWith("{""result"":""success"",""deadline"":3000,""targetDeadline"":2592000,""height"":100,""requestProcessingTime"":0}",
                            Miner(Port, SubmitNonce.Replace("deadline=1200000", "deadline=" & 18325193796L * 3000 + 5)).TrimEnd())
            ' The submission is answered without reaching the pool, so the getMiningInfo request
            ' is the only one the pool sees.
            Assert.Single(Pool.Requests)
        End Using
    End Sub

    <Fact>
    Public Sub SharedPortSendsAFarSubmissionToBurstAndEachServerAnswersItsOwnMiner()
        ' The Burst pool reports height 5000 and the BHD pool height 100, so a submission at 5000
        ' is too far from the BHD height to count as BHD.
        Using BhdPoolStandIn As New TestPool(MiningJson, SubmitJson), BurstPoolStandIn As New TestPool(MiningJson.Replace("100", "5000"), SubmitJson)
            Dim BhdPool As New BhdPool("http://127.0.0.1:" & BhdPoolStandIn.Port)
            Dim Shared_ As New AsynServer
            Dim SharedPort As Integer = FreePort()
            Shared_.Start("127.0.0.1", SharedPort, BhdPool, New BurstPool("http://127.0.0.1:" & BurstPoolStandIn.Port))
            Dim Bhd As New BhdServer
            Dim BhdPort As Integer = FreePort()
            Bhd.Start("127.0.0.1", BhdPort, BhdPool)

            Assert.EndsWith(MiningJson, Miner(SharedPort, GetMiningInfo))
            Dim Reply As String = Miner(BhdPort, GetMiningInfo)
            ' The BhdServer sharing the same BhdPool must send back exactly one status line, not
            ' one for each server.
            Assert.Equal(1, Reply.Split({"HTTP/1.1 200 OK"}, StringSplitOptions.None).Length - 1)
            Assert.EndsWith(SubmitJson, Miner(SharedPort, SubmitNonce.Replace("blockheight=100", "blockheight=5000")))

            ' Both getMiningInfo requests reach the BHD pool, and the Burst pool receives only the
            ' submission.
            Assert.Equal(2, BhdPoolStandIn.Requests.Count)
            Assert.Contains("requestType=submitNonce", BurstPoolStandIn.Requests.Single)
        End Using
    End Sub

    <Fact>
    Public Sub UnknownRequestIsAnsweredWithAnError()
        Using Pool As New TestPool(MiningJson, SubmitJson)
            Dim Server As New BurstServer
            Dim Port As Integer = FreePort()
            Server.Start("127.0.0.1", Port, New BurstPool("http://127.0.0.1:" & Pool.Port))
            ' getBlocks is not a known request type, so it is answered with error 1 and nothing is
            ' sent to the pool.
            Assert.EndsWith("{""errorCode"":""1"",""errorDescription"":""Incorrect request""}", Miner(Port, "GET /burst?requestType=getBlocks HTTP/1.1"))
            Assert.Empty(Pool.Requests)
        End Using
    End Sub
End Class
