' Watches two mining chains for nonce submissions and sends a notice when either goes quiet or
' resumes. MonitorMessage is a timestamped record of one sender's status within a group.
' IMonitorMessage_Comparer orders those records oldest first. ScanMonitor listens on three
' servers, and each request that contains requestType=submitNonce refreshes the last-submit time
' of BHD, BURST or both. A timer started by Start checks those times every five seconds and flips
' a per-chain online flag. It queues a notice through ServerChan only when a flag changes, so each
' outage and each recovery is reported once.
Imports System.Net.NetworkInformation
Imports System.Threading
Imports System.Threading.Timer
Imports Jayrock.Json
Imports System.Net.Sockets
Imports System.Text
Imports RsaLib

''' <summary>
''' Each message is stamped with local time at construction. App is "mivoVan" unless set later.
''' </summary>
Public Class MonitorMessage
    Private m_App As String
    Private m_Sender As String
    Private m_GroupName As String
    Private m_Cmd As String
    Private m_Data As String
    Private m_Capacity As Long
    Private m_TotalSeen As Integer
    Private m_TimeTicks As Long
    Private m_Online As Boolean

    Public Sub New()
        Me.New("", "", "", "")
    End Sub
    Public Sub New(Sender As String, GroupName As String, Cmd As String, Data As String)
        ' The shorter constructors default to Online True with zero Capacity and TotalSeen, and
        ' the parameterless one sets every text field to an empty string rather than Nothing.
        Me.New(Sender, GroupName, Cmd, Data, True, 0, 0)
    End Sub
    Public Sub New(Sender As String, GroupName As String, Cmd As String, Data As String, Online As Boolean, Capacity As Long, TotalSeen As Integer)
        m_Sender = Sender
        m_GroupName = GroupName
        m_Cmd = Cmd
        m_Data = Data
        m_App = "mivoVan"
        m_TimeTicks = Now.Ticks
        m_Online = Online
        m_Capacity = Capacity
        m_TotalSeen = TotalSeen
    End Sub

    Property App() As String
        Get
            Return m_App
        End Get
        Set(ByVal Value As String)
            m_App = Value
        End Set
    End Property

    Property Sender() As String
        Get
            Return m_Sender
        End Get
        Set(ByVal Value As String)
            m_Sender = Value
        End Set
    End Property

    Property GroupName() As String
        Get
            Return m_GroupName
        End Get
        Set(ByVal Value As String)
            m_GroupName = Value
        End Set
    End Property

    Property Cmd() As String
        Get
            Return m_Cmd
        End Get
        Set(ByVal Value As String)
            m_Cmd = Value
        End Set
    End Property

    Property Data() As String
        Get
            Return m_Data
        End Get
        Set(ByVal Value As String)
            m_Data = Value
        End Set
    End Property

    Property Capacity() As Long
        Get
            Return m_Capacity
        End Get
        Set(ByVal Value As Long)
            m_Capacity = Value
        End Set
    End Property

    Property TotalSeen() As Integer
        Get
            Return m_TotalSeen
        End Get
        Set(ByVal Value As Integer)
            m_TotalSeen = Value
        End Set
    End Property

    Property TimeTicks() As Long
        Get
            Return m_TimeTicks
        End Get
        Set(ByVal Value As Long)
            m_TimeTicks = Value
        End Set
    End Property

    Property Online() As Boolean
        Get
            Return m_Online
        End Get
        Set(ByVal Value As Boolean)
            m_Online = Value
        End Set
    End Property
End Class

Public Class IMonitorMessage_Comparer
    Implements System.Collections.Generic.IComparer(Of MonitorMessage)

    Function Compare(x As MonitorMessage, y As MonitorMessage) As Integer Implements IComparer(Of MonitorMessage).Compare
        ' Sorts oldest first by TimeTicks, and only equal ticks fall back to a culture-aware
        ' comparison of Sender, so two senders stamped in the same tick still get a fixed relative
        ' order.
        If x.TimeTicks < y.TimeTicks Then
            Return -1
        ElseIf x.TimeTicks > y.TimeTicks Then
            Return 1
        Else
            Return x.Sender.CompareTo(y.Sender)
        End If
    End Function
End Class

Public Class ScanMonitor
    Inherits MonitorBase

    ''' <summary>
    ''' The timer is held in a field so it stays referenced, and the lock object lets a tick be
    ''' skipped instead of overlapping a run that takes longer than the period.
    ''' </summary>
    Private tmrScanMonitor As Timer
    Private tmrScanMonitorLock As New Object()
    Public WithEvents BhdServer As AsynServer = New BhdServer
    Public WithEvents BurstServer As AsynServer = New BurstServer
    Public WithEvents Server As AsynServer = New AsynServer
    ''' <summary>
    ''' Both times start as Date.MinValue, so before the first submitNonce the elapsed time is huge,
    ''' and because the online flags start False that startup silence raises no offline notice.
    ''' </summary>
    Private BhdScanTime As Date = Nothing
    Private BhdScanOnline As Boolean = False
    Private BurstScanTime As Date = Nothing
    Private BurstScanOnline As Boolean = False
    Public Sub New(ServerChan As ServerChan, MinerName As String, Language As String)
        MyBase.New(ServerChan, MinerName, Language)
    End Sub

    Private m_ScanWarn As Integer
    Public Property ScanWarn() As Integer
        Get
            Return m_ScanWarn
        End Get
        Set(ByVal Value As Integer)
            m_ScanWarn = Value
        End Set
    End Property

    Public Overrides Sub Start()
        ' The first check runs one second after Start and then every five seconds, and nothing is
        ' checked before Start is called.
        tmrScanMonitor = New Timer(New TimerCallback(AddressOf TmrScanMonitor_Handler), Nothing, 1000, 5000)
    End Sub

    Private Sub BhdServer_Received(sender As Object, e As ReceivedEvent_Args) Handles BhdServer.Received
        Dim state As CommState = e.CommState
        Dim text As String = state.ReqData.ToString
        ' Only a request whose text contains requestType=submitNonce counts as a scan, and any
        ' other request leaves the timestamp unchanged.
        If text.IndexOf("requestType=submitNonce") >= 0 Then
            BhdScanTime = Now()
        End If
    End Sub

    Private Sub BurstServer_Received(sender As Object, e As ReceivedEvent_Args) Handles BurstServer.Received
        Dim state As CommState = e.CommState
        Dim text As String = state.ReqData.ToString
        If text.IndexOf("requestType=submitNonce") >= 0 Then
            BurstScanTime = Now()
        End If
    End Sub

    Private Sub Server_Received(sender As Object, e As ReceivedEvent_Args) Handles Server.Received
        Dim state As CommState = e.CommState
        Dim text As String = state.ReqData.ToString
        If text.IndexOf("requestType=submitNonce") >= 0 Then
            ' A submission seen by this server is credited to both chains.
            BhdScanTime = Now()
            BurstScanTime = Now()
        End If
    End Sub

    Private Sub TmrScanMonitor_Handler(ByVal State As Object)

        ' TryEnter returns at once if an earlier tick still holds the lock, so this tick is
        ' dropped rather than queued.
        If Monitor.TryEnter(tmrScanMonitorLock) Then
            Try
                ' TotalSeconds is rounded into a Long, so a last submit 700.4 s ago gives 700.
                Dim elasped As Long = Now.Subtract(BhdScanTime).TotalSeconds

                If elasped >= MySetting.ScanWarn Then
                    ' Going offline needs both conditions: with ScanWarn 600 and 700 s of silence,
                    ' a CurrentBHD.Elasped() of 650 reports it, while 750 does not and the flag
                    ' stays set until a later tick.
                    If CurrentBHD.Elasped() < elasped Then
                        If BhdScanOnline Then
                            ' The flag flips before the notice is queued, so later ticks in the
                            ' same outage stay silent.
                            BhdScanOnline = False
                            ' BHD 于 2017-09-04 22:34:23 停止领奖
                            Dim title As String = String.Format(LocRM.GetString("strWarnDLTitle1"), "BHD", Me.MinerName)
                            ' The text carries the threshold as readable time text and the
                            ' last-submit clock time in 12-hour form.
                            Dim text As String = String.Format(LocRM.GetString("strWarnDLText1"), "BHD", Me.MinerName, Utility.TimeText(Me.ScanWarn, LocRM), BhdScanTime.ToString("hh:mm:ss tt"))
                            ServerChan.EnQueue(title, text)
                        End If
                    End If
                Else
                    ' Recovery is reported on the first tick that falls within ScanWarn of a
                    ' submit, and that includes the first submission after startup.
                    If Not (BhdScanOnline) Then
                        BhdScanOnline = True
                        ' BHD 于 2017-09-04 22:34:23 再度开始领奖
                        Dim title As String = String.Format(LocRM.GetString("strWarnDLTitle2"), "BHD", Me.MinerName)
                        Dim text As String = String.Format(LocRM.GetString("strWarnDLText2"), "BHD", Me.MinerName)
                        ServerChan.EnQueue(title, text)
                    End If
                End If

                ' BURST runs the same state machine independently of the BHD result.
                elasped = Now.Subtract(BurstScanTime).TotalSeconds

                If elasped >= MySetting.ScanWarn Then
                    If CurrentBURST.Elasped() < elasped Then
                        If BurstScanOnline Then
                            BurstScanOnline = False
                            ' BURST 于 2017-09-04 22:34:23 停止领奖
                            Dim title As String = String.Format(LocRM.GetString("strWarnDLTitle1"), "BURST", Me.MinerName)
                            Dim text As String = String.Format(LocRM.GetString("strWarnDLText1"), "BURST", Me.MinerName, Utility.TimeText(Me.ScanWarn, LocRM), BurstScanTime.ToString("hh:mm:ss tt"))
                            ServerChan.EnQueue(title, text)
                        End If
                    End If
                Else
                    If Not (BurstScanOnline) Then
                        BurstScanOnline = True
                        ' BURST 于 2017-09-04 22:34:23 再度开始领奖
                        Dim title As String = String.Format(LocRM.GetString("strWarnDLTitle2"), "BURST", Me.MinerName)
                        Dim text As String = String.Format(LocRM.GetString("strWarnDLText2"), "BURST", Me.MinerName)
                        ServerChan.EnQueue(title, text)
                    End If
                End If
            Catch ex As Exception
                ' An error is logged under a lock on Logger and the tick ends, and both flags keep
                ' their values for the next tick.
                SyncLock Logger
                    FileLogger.Write("ScanMonitor::TmrScanMonitor_Handler", ex)
                End SyncLock
            End Try
            ' This is reached after a caught exception too, so the next tick can take the lock.
            Monitor.Exit(tmrScanMonitorLock)
        End If
    End Sub
End Class
