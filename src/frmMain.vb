Imports System.IO
Imports System.Net.NetworkInformation
Imports Jayrock.Json.Conversion

''' <summary>
''' Reads the settings, picks the network interface, starts the pools, servers and monitors, and
''' shows the BHD block's progress and each coin's heartbeat.
''' </summary>
Public Class frmMain
    ''' <summary>
    ''' Chinese until the settings say "en", as in MonitorBase.
    ''' </summary>
    Private LocRM As System.Resources.ResourceManager = My.Resources.Chinese.ResourceManager
    ''' <summary>
    ''' One ServerChan, built from the miner name and SCKEY, is shared by both monitors below.
    ''' </summary>
    Private ServerChan As ServerChan
    Private ScanMonitor As ScanMonitor
    Private WithEvents HeartbeatMonitor As HeartbeatMonitor
    Private WithEvents BhdGraber As New BhdGraber

    ''' <summary>
    ''' Settings come first, because the language, interface name, URLs and ports all come from
    ''' MySetting. The interface comes next, since every server binds to its IP; then the pools and
    ''' servers; the monitors and BhdGraber start last. A settings read that fails, or a cancelled
    ''' interface dialog, closes the form before anything starts.
    ''' </summary>
    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            MySetting = CType(JsonConvert.Import(GetType(Config), File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mivoVan.json"))), Config)
        Catch ex As Exception
            ' LocRM is still the Chinese one here, since the language is only known once the
            ' settings are read.
            MessageBox.Show(String.Format(LocRM.GetString("strConfErr"), ex.Message), Me.Text)
            Me.Close()
            Return
        End Try
        ' The comparison ignores case, so "EN" also switches to English; any other value, empty
        ' included, keeps Chinese.
        If String.Compare(MySetting.Language, "en", True) = 0 Then LocRM = My.Resources.English.ResourceManager

        Dim NICs As Dictionary(Of String, NetworkInterface) = NicUtil.FindNICs(MySetting.Network.NicName)
        Dim NIC As NetworkInterface = NICs.Values.FirstOrDefault
        ' Exactly one match for NicName is used without asking. None or several open the picker,
        ' and leaving it with anything but OK closes the form.
        If NICs.Count <> 1 Then
            Dim Dialog As New frmFindNIC With {.Language = MySetting.Language, .NICs = NicUtil.FindNICs("")}
            If Dialog.ShowDialog() <> DialogResult.OK Then
                Me.Close()
                Return
            End If
            NIC = Dialog.NIC
        End If
        Dim IP As String = NicUtil.GetIP4(NIC)

        ServerChan = New ServerChan(MySetting.MinerName, MySetting.SCKEY)
        ScanMonitor = New ScanMonitor(ServerChan, MySetting.MinerName, MySetting.Language) With {.ScanWarn = MySetting.ScanWarn}
        HeartbeatMonitor = New HeartbeatMonitor(ServerChan, MySetting.MinerName, MySetting.Language) With {.ScanWarn = MySetting.ScanWarn, .HeartBeatWarn = MySetting.HeartBeatWarn}

        Dim BhdPool As BhdPool = Nothing
        Dim BurstPool As BurstPool = Nothing
        If MySetting.BHD.BhdUrl <> "" Then
            BhdPool = New BhdPool(MySetting.BHD.BhdUrl)
            HeartbeatMonitor.BhdPool = BhdPool
            ' The pool is created and given to the heartbeat monitor even when its port is taken;
            ' only its own server is skipped, after a message naming the port.
            If WebUtil.IsPortAvailable(MySetting.BHD.BhdListenPort) Then
                Dim Server As New BhdServer
                Server.Start(IP, MySetting.BHD.BhdListenPort, BhdPool)
                ScanMonitor.BhdServer = Server
                HeartbeatMonitor.BhdServer = Server
            Else
                MessageBox.Show(String.Format(LocRM.GetString("strBhdPortOccupied"), MySetting.BHD.BhdListenPort), Me.Text)
            End If
        End If
        If MySetting.BURST.BurstUrl <> "" Then
            BurstPool = New BurstPool(MySetting.BURST.BurstUrl)
            HeartbeatMonitor.BurstPool = BurstPool
            If WebUtil.IsPortAvailable(MySetting.BURST.BurstListenPort) Then
                Dim Server As New BurstServer
                Server.Start(IP, MySetting.BURST.BurstListenPort, BurstPool)
                ScanMonitor.BurstServer = Server
                HeartbeatMonitor.BurstServer = Server
            Else
                MessageBox.Show(String.Format(LocRM.GetString("strBurstPortOccupied"), MySetting.BURST.BurstListenPort), Me.Text)
            End If
        End If
        ' The shared port takes whichever pools exist. With only BHD set, BurstPool is Nothing, so
        ' AsynServer sends both getMiningInfo and submitNonce to BHD; with only BURST set, both go
        ' to BURST.
        If (BhdPool IsNot Nothing OrElse BurstPool IsNot Nothing) AndAlso WebUtil.IsPortAvailable(MySetting.Network.ListenPort) Then
            Dim Server As New AsynServer
            Server.Start(IP, MySetting.Network.ListenPort, BhdPool, BurstPool)
            ScanMonitor.Server = Server
            HeartbeatMonitor.Server = Server
        End If

        ScanMonitor.Start()
        HeartbeatMonitor.Start()
        BhdGraber.Start()
    End Sub

    Private Sub BhdGraber_BhdProgress(sender As Object, e As BhdProgressEvent_Args) Handles BhdGraber.BhdProgress
        pbBhd.UIThread(Sub()
                           ' The value is kept within 0..Maximum, while the text still shows the
                           ' real elapsed seconds. With a Maximum of 300, an elapsed of 420 fills
                           ' the bar at 300, and a negative one shows 0.
                           pbBhd.Value = Math.Max(0, Math.Min(e.Elasped, pbBhd.Maximum))
                           pbBhd.Text = String.Format(LocRM.GetString("strBhdProgress"), e.Height, e.Elasped, e.BestDeadline)
                           pbBhd.Invalidate()
                       End Sub)
    End Sub

    Private Sub HeartbeatMonitor_HeartBeat(sender As Object, PoolType As POOL_TYPE) Handles HeartbeatMonitor.HeartBeat
        ' Only BURST_POOL lights picBurst; every other pool type, the BHD ones included, lights
        ' picBhd.
        Dim Picture As PictureBox = If(PoolType = POOL_TYPE.BURST_POOL, picBurst, picBhd)
        Picture.UIThread(Sub() Picture.Image = My.Resources.server_green)
    End Sub
End Class
