' Polls the bhd.hpool.com socket.io polling endpoint once a second and passes the current block's
' height, best deadline and elapsed value to subscribers. Start creates a timer, and each tick
' first gets a new session id from GetSid. It then uses that id in GetCurrentBlock to fetch the
' miningInfo payload and parse it into a CurrentBlock. The result is stored in CurrentBHD under a
' lock and handed to OnBhdProgress, which runs each subscribed handler asynchronously. A failure
' in a tick is printed to the debug output, and the next tick simply tries again.
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Jayrock.Json.Conversion
Imports System.Collections.Specialized
Imports System.Text

Public Class BhdProgressEvent_Args
    Public Property Height As Long
    Public Property BestDeadline As Long
    Public Property Elasped As Long
    Public Sub New(Height As Long, BestDeadline As Long, Elasped As Long)
        Me.Height = Height
        Me.BestDeadline = BestDeadline
        Me.Elasped = Elasped
    End Sub
End Class

''' <summary>
''' The block read from the hpool site: Import fills it from the miningInfo payload by member name.
''' </summary>
Public Class CurrentBlock
    Public Property Height As Long
    Public Property BestDeadline As Long
    Public Property Elasped As Long
End Class

Public Class BhdGraber
    Public Delegate Sub BhdProgressDelegate(sender As Object, e As BhdProgressEvent_Args)
    Public Event BhdProgress As BhdProgressDelegate
    Private tmrGrab As System.Threading.Timer
    ''' <summary>
    ''' A running tick holds this lock, and TryEnter on it makes a tick that fires while the
    ''' previous one still runs skip its work instead of queueing behind it.
    ''' </summary>
    Private tmrGrabLock As New Object
    Public Sub OnBhdProgress(e As BhdProgressEvent_Args)
        If (BhdProgressEvent IsNot Nothing) Then
            For Each handler As BhdProgressDelegate In BhdProgressEvent.GetInvocationList
                If Not handler Is Nothing Then
                    ' Each handler is started separately with BeginInvoke, so a slow subscriber
                    ' delays neither the timer thread nor the other handlers; the handler is
                    ' passed as state so the callback can finish the call.
                    handler.BeginInvoke(Me, e, AddressOf BhdProgressHandlerCompleted, handler)
                End If
            Next
        End If
    End Sub
    Private Sub BhdProgressHandlerCompleted(ar As IAsyncResult)
        Dim handler = CType(ar.AsyncState, BhdProgressDelegate)
        ' EndInvoke completes the asynchronous call, and an exception thrown by the handler
        ' resurfaces here.
        handler.EndInvoke(ar)
    End Sub

    Private Sub TmrGrab_Handler(State As Object)
        If Monitor.TryEnter(tmrGrabLock) Then
            Try
                ' A fresh session id is requested on every tick, so each tick makes two requests.
                Dim sid As String = GetSid()
                Dim blk = GetCurrentBlock(sid)
                SyncLock CurrentBHD
                    CurrentBHD = blk
                    OnBhdProgress(New BhdProgressEvent_Args(blk.Height, blk.BestDeadline, blk.Elasped))
                End SyncLock
            Catch ex As Exception
                Debug.Print(ex.StackTrace)
            End Try

            ' This is reached both after success and after a caught failure, so the lock is
            ' released either way.
            Monitor.Exit(tmrGrabLock)
        End If
    End Sub

    Private Function GetSid() As String
        Dim ReceiveHeader As New NameValueCollection
        ReceiveHeader.Add("Accept", "text/html,application/xhtml+xml,application/xml")
        ReceiveHeader.Add("Accept-Encoding", "gzip, deflate")
        ReceiveHeader.Add("User-Agent", "Mozilla/5.0 (Windows NT 6.1; Trident/7.0; rv:11.0) like Gecko")
        ReceiveHeader.Add("Host", "bhd.hpool.com")
        Dim u As New Uri("https://bhd.hpool.com/socket.io/?EIO=3&transport=polling ")
        Try
            Dim strResponse As String = Encoding.UTF8.GetString(WebUtil.GET(u, ReceiveHeader))
            ' Takes the shortest text between the quotes after sid, e.g. "sid":"abc","upgrades"
            ' yields abc.
            Dim rgx As New Regex("""sid"":""(?<SID>.+?)""")
            Dim m = rgx.Match(strResponse)
            If m.Success Then
                Return m.Groups("SID").ToString
            Else
                Throw New Exception("Sid is not found in the response string")
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Private Function GetCurrentBlock(Sid As String) As CurrentBlock
        Dim ReceiveHeader As New NameValueCollection
        ReceiveHeader.Add("Accept", "text/html,application/xhtml+xml,application/xml")
        ReceiveHeader.Add("Accept-Encoding", "gzip, deflate")
        ReceiveHeader.Add("User-Agent", "Mozilla/5.0 (Windows NT 6.1; Trident/7.0; rv:11.0) like Gecko")
        ReceiveHeader.Add("Host", "bhd.hpool.com")
        Dim u As New Uri(String.Format("https://bhd.hpool.com/socket.io/?EIO=3&transport=polling&sid={0}", Sid))
        Try
            Dim strResponse As String = Encoding.UTF8.GetString(WebUtil.GET(u, ReceiveHeader))
            Dim rgx As New Regex("""miningInfo"",""(?<BLK>{.+?})""")
            Dim m = rgx.Match(strResponse)
            If m.Success Then
                ' The payload arrives inside a JSON string with its inner quotes escaped, e.g.
                ' {\"height\":5} becomes {"height":5} before Import maps it onto the type of
                ' CurrentBHD.
                Return JsonConvert.Import(CurrentBHD.GetType, m.Groups("BLK").ToString.Replace("\""", """"))
            Else
                Throw New Exception("Sid is not found in the response string")
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Sub Start()
        ' A due time of 0 runs the first tick at once, and after that a tick runs every 1000 ms.
        tmrGrab = New System.Threading.Timer(New TimerCallback(AddressOf TmrGrab_Handler), Nothing, 0, 1000)
    End Sub
End Class
