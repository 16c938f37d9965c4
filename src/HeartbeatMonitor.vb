' Watches three sources of liveness (a BHD pool, a Burst pool and a connected miner) by
' time-stamping matching traffic seen through the WithEvents servers and pools. Receive handlers
' only record the time and raise HeartBeat. A thread-pool timer started by Start then compares
' each time stamp with HeartBeatWarn and queues one localized message to ServerChan whenever a
' source changes between online and offline. The time stamps and online flags are shared between
' the receive handlers and the timer callback.
Imports System.Threading

Public Class HeartbeatMonitor
    Inherits MonitorBase

    ''' <summary>
    ''' The three servers are created here, so their Handles clauses are wired at construction;
    ''' BhdPool and BurstPool are wired only once something assigns them.
    ''' </summary>
    Public WithEvents BhdServer As AsynServer = New BhdServer()
    Public WithEvents BurstServer As AsynServer = New BurstServer()
    Public WithEvents Server As AsynServer = New AsynServer()
    Public WithEvents BhdPool As BhdPool
    Public WithEvents BurstPool As BurstPool

#Region "PulseDefine"
    ''' <summary>
    ''' A DateTime set to Nothing is DateTime.MinValue, so the elapsed time for an unseen source is
    ''' huge and counts as silent on every tick.
    ''' </summary>
    Private BhdHeartBeat As DateTime = Nothing
    Private BurstHeartBeat As DateTime = Nothing
    Private MinerHeartBeat As DateTime = Nothing
    Private BhdOnline As Boolean = False
    Private BurstOnline As Boolean = False
    Private MinerOnline As Boolean = False
    ''' <summary>
    ''' Set by the receive handlers: 2 for the coin-specific servers, 1 for the generic one.
    ''' </summary>
    Private Mode As Integer

    Public Delegate Sub HeartBeatDelegate(ByVal sender As Object, ByVal PoolType As POOL_TYPE)
    Public Event HeartBeat As HeartBeatDelegate

    ''' <summary>
    ''' Each subscriber is started on its own asynchronous call, so a slow handler does not hold up
    ''' the receive path that raised the event.
    ''' </summary>
    Public Sub OnHeartBeat(ByVal PoolType As POOL_TYPE)
        If HeartBeatEvent IsNot Nothing Then
            For Each Handler As HeartBeatDelegate In HeartBeatEvent.GetInvocationList()
                If Handler IsNot Nothing Then
                    Handler.BeginInvoke(Me, PoolType, New AsyncCallback(AddressOf HeartBeatHandlerCompleted), Handler)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' EndInvoke ends the asynchronous call; an exception thrown by the subscriber is raised again
    ''' here, on the callback thread.
    ''' </summary>
    Private Sub HeartBeatHandlerCompleted(ByVal ar As IAsyncResult)
        Dim Handler As HeartBeatDelegate = CType(ar.AsyncState, HeartBeatDelegate)
        Handler.EndInvoke(ar)
    End Sub

#End Region

    Private tmrHeartbeat As System.Threading.Timer
    Private tmrHeartbeatLock As New Object
    ''' <summary>
    ''' Silence threshold in seconds, compared against the time since each last heartbeat.
    ''' </summary>
    Private m_HeartBeatWarn As Integer
    Private m_ScanWarn As Integer

    Public Sub New(ByVal ServerChan As ServerChan, ByVal MinerName As String, ByVal Language As String)
        MyBase.New(ServerChan, MinerName, Language)
    End Sub

    Public Property HeartBeatWarn() As Integer
        Get
            Return m_HeartBeatWarn
        End Get
        Set(ByVal Value As Integer)
            m_HeartBeatWarn = Value
        End Set
    End Property

    Public Property ScanWarn() As Integer
        Get
            Return m_ScanWarn
        End Get
        Set(ByVal Value As Integer)
            m_ScanWarn = Value
        End Set
    End Property

    Private Sub BhdServerReceived(ByVal sender As Object, ByVal e As ReceivedEvent_Args) Handles BhdServer.Received
        Dim CommState As CommState = e.CommState
        Dim ReqData As String = CommState.ReqData.ToString
        Mode = 2
        ' A miner's getMiningInfo request counts as the miner's heartbeat and is also reported as
        ' a heartbeat for the BHD pool type.
        If ReqData.IndexOf("requestType=getMiningInfo") >= 0 Then
            MinerHeartBeat = Now
            OnHeartBeat(BhdPool.PoolType)
        End If
    End Sub

    Private Sub BurstServerReceived(ByVal sender As Object, ByVal e As ReceivedEvent_Args) Handles BurstServer.Received
        Dim CommState As CommState = e.CommState
        Dim ReqData As String = CommState.ReqData.ToString
        Mode = 2
        If ReqData.IndexOf("requestType=getMiningInfo") >= 0 Then
            MinerHeartBeat = Now
            OnHeartBeat(BurstPool.PoolType)
        End If
    End Sub

    ''' <summary>
    ''' The generic server updates only the miner time stamp and raises no HeartBeat event.
    ''' </summary>
    Private Sub ServerReceived(ByVal sender As Object, ByVal e As ReceivedEvent_Args) Handles Server.Received
        Dim CommState As CommState = e.CommState
        Dim ReqData As String = CommState.ReqData.ToString
        Mode = 1
        If ReqData.IndexOf("requestType=getMiningInfo") >= 0 Then
            MinerHeartBeat = Now
        End If
    End Sub

    Private Sub BhdPoolReceived(ByVal sender As Object, ByVal e As ReceivedEvent_Args) Handles BhdPool.Received
        Dim CommState As CommState = e.CommState
        Dim RspData As String = CommState.RspData.ToString
        Dim JsonObj As Jayrock.Json.JsonObject


        ' The greedy pattern captures from the first opening brace to the last closing brace on
        ' the same line, which skips any headers before the JSON body.
        Dim oReg As New System.Text.RegularExpressions.Regex("(?<JSON>{.+})")
        Dim oMatch As System.Text.RegularExpressions.Match = oReg.Match(RspData)

        If oMatch.Success Then
            JsonObj = Jayrock.Json.Conversion.JsonConvert.Import(oMatch.Groups("JSON").ToString)
            ' Only a response that carries generationSignature counts as a pool heartbeat; other
            ' JSON replies leave the time stamp unchanged.
            If JsonObj("generationSignature") IsNot Nothing Then
                BhdHeartBeat = Now
                OnHeartBeat(BhdPool.PoolType)
            End If
        End If
    End Sub

    Private Sub BurstPoolReceived(ByVal sender As Object, ByVal e As ReceivedEvent_Args) Handles BurstPool.Received
        Dim CommState As CommState = e.CommState
        Dim RspData As String = CommState.RspData.ToString
        Dim JsonObj As Jayrock.Json.JsonObject

        Dim oReg As New System.Text.RegularExpressions.Regex("(?<JSON>{.+})")
        Dim oMatch As System.Text.RegularExpressions.Match = oReg.Match(RspData)

        If oMatch.Success Then
            JsonObj = Jayrock.Json.Conversion.JsonConvert.Import(oMatch.Groups("JSON").ToString)
            If JsonObj("generationSignature") IsNot Nothing Then
                BurstHeartBeat = Now
                OnHeartBeat(BurstPool.PoolType)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Any WebSocket text that contains "heartbeat" refreshes the BHD time stamp.
    ''' </summary>
    Private Sub BhdPool_WebSocketReceived(sender As Object, e As String) Handles BhdPool.WebSocketReceived
        If e.IndexOf("heartbeat") >= 0 Then
            BhdHeartBeat = Now
            OnHeartBeat(BhdPool.PoolType)
        End If
    End Sub

    Private Sub TmrHeartbeat_Handler(ByVal State As Object)
        ' TryEnter makes a tick that overlaps a still-running earlier tick return at once instead
        ' of waiting.
        If Monitor.TryEnter(tmrHeartbeatLock) Then
            Try

                ' Example: with HeartBeatWarn = 300 and the last BHD signature 320 s ago, the
                ' source is silent. If it was marked online, it becomes offline and one warning is
                ' sent that includes the last heartbeat time.
                If Now.Subtract(BhdHeartBeat).TotalSeconds >= HeartBeatWarn Then
                    ' Messages go out only on a change of state, so a source that stays silent
                    ' across many ticks produces a single warning.
                    If BhdOnline = True Then
                        BhdOnline = False
                        Dim strTitle As String = String.Format(LocRM.GetString("strWarnPoolPulseTitle1"), "BHD", MinerName)
                        Dim strText As String = String.Format(LocRM.GetString("strWarnPoolPulseText1"), "BHD", MinerName, Utility.TimeText(HeartBeatWarn, LocRM), BhdHeartBeat)
                        ServerChan.EnQueue(strTitle, strText)
                    End If
                Else
                    ' The flags start as False, so the first tick after heartbeats begin sends a
                    ' back-online message for that source.
                    If BhdOnline = False Then
                        BhdOnline = True
                        Dim strTitle As String = String.Format(LocRM.GetString("strWarnPoolPulseTitle2"), "BHD", MinerName)
                        Dim strText As String = String.Format(LocRM.GetString("strWarnPoolPulseText2"), "BHD", MinerName)
                        ServerChan.EnQueue(strTitle, strText)
                    End If
                End If

                If Now.Subtract(BurstHeartBeat).TotalSeconds >= HeartBeatWarn Then
                    If BurstOnline = True Then
                        BurstOnline = False
                        Dim strTitle As String = String.Format(LocRM.GetString("strWarnPoolPulseTitle1"), "BURST", MinerName)
                        Dim strText As String = String.Format(LocRM.GetString("strWarnPoolPulseText1"), "BURST", MinerName, Utility.TimeText(HeartBeatWarn, LocRM), BurstHeartBeat)
                        ServerChan.EnQueue(strTitle, strText)
                    End If
                Else
                    If BurstOnline = False Then
                        BurstOnline = True
                        Dim strTitle As String = String.Format(LocRM.GetString("strWarnPoolPulseTitle2"), "BURST", MinerName)
                        Dim strText As String = String.Format(LocRM.GetString("strWarnPoolPulseText2"), "BURST", MinerName)
                        ServerChan.EnQueue(strTitle, strText)
                    End If
                End If

                ' The miner check uses the same threshold as the pools, but its messages come from
                ' the application-pulse strings.
                If Now.Subtract(MinerHeartBeat).TotalSeconds >= HeartBeatWarn Then
                    If MinerOnline = True Then
                        MinerOnline = False
                        Dim strTitle As String = String.Format(LocRM.GetString("strWarnAppPulseTitle1"), MinerName)
                        Dim strText As String = String.Format(LocRM.GetString("strWarnAppPulseText1"), MinerName, Utility.TimeText(HeartBeatWarn, LocRM), MinerHeartBeat)
                        ServerChan.EnQueue(strTitle, strText)
                    End If
                Else
                    If MinerOnline = False Then
                        MinerOnline = True
                        Dim strTitle As String = String.Format(LocRM.GetString("strWarnAppPulseTitle2"), MinerName)
                        Dim strText As String = String.Format(LocRM.GetString("strWarnAppPulseText2"), MinerName)
                        ServerChan.EnQueue(strTitle, strText)
                    End If
                End If

            Catch ex As Exception
                ' The logger is shared, so writes are serialized; the exception is swallowed so
                ' the timer keeps firing.
                SyncLock Logger
                    FileLogger.Write("HeartbeatMonitor::TmrHeartbeat_Handler", ex)
                End SyncLock
            End Try
            ' The lock is released after the Try block; the Catch absorbs the error, so an
            ' exception in the checks still reaches this release.
            Monitor.Exit(tmrHeartbeatLock)
        End If
    End Sub

    ''' <summary>
    ''' Reports the state from the most recent timer check, not the live time stamp, so it can lag
    ''' by up to one timer period.
    ''' </summary>
    Public Function IsBhdOnline() As Boolean
        Return BhdOnline
    End Function

    Public Overrides Sub Start()
        ' The first check runs 10 s after Start and then every 60 s, so an outage is reported up
        ' to about a minute after HeartBeatWarn is exceeded.
        tmrHeartbeat = New System.Threading.Timer(AddressOf TmrHeartbeat_Handler, Nothing, 10000, 60000)
    End Sub


End Class
