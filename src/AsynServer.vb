Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Listens for miners on one address and port and relays each request to a pool in the pool's own
''' dialect. On the shared port getMiningInfo goes to the BHD pool when there is one, and a
''' submission goes to the pool whose height it carries. A pool may serve several servers: each
''' answers only the miners it accepted itself.
''' </summary>
Public Class AsynServer
    Protected WithEvents BhdPool As BhdPool
    Protected WithEvents BurstPool As BurstPool
    Private Listener As Socket
    Private Waiting As New HashSet(Of CommState)
    ''' <summary>
    ''' The newest mining info of each pool, whose values go with every request to it.
    ''' </summary>
    Private BhdInfo As New MiningInfo
    Private BurstInfo As New MiningInfo

    Public Event Received As AsynClient.ReceivedDelegate

    ''' <summary>
    ''' Raised as AsynClient raises it: each handler on the thread pool, once the request head is
    ''' read.
    ''' </summary>
    Public Sub OnReceived(ByVal e As ReceivedEvent_Args)
        If ReceivedEvent IsNot Nothing Then
            For Each target As AsynClient.ReceivedDelegate In ReceivedEvent.GetInvocationList()
                target.BeginInvoke(Me, e, New AsyncCallback(AddressOf ReceivedHandlerCompleted), target)
            Next
        End If
    End Sub

    Private Sub ReceivedHandlerCompleted(ByVal ar As IAsyncResult)
        DirectCast(ar.AsyncState, AsynClient.ReceivedDelegate).EndInvoke(ar)
    End Sub

    Public Sub Start(ByVal IP As String, ByVal Port As Integer, ByVal BhdPool As BhdPool, ByVal BurstPool As BurstPool)
        Me.BhdPool = BhdPool
        Me.BurstPool = BurstPool
        Listener = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Listener.Bind(New IPEndPoint(IPAddress.Parse(IP), Port))
        Listener.Listen(100)
        Listener.BeginAccept(New AsyncCallback(AddressOf AcceptCallback), Nothing)
    End Sub

    Private Sub AcceptCallback(ByVal ar As IAsyncResult)
        Dim CommState As New CommState
        Try
            CommState.Miner = Listener.EndAccept(ar)
            Listener.BeginAccept(New AsyncCallback(AddressOf AcceptCallback), Nothing)
            CommState.MinerText = CommState.Miner.RemoteEndPoint.ToString
            CommState.Miner.BeginReceive(CommState.Buffer, 0, CommState.BufferSize, SocketFlags.None, _
                New AsyncCallback(AddressOf ReceiveCallback), CommState)
        Catch ex As Exception
            SyncLock mivoVan.Logger
                FileLogger.Write("AsynServer::AcceptCallback", ex)
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Reads the request head up to its blank line, then hands the request to its pool.
    ''' </summary>
    Private Sub ReceiveCallback(ByVal ar As IAsyncResult)
        Dim CommState As CommState = CType(ar.AsyncState, CommState)
        Try
            Dim bytesRead As Integer = CommState.Miner.EndReceive(ar)
            CommState.ReqData.Append(Encoding.ASCII.GetString(CommState.Buffer, 0, bytesRead))

            If bytesRead > 0 AndAlso CommState.ReqData.ToString.IndexOf(vbCrLf & vbCrLf) < 0 Then
                CommState.Miner.BeginReceive(CommState.Buffer, 0, CommState.BufferSize, SocketFlags.None, _
                    New AsyncCallback(AddressOf ReceiveCallback), CommState)
                Return
            End If

            Dim ReqData As String = CommState.ReqData.ToString
            OnReceived(New ReceivedEvent_Args(CommState))

            Dim Pool As AsynClient = ChoosePool(ReqData)
            If Pool Is Nothing Then
                Reply(CommState, Translator.ErrMessage(1, "Incorrect request"))
                Return
            End If

            Dim Info As MiningInfo = If(Pool Is BhdPool, BhdInfo, BurstInfo)
            CommState.BaseTarget = Info.baseTarget
            CommState.TargetDL = Info.targetDeadline
            CommState.Height = Info.height
            CommState.ReqData1 = Translate(Pool, ReqData)
            SyncLock Waiting
                Waiting.Add(CommState)
            End SyncLock
            Pool.StartClient(CommState)

        Catch ex As Exception
            SyncLock mivoVan.Logger
                FileLogger.Write("AsynServer::ReceiveCallback", ex)
            End SyncLock
            SyncLock Waiting
                Waiting.Remove(CommState)
            End SyncLock
            Reply(CommState, Translator.ErrMessage(1, "Incorrect request"))
        End Try
    End Sub

    Private Function ChoosePool(ByVal ReqData As String) As AsynClient
        If ReqData.IndexOf("requestType=getMiningInfo") >= 0 Then
            If BhdPool IsNot Nothing Then Return BhdPool
            Return BurstPool
        ElseIf ReqData.IndexOf("requestType=submitNonce") >= 0 Then
            If BhdPool IsNot Nothing AndAlso (BurstPool Is Nothing OrElse Utility.IsBhdNonce(ReqData, BhdInfo.height)) Then Return BhdPool
            Return BurstPool
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' An hpool pool gets the requests with its account headers; the others get the plain ones,
    ''' which Translator turns into a wallet's solo form where the port or a secretPhrase asks for it.
    ''' </summary>
    Private Function Translate(ByVal Pool As AsynClient, ByVal ReqData As String) As String
        Dim Hpool As Boolean = Pool Is BhdPool AndAlso BhdPool.PoolType = POOL_TYPE.BHD_HPOOL
        Dim Server As String = String.Format("{0}:{1}", Pool.Server, Pool.Port)

        If ReqData.IndexOf("requestType=getMiningInfo") >= 0 Then
            If Hpool Then Return Translator.getMiningInfo(MySetting.BHD.BhdAccountKey, MySetting.MinerName, MySetting.Capacity, Server)
            Return Translator.getMiningInfo(Pool.Server, Pool.Port)
        End If

        Dim KVs As Dictionary(Of String, String) = Translator.ToDictionary(ReqData)
        Dim Value = Function(Key As String) If(KVs.ContainsKey(Key), KVs(Key), "")
        Dim Deadline, Height As Long
        Long.TryParse(Value("deadline"), Deadline)
        If Not Long.TryParse(Value("blockheight"), Height) Then Long.TryParse(Value("height"), Height)

        If Hpool Then Return Translator.submitNonce(MySetting.BHD.BhdAccountKey, MySetting.MinerName, MySetting.Capacity, Server, Value("accountid"), Value("secretphrase"), Value("nonce"), Deadline, Height)
        Return Translator.submitNonce(Pool.Server, Pool.Port, Value("accountid"), Value("secretphrase"), Value("nonce"), Deadline, Height)
    End Function

    ''' <summary>
    ''' Every reply with a generationSignature is the pool's newest mining info. Only this server's
    ''' own miners are answered, each once.
    ''' </summary>
    Private Sub Pool_Received(ByVal sender As Object, ByVal e As ReceivedEvent_Args) Handles BhdPool.Received, BurstPool.Received
        Dim CommState As CommState = e.CommState
        Dim RspData As String = CommState.RspData.ToString
        Try
            If RspData.IndexOf("generationSignature") >= 0 Then
                If sender Is BhdPool Then BhdInfo = MiningInfo.Parse(RspData) Else BurstInfo = MiningInfo.Parse(RspData)
            End If
        Catch ex As Exception
            SyncLock mivoVan.Logger
                FileLogger.Write("AsynServer::Pool_Received", ex)
            End SyncLock
        End Try

        SyncLock Waiting
            If Not Waiting.Remove(CommState) Then Return
        End SyncLock
        Reply(CommState, Translator.mivoVanReply(RspData))
    End Sub

    Private Sub BhdPool_NewBlock(ByVal sender As Object, ByVal e As MiningInfo) Handles BhdPool.NewBlock
        BhdInfo = e
    End Sub

    Private Sub Reply(ByVal CommState As CommState, ByVal RspData As String)
        Try
            CommState.Miner.Send(Encoding.ASCII.GetBytes(RspData))
            CommState.Miner.Shutdown(SocketShutdown.Both)
            CommState.Miner.Close()
        Catch ex As Exception
            SyncLock mivoVan.Logger
                FileLogger.Write("AsynServer::Reply", ex)
            End SyncLock
        End Try
    End Sub
End Class

''' <summary>
''' The BHD port: every request goes to the BHD pool.
''' </summary>
Public Class BhdServer
    Inherits AsynServer

    Public Overloads Sub Start(ByVal IP As String, ByVal Port As Integer, ByVal BhdPool As BhdPool)
        Start(IP, Port, BhdPool, Nothing)
    End Sub
End Class

''' <summary>
''' The BURST port: every request goes to the BURST pool.
''' </summary>
Public Class BurstServer
    Inherits AsynServer

    Public Overloads Sub Start(ByVal IP As String, ByVal Port As Integer, ByVal BurstPool As BurstPool)
        Start(IP, Port, Nothing, BurstPool)
    End Sub
End Class
