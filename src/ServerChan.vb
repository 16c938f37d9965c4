Imports System.Threading
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Queues title and body messages and pushes them to a remote push endpoint named by SCKEY. It also
''' checks a remote version file every hour and sends one notice when the version differs.
''' </summary>
Public Class ServerChan

    Private tmrNewVersion As Threading.Timer
    Private tmrNewVersionLock As New Object
    Private tmrQueue As Threading.Timer
    Private tmrQueueLock As New Object

    Private Messages As New List(Of WeiXinMessage)
    Private m_MinerName As String
    Private m_SCKEY As String
    Private m_NewVerSent As Boolean

    Public Sub New(MinerName As String, SCKEY As String)
        m_SCKEY = SCKEY
        m_MinerName = MinerName
        m_NewVerSent = False

        ' Both timers first fire after one second. The version check then repeats hourly and the
        ' queue drain every five seconds, on thread-pool threads, which is why the message list is
        ' always accessed under a lock.
        tmrNewVersion = New Threading.Timer(AddressOf TmrNewVersion_Handler, Nothing, 1000, 60 * 60 * 1000)
        tmrQueue = New Threading.Timer(AddressOf TmrQueue_Handler, Nothing, 1000, 5 * 1000)

    End Sub

    Public Property MinerName As String
        Get
            Return Me.m_MinerName
        End Get

        Set(value As String)
            Me.m_MinerName = value
        End Set
    End Property

    Public Property SCKEY As String
        Get
            Return Me.m_SCKEY
        End Get

        Set(value As String)
            m_SCKEY = value
        End Set
    End Property

    Public Property NewVerSent As Boolean
        Get
            Return Me.m_NewVerSent
        End Get

        Set(value As Boolean)
            Me.m_NewVerSent = value
        End Set
    End Property

    ''' <summary>
    ''' Network and parse errors are swallowed so the timer keeps running. Because a failed Send
    ''' also lands in the Catch, NewVerSent stays false and the notice is retried on the next hourly
    ''' tick.
    ''' </summary>
    Private Sub TmrNewVersion_Handler(State As Object)
        Dim ThisVer As String = My.Application.Info.Version.ToString
        ' Singleline lets the dot cross line breaks, so a JSON object spread over several lines is
        ' still cut out whole from the surrounding text.
        Dim Reg As Regex = New Regex("(?<RSP>{.+})", RegexOptions.Singleline)
        Dim ReqHeaders As Specialized.NameValueCollection
        Dim Uri As Uri
        Dim Match As Match
        Dim RspRaw As String
        Dim RspObj As Jayrock.Json.JsonObject

        ReqHeaders = New Specialized.NameValueCollection
        ReqHeaders.Add("Accept", "application/json;charset=utf-8")
        ReqHeaders.Add("Accept-Encoding", "gzip, deflate")
        ReqHeaders.Add("User-Agent", "Mozilla/5.0 (Windows NT 6.1; Trident/7.0; rv:11.0) like Gecko")
        ReqHeaders.Add("Host", "app-versions.example")

        Uri = New Uri("http://app-versions.example/mivovan/version.json")

        Try
            RspRaw = Encoding.UTF8.GetString(WebUtil.GET(Uri, ReqHeaders))

            Match = Reg.Match(RspRaw)
            If Match.Success Then
                RspRaw = Match.Groups("RSP").ToString
            End If

            RspObj = Jayrock.Json.Conversion.JsonConvert.Import(RspRaw)

            ' Any inequality counts as new, including a remote version older than this build.
            If ThisVer <> RspObj("Version").ToString Then
                Dim Title As String = String.Format("{0} 发现新版本", MinerName)
                Dim Desc As String = "发现新版本：" & RspObj("Version").ToString

                For Each Line As String In RspObj("Desc")
                    Desc &= vbCrLf & vbCrLf & Line
                Next

                ' The notice is sent directly rather than queued, and NewVerSent limits it to once
                ' per instance unless the property is reset.
                If NewVerSent = False Then
                    Send(Title, Desc)
                    NewVerSent = True
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub TmrQueue_Handler(State As Object)
        Dim Msg As WeiXinMessage = Nothing
        Dim FailedMsgs As New List(Of WeiXinMessage)


        ' TryEnter makes an overlapping tick return at once instead of waiting, so only one drain
        ' runs at a time.
        If Monitor.TryEnter(tmrQueueLock) Then
            ' The list lock is held only around list access, never across Send, so EnQueue is not
            ' blocked during network calls.
            SyncLock Messages
                Msg = Messages.FirstOrDefault
            End SyncLock

            While Msg IsNot Nothing
                Try
                    Send(Msg)
                    SyncLock Messages
                        Messages.Remove(Msg)
                        Msg = Messages.FirstOrDefault
                    End SyncLock
                Catch ex As Exception
                    ' A failed message is removed and set aside so the loop can move on. After the
                    ' pass, failures are appended to the end of the list and retried on the next
                    ' tick, with no limit on retries.
                    FailedMsgs.Add(Msg)
                    SyncLock Messages
                        Messages.Remove(Msg)
                        Msg = Messages.FirstOrDefault
                    End SyncLock
                End Try
            End While

            SyncLock Messages
                For Each Msg In FailedMsgs
                    Messages.Add(Msg)
                Next
            End SyncLock

            Monitor.Exit(tmrQueueLock)
        End If
    End Sub

    Protected Sub Send(Message As WeiXinMessage)
        Send(Message.Title, Message.Desc)
    End Sub


    ''' <summary>
    ''' The title is sent as "text" and the body as "desp". Exceptions reach the caller, which
    ''' decides whether to requeue them or ignore them.
    ''' </summary>
    Protected Sub Send(Title As String, Message As String)
        Dim Uri As Uri
        Dim ReqHeaders As Specialized.NameValueCollection
        Dim ReqData As Specialized.NameValueCollection

        ReqData = New Specialized.NameValueCollection
        ReqHeaders = New Specialized.NameValueCollection
        ReqHeaders.Add("Accept", "application/json, text/javascript, */*; q=0.01")
        ReqHeaders.Add("Accept-Language", "zh-CN")
        ReqHeaders.Add("User-Agent", "Mozilla/5.0 (Linux; Android 5.1.1; D6503 Build/23.4.A.1.232) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/49.0.2623.105 Mobile Safari/537.36")

        ReqData.Add("text", Title)
        ReqData.Add("desp", Message)
        Try
            Uri = New Uri(String.Format("https://sc.ftqq.com/{0}.send", SCKEY))
            WebUtil.POST(Uri, ReqHeaders, ReqData)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub EnQueue(Title As String, Message As String)
        If MySetting.Verbose Then
            SyncLock Logger
                FileLogger.Write("ServerChan::Enqueue", String.Format("Title: {0}, Message: {1}", Title, Message))
            End SyncLock
        End If

        Dim Msg As New WeiXinMessage(Title, Message)

        SyncLock Messages
            ' With a blank SCKEY, messages are still logged in verbose mode but never queued, so
            ' nothing is sent.
            If Not String.IsNullOrWhiteSpace(SCKEY) Then
                Messages.Add(Msg)
            End If
        End SyncLock

    End Sub
End Class

''' <summary>
''' A title and body pair that waits in the ServerChan queue until it is sent.
''' </summary>
Public Class WeiXinMessage
    Private m_Title As String
    Private m_Desc As String

    Public Sub New(Title As String, Desc As String)
        m_Title = Title
        m_Desc = Desc
    End Sub

    Property Title As String
        Get
            Return Me.m_Title
        End Get

        Set(value As String)
            Me.m_Title = value
        End Set
    End Property

    Property Desc As String
        Get
            Return Me.m_Desc
        End Get

        Set(value As String)
            Me.m_Desc = value
        End Set
    End Property
End Class
