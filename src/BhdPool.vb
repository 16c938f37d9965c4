' Pool clients built on AsynClient: BurstPool leaves every request to the base class, while
' BhdPool infers a pool type from the URL and, for hdpool.com, keeps a WebSocket to a fixed
' endpoint. A one-shot timer opens the socket after 100 ms and a periodic timer sends heartbeats.
' The receive loop raises WebSocketReceived for each message and NewBlock for mining info.
' StartClient turns submitNonce requests into socket commands and answers the caller with a
' locally built success response. The socket field is shared by the receive loop, the heartbeat
' and StartClient, and is replaced on each reconnect.
Imports System.Net.WebSockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Jayrock.Json
Imports Jayrock.Json.Conversion

''' <summary>
''' Adds nothing of its own; height, best deadline and elapsed value go to the base arguments
''' unchanged.
''' </summary>
Public Class BurstProgressEvent_Args
    Inherits BhdProgressEvent_Args

    Public Sub New(Height As Long, BestDeadline As Long, Elasped As Long)
        MyBase.New(Height, BestDeadline, Elasped)
    End Sub
End Class

''' <summary>
''' A BURST pool speaks the plain pool API, so AsynClient sends it the plain requests that the servers
''' translate, unchanged.
''' </summary>
Public Class BurstPool
    Inherits AsynClient

    Public Sub New(PoolUrl As String)
        MyBase.New(PoolUrl)
    End Sub

    ''' <summary>
    ''' Set once at construction and read-only, so a BurstPool always reports BURST_POOL.
    ''' </summary>
    Public ReadOnly Property PoolType As POOL_TYPE = POOL_TYPE.BURST_POOL
End Class

''' <summary>
''' Socket, timers and event plumbing only exist for BHD_HDPOOL; the other BHD types fall through to
''' AsynClient for every request.
''' </summary>
Public Class BhdPool
    Inherits AsynClient

    ''' <summary>
    ''' Replaced by StartHDPool on each connection; SendCmd locks on this instance so sends from the
    ''' timer and from StartClient do not overlap.
    ''' </summary>
    Dim client As ClientWebSocket
    Dim tmrStartSocket As Threading.Timer
    ''' <summary>
    ''' Both lock objects are taken with Monitor.TryEnter, so a timer tick that finds the previous
    ''' one still running is skipped rather than queued.
    ''' </summary>
    Dim tmrStartSocketLock As New Object
    Dim tmrHeartbeat As Threading.Timer
    Dim tmrHeartbeatLock As New Object

    Public Delegate Sub NewBlockDelegate(sender As Object, e As MiningInfo)
    Public Delegate Sub WebSocketReceivedDelegate(sender As Object, e As String)

    Public Event NewBlock As NewBlockDelegate
    Public Event WebSocketReceived As WebSocketReceivedDelegate

    ''' <summary>
    ''' Each subscriber is started separately with BeginInvoke, so a slow handler cannot stall the
    ''' receive loop; handlers may run concurrently and in any order.
    ''' </summary>
    Public Sub OnNewBlock(e As MiningInfo)
        If NewBlockEvent IsNot Nothing Then
            For Each d As [Delegate] In NewBlockEvent.GetInvocationList()
                Dim Handler As NewBlockDelegate = CType(d, NewBlockDelegate)
                If Handler IsNot Nothing Then
                    Handler.BeginInvoke(Me, e, AddressOf NewBlockHandlerCompleted, Handler)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' The delegate passed as async state lets the callback call EndInvoke on the same instance,
    ''' which completes the call and rethrows any handler exception on the callback thread.
    ''' </summary>
    Private Sub NewBlockHandlerCompleted(ar As IAsyncResult)
        Dim Handler As NewBlockDelegate = CType(ar.AsyncState, NewBlockDelegate)
        Handler.EndInvoke(ar)
    End Sub

    Public Sub OnWebSocketReceived(e As String)
        If WebSocketReceivedEvent IsNot Nothing Then
            For Each d As [Delegate] In WebSocketReceivedEvent.GetInvocationList()
                Dim Handler As WebSocketReceivedDelegate = CType(d, WebSocketReceivedDelegate)
                If Handler IsNot Nothing Then
                    Handler.BeginInvoke(Me, e, AddressOf WebSocketReceivedHandlerCompleted, Handler)
                End If
            Next
        End If
    End Sub

    Private Sub WebSocketReceivedHandlerCompleted(ar As IAsyncResult)
        Dim Handler As WebSocketReceivedDelegate = CType(ar.AsyncState, WebSocketReceivedDelegate)
        Handler.EndInvoke(ar)
    End Sub

    ''' <summary>
    ''' Only the first successful connection sends a mining_info request; reconnects rely on what
    ''' the pool pushes.
    ''' </summary>
    Dim FirstInit As Boolean = True

    Sub New(PoolUrl As String)
        MyBase.New(PoolUrl)
        m_PoolType = GetPoolType(PoolUrl)
        If PoolType = POOL_TYPE.BHD_HDPOOL Then
            ' The socket opens about 100 ms after construction, and heartbeats start at 3 s and
            ' repeat every 5 s; a heartbeat before the socket is open is dropped by SendCmd.
            tmrStartSocket = New Threading.Timer(AddressOf TmrStartSocket_Handler, Nothing, 100, Timeout.Infinite)
            tmrHeartbeat = New Threading.Timer(AddressOf TmrHeartbeat_Handler, Nothing, 3000, 5000)
        End If
    End Sub

    ''' <summary>
    ''' Case-sensitive substring tests in this order; "pool.hdpool.com" gives BHD_HDPOOL, and any
    ''' URL matching neither, such as "HDPOOL.COM", becomes BHD_HDPROXY.
    ''' </summary>
    Private Function GetPoolType(Server As String) As POOL_TYPE
        If Server.IndexOf("hpool.com") >= 0 Then
            Return POOL_TYPE.BHD_HPOOL
        ElseIf Server.IndexOf("hdpool.com") >= 0 Then
            Return POOL_TYPE.BHD_HDPOOL
        Else
            Return POOL_TYPE.BHD_HDPROXY
        End If
    End Function

    Dim m_PoolType As POOL_TYPE
    ''' <summary>
    ''' Setting this later does not create or stop the timers, which are decided only in the
    ''' constructor.
    ''' </summary>
    Public Property PoolType As POOL_TYPE
        Set(value As POOL_TYPE)
            m_PoolType = value
        End Set
        Get
            Return m_PoolType
        End Get
    End Property

    ''' <summary>
    ''' The empty-key check matters because String.Replace throws on an empty search string; every
    ''' occurrence of the key becomes "***" before logging.
    ''' </summary>
    Private Function MaskAccountKey(Text As String) As String
        Dim Key As String = MySetting.BHD.BhdAccountKey
        If String.IsNullOrEmpty(Key) OrElse String.IsNullOrEmpty(Text) Then Return Text
        Return Text.Replace(Key, "***")
    End Function

    ''' <summary>
    ''' Blocks the calling thread until the send finishes; if there is no socket or it is not Open,
    ''' the command is dropped without error.
    ''' </summary>
    Private Sub SendCmd(Cmd As String, Token As CancellationToken)
        Dim bCmd As Byte() = Encoding.UTF8.GetBytes(Cmd)
        If client IsNot Nothing Then
            SyncLock client
                If client.State = Net.WebSockets.WebSocketState.Open Then
                    client.SendAsync(New ArraySegment(Of Byte)(bCmd), WebSocketMessageType.Text, True, Token).Wait()
                End If
            End SyncLock
        End If
    End Sub

    Private Sub TmrHeartbeat_Handler(State As Object)
        Dim TS As New CancellationTokenSource
        Dim Token As CancellationToken = TS.Token

        ' Doubled braces are literal braces for String.Format; values are inserted unescaped, and
        ' capacity is unquoted, so it must format as a JSON number.
        Dim HeartbeatCmd As String = "{{""cmd"":""poolmgr.heartbeat"", ""para"": {{""account_key"":""{0}"",""miner_name"":""{1}"",""miner_mark"":""{2}"",""capacity"":{3}}}}}"
        If Monitor.TryEnter(tmrHeartbeatLock) Then
            Try
                HeartbeatCmd = String.Format(HeartbeatCmd, MySetting.BHD.BhdAccountKey, MySetting.MinerName, "mivoVan/" & My.Application.Info.Version.ToString, MySetting.Capacity)
                If MySetting.Verbose Then
                    SyncLock Logger
                        FileLogger.Write("BhdPool::TmrHeartbeat_Handler", MaskAccountKey(HeartbeatCmd))
                    End SyncLock
                End If
                SendCmd(HeartbeatCmd, Token)
            Catch ex As Exception
                ' Aborting the socket moves it out of the Open state, which ends StartHDPool's
                ' loop and schedules a reconnect from its catch.
                TS.Cancel()
                client.Abort()
                SyncLock Logger
                    FileLogger.Write("BhdPool::TmrHeartbeat_Handler", ex)
                End SyncLock
            End Try
            ' Placed after the Try, so the lock is released whether or not the send failed.
            Monitor.Exit(tmrHeartbeatLock)
        End If
    End Sub

    Private Sub TmrStartSocket_Handler(State As Object)
        ' The field now holds a timer that never fires; the reconnect path in StartHDPool creates
        ' the next one-shot timer.
        tmrStartSocket = New Threading.Timer(AddressOf TmrStartSocket_Handler, Nothing, Timeout.Infinite, Timeout.Infinite)
        ' StartHDPool is an Async Sub and returns at its first Await, so this lock covers only the
        ' connect and first send, not the receive loop.
        If Monitor.TryEnter(tmrStartSocketLock) Then
            StartHDPool()
            Monitor.Exit(tmrStartSocketLock)
        End If
    End Sub

    Public Overrides Sub StartClient(CommState As CommState)
        Dim ReqData1 As String = CommState.ReqData1
        Dim TS As New CancellationTokenSource
        Dim Token As CancellationToken = TS.Token

        ' Requests containing neither marker are not forwarded and get no response.
        If ReqData1.IndexOf("requestType=getMiningInfo") >= 0 Then
            MyBase.StartClient(CommState)
        ElseIf ReqData1.IndexOf("requestType=submitNonce") >= 0 Then
            Select Case PoolType
                Case POOL_TYPE.BHD_HDPOOL
                    Dim KVs As Dictionary(Of String, String) = Translator.ToDictionary(CommState.ReqData1)
                    Dim nonce_submission As String = Translator.submitNonce(MySetting.BHD.BhdAccountKey, MySetting.Capacity, MySetting.MinerName, KVs)
                    SendCmd(nonce_submission, Token)
                    If MySetting.Verbose Then
                        SyncLock Logger
                            FileLogger.Write("BhdPool::StartClient", MaskAccountKey(nonce_submission))
                        End SyncLock
                    End If

                    ' Built locally without waiting for the pool, so success is reported whatever
                    ' the pool decides. With deadline 1200000 and BaseTarget 50000, the reported
                    ' deadline is 24.
                    Dim RspData As String = "{{""result"":""success"",""deadline"":{0},""targetDeadline"":{1},""height"":{2},""requestProcessingTime"":0}}"
                    Dim height As Integer
                    ' blockheight takes precedence; if neither key is present the lookup throws.
                    If KVs.ContainsKey("blockheight") Then
                        height = KVs("blockheight")
                    Else
                        height = KVs("height")
                    End If
                    RspData = String.Format(RspData, Math.Floor(KVs("deadline") / CommState.BaseTarget), CommState.TargetDL, height)
                    ' Cleared so that only the synthesized line reaches the received handlers.
                    CommState.RspData.Clear()
                    CommState.RspData.AppendLine(RspData)
                    OnReceived(New ReceivedEvent_Args(CommState))
                Case Else
                    MyBase.StartClient(CommState)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Runs as a fire-and-forget Async Sub. It loops until the socket leaves the Open state or an
    ''' exception occurs; either way the socket is dropped and a reconnect scheduled.
    ''' </summary>
    Private Async Sub StartHDPool()
        Dim TS As New CancellationTokenSource
        Dim Token As CancellationToken = TS.Token
        Try
            client = New ClientWebSocket
            ' The endpoint is fixed and does not depend on PoolUrl; Wait blocks until connected,
            ' and a failure is caught below.
            client.ConnectAsync(New Uri("wss://hdminer.hdpool.com"), Token).Wait()
            If FirstInit Then
                Dim Cmd As String = "{""cmd"":""mining_info"", ""para"":{}}"
                SendCmd(Cmd, Token)
                FirstInit = False
            End If
            ' Collects fragments of one message across receives; SetLength(0) resets it once a
            ' message is complete.
            Dim Message As New IO.MemoryStream
            While client.State = WebSocketState.Open
                ' Each receive reads at most 10240 bytes; a message is gathered up to its end.
                Dim bBuf(10239) As Byte
                Dim Result As WebSocketReceiveResult = Await client.ReceiveAsync(New ArraySegment(Of Byte)(bBuf), Token)
                ' Binary and close frames are skipped; a close frame changes the state and ends
                ' the loop.
                If Result.MessageType = WebSocketMessageType.Text Then
                    Message.Write(bBuf, 0, Result.Count)
                    If Not Result.EndOfMessage Then Continue While
                    Dim RspData As String = Encoding.UTF8.GetString(Message.ToArray)
                    Message.SetLength(0)
                    If MySetting.Verbose Then
                        SyncLock Logger
                            FileLogger.Write("BhdPool::StartHDPool", RspData)
                        End SyncLock
                    End If

                    ' The greedy match spans from the first "{" to the last "}" on one line,
                    ' dropping any text around the JSON.
                    Dim rg As New Regex("(?<RSP>{.+})")
                    Dim m As Match = rg.Match(RspData)
                    If m.Success Then
                        RspData = m.Groups("RSP").ToString
                        ' Subscribers get the raw JSON before parsing, so they see it even if
                        ' parsing then throws and forces a reconnect.
                        OnWebSocketReceived(RspData)
                        Dim JsonRSP As JsonObject = JsonConvert.Import(RspData)
                        Dim Cmd As String = JsonRSP("cmd").ToString
                        Select Case Cmd
                            ' Heartbeat replies need no action.
                            Case "poolmgr.heartbeat"

                            Case "poolmgr.mining_info", "mining_info"
                                ' Both command names carry the block data in para, which is parsed
                                ' and raised asynchronously.
                                OnNewBlock(MiningInfo.Parse(JsonRSP("para").ToString))
                            Case Else
                                Debug.Print(Cmd)
                        End Select
                    End If

                End If
            End While
            ' Thrown so that a normal close goes through the same cleanup and reconnect as a
            ' failure.
            Throw New WebSocketException(String.Format("The pool closed the web socket: {0} {1}", client.CloseStatus, client.CloseStatusDescription))
        Catch ex As Exception
            TS.Cancel()
            client.Abort()
            client.Dispose()
            SyncLock Logger
                FileLogger.Write("BhdPool::StartHDPool", ex)
            End SyncLock
            ' Retries 3 s later; because FirstInit is now False, the new connection does not ask
            ' for mining info.
            tmrStartSocket = New Threading.Timer(AddressOf TmrStartSocket_Handler, Nothing, 3000, Timeout.Infinite)
        End Try
    End Sub

End Class
