Imports System.IO
Imports System.Threading
Imports Xunit

''' <summary>
''' These reach the hosts the code names, served by the stand-ins that stubs/start brings up.
''' </summary>
Public Class HostTests
    ''' <summary>
    ''' Goes four directories up from the test binaries' folder to stubs/.run/hosts.log, the shared
    ''' log that the ServerChan test reads for lines carrying its own mark.
    ''' </summary>
    Private Shared ReadOnly HostsLog As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", ".run", "hosts.log")

    <Fact>
    Public Sub BhdGraberReadsTheBlockProgressFromHpool()
        Dim Graber As New BhdGraber
        Dim Progress As BhdProgressEvent_Args = Nothing
        Dim Seen As New ManualResetEventSlim
        AddHandler Graber.BhdProgress, Sub(sender, e)
                                           Progress = e
                                           Seen.Set()
                                       End Sub
        ' The handler is attached before Start so that the first progress event cannot be missed;
        ' Wait then allows up to 10 s for it.
        Graber.Start()
        Assert.True(Seen.Wait(10000))
        Assert.True(Progress.Height >= 200000)
        ' Elasped keeps its spelling from BhdProgressEvent_Args; the test expects it to be between
        ' 0 and 30 inclusive.
        Assert.InRange(Progress.Elasped, 0, 30)
    End Sub

    <Fact>
    Public Sub HdpoolSessionRaisesMiningInfoAndHeartbeats()
        ' MySetting is global state, so each test replaces it with a fresh Config before it builds
        ' the object under test.
        MySetting = New Config With {.MinerName = "host-test"}
        MySetting.BHD.BhdAccountKey = "host-test-key"
        Dim Pool As New BhdPool("http://hdminer.hdpool.com:8124")
        Dim Block As MiningInfo = Nothing
        Dim BlockSeen As New ManualResetEventSlim
        Dim HeartbeatSeen As New ManualResetEventSlim
        Dim Refusals As Integer
        AddHandler Pool.NewBlock, Sub(sender, e)
                                      Block = e
                                      BlockSeen.Set()
                                  End Sub
        AddHandler Pool.WebSocketReceived, Sub(sender, e)
                                               ' A message holding "code":0 counts as an answered
                                               ' heartbeat; Interlocked keeps the refusal count
                                               ' exact if handlers run on another thread.
                                               If e.Contains("""code"":0") Then HeartbeatSeen.Set()
                                               If e.Contains("account_key missing") Then Interlocked.Increment(Refusals)
                                           End Sub
        Assert.True(BlockSeen.Wait(10000))
        Assert.True(Block.height >= 200000)
        Assert.Equal(64, Block.generationSignature.Length)
        Assert.True(HeartbeatSeen.Wait(10000))

        ' Without the key the pool refuses the heartbeat and closes the session; the pool connects
        ' again and is refused again.
        MySetting.BHD.BhdAccountKey = ""
        ' Polls up to 40 × 500 ms = 20 s and stops as soon as two refusals have been seen.
        For i As Integer = 1 To 40
            If Refusals >= 2 Then Exit For
            Thread.Sleep(500)
        Next
        Assert.True(Refusals >= 2)
    End Sub

    <Fact>
    Public Sub ServerChanPushesQueuedAndVersionNotices()
        MySetting = New Config
        ' The "N" format gives 32 hex digits without dashes, so lines left in the shared log by
        ' earlier runs cannot satisfy this run's asserts.
        Dim Mark As String = Guid.NewGuid.ToString("N")
        Dim Chan As New ServerChan("miner-" & Mark, "KEY-" & Mark)
        Chan.EnQueue("title-" & Mark, "text")
        Dim Log As String = ""
        ' Polls the log up to 30 × 500 ms = 15 s until both the queued notice and the version
        ' notice addressed to this run's key appear.
        For i As Integer = 1 To 30
            Thread.Sleep(500)
            Log = File.ReadAllText(HostsLog)
            If Log.Contains("[ServerChan] to KEY-" & Mark & ": title-" & Mark) AndAlso Log.Contains("miner-" & Mark & " 发现新版本") Then Exit For
        Next
        Assert.Contains("[ServerChan] to KEY-" & Mark & ": title-" & Mark, Log)
        Assert.Contains("[ServerChan] to KEY-" & Mark & ": miner-" & Mark & " 发现新版本", Log)
    End Sub
End Class
