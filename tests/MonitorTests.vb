Imports System.IO
Imports System.Resources
Imports Xunit

Public Class MonitorTests
    ''' <summary>
    ''' The subclass exists only to read back the protected LocRM; its Start does nothing, so
    ''' creating a probe starts no monitoring.
    ''' </summary>
    Private Class LanguageProbe
        Inherits MonitorBase

        Public Sub New(Language As String)
            MyBase.New(Nothing, "m1", Language)
        End Sub

        Public ReadOnly Property Manager As ResourceManager
            Get
                Return LocRM
            End Get
        End Property

        Public Overrides Sub Start()
        End Sub
    End Class

    <Fact>
    Public Sub OnlyEnSelectsEnglish()
        ' "EN" selects the English resources, while zh-CN and Nothing both fall back to Chinese.
        Assert.Equal("mivoVan.English", New LanguageProbe("EN").Manager.BaseName)
        Assert.Equal("mivoVan.Chinese", New LanguageProbe("zh-CN").Manager.BaseName)
        Assert.Equal("mivoVan.Chinese", New LanguageProbe(Nothing).Manager.BaseName)
    End Sub

    <Fact>
    Public Sub ScanMonitorNoticesWhenBurstSubmissionsResumeAndStop()
        MySetting = New Config With {.Verbose = True, .ScanWarn = 3}
        ' The log file is deleted first so that only this test's notices can satisfy the asserts.
        File.Delete(FileLogger.LogFile)
        Dim Monitor As New ScanMonitor(New ServerChan("m1", ""), "m1", "en") With {.ScanWarn = 3}
        Dim State As New CommState
        State.ReqData.Append("POST /burst?requestType=submitNonce&nonce=1 HTTP/1.1")
        ' A submitNonce request handed to BurstServer before Start is what should make the monitor
        ' report that BURST submissions resumed.
        Monitor.BurstServer.OnReceived(New ReceivedEvent_Args(State))
        Monitor.Start()
        ' 7.5 s is well beyond ScanWarn's 3 s, so the monitor should also report that BURST
        ' submissions stopped; no BHD request was made, so no BHD notice may appear.
        Threading.Thread.Sleep(7500)

        Dim Log As String = File.ReadAllText(FileLogger.LogFile)
        Assert.Contains("Title: m1: BURST submissions resumed, Message: m1 is submitting BURST deadlines again.", Log)
        Assert.Contains("Title: m1: BURST submissions stopped, Message: m1 has submitted no BURST deadline for 3 seconds;", Log)
        Assert.DoesNotContain("BHD submissions", Log)
    End Sub
End Class
