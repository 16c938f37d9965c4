' Runs one TCP request and reply exchange. StartClient resolves the server and connects,
' ConnectCallback raises Connected and calls StartSend, and SendCallback calls StartReceive.
' ReceiveCallback gathers ASCII text until it holds a brace-delimited span, then DataReceived
' raises Received and closes the socket. A single CommState travels through every callback and
' carries the socket, buffer, accumulated reply, request text and retry counter. Failures while
' connecting or sending re-enter that stage while Retry is at most 3. Log writes are serialized by
' locking mivoVan.Logger.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Net
Imports System.Net.Sockets
Imports Jayrock.Json

Public Class AsynClient
    Private m_Server As String
    Private m_Port As Integer

    Public Event Received As ReceivedDelegate

    ''' <summary>
    ''' ReceivedEvent is the backing delegate that VB generates for Received. Each subscriber is
    ''' started with BeginInvoke, so the raising thread does not wait for it. The delegate itself is
    ''' passed as the state, so the completion callback can call EndInvoke on the same instance.
    ''' </summary>
    Public Sub OnReceived(ByVal e As ReceivedEvent_Args)
        If ReceivedEvent IsNot Nothing Then
            For Each target As ReceivedDelegate In ReceivedEvent.GetInvocationList()
                If target IsNot Nothing Then
                    target.BeginInvoke(Me, e, New AsyncCallback(AddressOf ReceivedHandlerCompleted), target)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' EndInvoke is needed to complete every BeginInvoke, and any exception a handler threw comes
    ''' back out here on the pool thread.
    ''' </summary>
    Private Sub ReceivedHandlerCompleted(ByVal ar As IAsyncResult)
        Dim raisingObject As ReceivedDelegate
        raisingObject = DirectCast(ar.AsyncState, ReceivedDelegate)
        raisingObject.EndInvoke(ar)
    End Sub

    Public Event Connected As ConnectedDelegate

    ''' <summary>
    ''' This raises Connected in the same fire-and-forget way as OnReceived, with a matching
    ''' completion callback.
    ''' </summary>
    Public Sub OnConnected(ByVal e As ConnectedEvent_Args)
        If ConnectedEvent IsNot Nothing Then
            For Each target As ConnectedDelegate In ConnectedEvent.GetInvocationList()
                If target IsNot Nothing Then
                    target.BeginInvoke(Me, e, New AsyncCallback(AddressOf ConnectedHandlerCompleted), target)
                End If
            Next
        End If
    End Sub

    Private Sub ConnectedHandlerCompleted(ByVal ar As IAsyncResult)
        Dim raisingObject As ConnectedDelegate
        raisingObject = DirectCast(ar.AsyncState, ConnectedDelegate)
        raisingObject.EndInvoke(ar)
    End Sub


    Public Sub New(ByVal Server As String, ByVal Port As Integer)
        m_Server = Server
        m_Port = Port
    End Sub

    ''' <summary>
    ''' The lazy SERVER group stops at the first colon that is followed by digits, so "host:3333"
    ''' gives Server "host" and Port 3333. Text without a port falls through to the second pattern
    ''' and gets port 80. If neither pattern matches, for example with an empty string, both fields
    ''' keep their defaults.
    ''' </summary>
    Public Sub New(ByVal PoolUrl As String)
        Dim rg As New Regex("(http://)?(?<SERVER>.+?):(?<PORT>\d+)", RegexOptions.IgnoreCase)
        Dim m As Match = rg.Match(PoolUrl)

        If m.Success Then
            m_Server = m.Groups("SERVER").ToString
            m_Port = CInt(m.Groups("PORT").ToString)
        Else
            rg = New Regex("(http://)?(?<SERVER>.+)", RegexOptions.IgnoreCase)
            m = rg.Match(PoolUrl)

            If m.Success Then
                m_Server = m.Groups("SERVER").ToString
                m_Port = 80
            End If
        End If
    End Sub

    Public Property Server() As String
        Get
            Return m_Server
        End Get
        Set(ByVal value As String)
            m_Server = value
        End Set
    End Property

    Public Property Port() As Integer
        Get
            Return m_Port
        End Get
        Set(ByVal value As Integer)
            m_Port = value
        End Set
    End Property

    ''' <summary>
    ''' Only an IPv4 address is used. First throws when there is none, and that exception takes the
    ''' retry path. With Retry starting at 0, failures raise it to 1, 2, 3 and 4, and the fifth
    ''' failure is logged, so there are five attempts in total.
    ''' </summary>
    Public Overridable Sub StartClient(ByVal CommState As CommState)
        Try
            ' Connect to a remote device.
            Dim ipHostInfo As IPHostEntry = Dns.GetHostEntry(m_Server)

            Dim ipAddress As IPAddress = (From a In ipHostInfo.AddressList _
                                        Where a.AddressFamily = AddressFamily.InterNetwork).First

            Dim remoteEP As IPEndPoint = New IPEndPoint(ipAddress, Port)

            ' connect to the remote endpoint.
            Dim client As Socket = New Socket(ipAddress.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
            ' The socket is stored in CommState before the connect begins, so ConnectCallback and
            ' its error path can reach it.
            CommState.Pool = client
            client.BeginConnect(remoteEP, New AsyncCallback(AddressOf ConnectCallback), CommState)

        Catch ex As Exception

            If (CommState.Retry > 3) Then
                SyncLock mivoVan.Logger
                    FileLogger.Write("AsynClient::StartClient", ex)
                End SyncLock

            Else
                CommState.Retry += 1
                StartClient(CommState)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' On success, Retry is reset so the send stage gets its own full retry budget. Connected is
    ''' raised before the request goes out.
    ''' </summary>
    Private Sub ConnectCallback(ByVal ar As IAsyncResult)
        Dim CommState As CommState = CType(ar.AsyncState, CommState)

        Try
            ' Get the socket from the state object.
            Dim client As Socket = CommState.Pool

            ' Complete the connection.
            client.EndConnect(ar)

            ' PoolText is only used later in the verbose log lines.
            CommState.PoolText = client.RemoteEndPoint.ToString

            CommState.Retry = 0

            OnConnected(New ConnectedEvent_Args(CommState))

            StartSend(CommState)

        Catch ex As Exception
            ' The failed socket is closed, and StartClient builds a fresh one on retry rather than
            ' reusing this one.
            CommState.Pool.Close()

            If (CommState.Retry > 3) Then
                SyncLock mivoVan.Logger
                    FileLogger.Write("AsynClient::ConnectCallback", ex)
                End SyncLock

            Else
                CommState.Retry += 1
                StartClient(CommState)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Each read fills CommState.Buffer from index 0 with up to BufferSize bytes, and
    ''' ReceiveCallback consumes those bytes.
    ''' </summary>
    Private Sub StartReceive(ByVal CommState As CommState)
        Try

            ' Begin receiving the data from the remote device.
            Dim client As Socket = CommState.Pool
            client.BeginReceive(CommState.Buffer, 0, CommState.BufferSize, SocketFlags.None, _
                New AsyncCallback(AddressOf ReceiveCallback), CommState)

        Catch ex As Exception

            If (CommState.Retry > 3) Then
                SyncLock mivoVan.Logger
                    FileLogger.Write("AsynClient::Receive", ex)
                End SyncLock

            Else
                CommState.Retry += 1
                StartReceive(CommState)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' This only tests for an opening brace followed later by a closing brace on the same line,
    ''' because '.' does not cross newlines; it does not parse JSON. "{\"id\":1" returns False, and
    ''' once "}" is appended it returns True.
    ''' </summary>
    Private Function ReceivedJson(ByVal RspData As String) As Boolean
        Dim rg As New Regex("(?<RSP>{.+})")
        Dim m As Match = rg.Match(RspData)

        If m.Success Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Each chunk is decoded and appended separately, and the test runs on the whole accumulated
    ''' text. This lets a closing brace that arrives in a later chunk complete the match.
    ''' </summary>
    Private Sub ReceiveCallback(ByVal ar As IAsyncResult)
        ' Retrieve the state object and the client socket 
        ' from the asynchronous state object.
        Dim CommState As CommState = CType(ar.AsyncState, CommState)

        Try
            Dim client As Socket = CommState.Pool
            Dim RspText As String

            ' Read data from the remote device.
            Dim bytesRead As Integer = client.EndReceive(ar)
            ' A successful read clears the counter left over from the send stage.
            CommState.Retry = 0

            If bytesRead > 0 Then

                ' There might be more data, so store the data received so far.
                CommState.RspData.Append(Encoding.ASCII.GetString(CommState.Buffer, 0, bytesRead))

                RspText = CommState.RspData.ToString

                ' If no match is found, another read is queued with the same state, so the reply
                ' keeps growing across callbacks.
                If ReceivedJson(RspText) Then
                    DataReceived(CommState)
                Else
                    client.BeginReceive(CommState.Buffer, 0, CommState.BufferSize, SocketFlags.None, _
                                        New AsyncCallback(AddressOf ReceiveCallback), CommState)
                End If


            Else
                ' Zero bytes means the pool closed before a matching reply arrived. Throwing logs
                ' the partial text and closes the pool socket. Receive errors are never retried.
                Throw New Exception("Funny, why no Json? " + CommState.RspData.ToString)

            End If

        Catch ex As Exception
            CommState.Pool.Close()

            SyncLock mivoVan.Logger
                FileLogger.Write("AsynClient::ReceiveCallback", ex)
            End SyncLock

        End Try
    End Sub

    ''' <summary>
    ''' Handlers receive the CommState through BeginInvoke and may still be running when the socket
    ''' is shut down and closed below.
    ''' </summary>
    Private Sub DataReceived(ByVal CommState As CommState)
        Dim client As Socket = CommState.Pool
        Dim RspData As String = CommState.RspData.ToString

        OnReceived(New ReceivedEvent_Args(CommState))

        If mivoVan.MySetting.Verbose = True Then
            SyncLock mivoVan.Logger
                FileLogger.Write("AsynClient::DataReceived", CommState.MinerText, CommState.PoolText, RspData)
            End SyncLock
        End If

        ' close the connection
        client.Shutdown(SocketShutdown.Both)
        client.Close()
    End Sub

    ''' <summary>
    ''' The whole ReqData1 string goes out in one send; Encoding.ASCII replaces characters outside
    ''' ASCII with '?'.
    ''' </summary>
    Private Sub StartSend(ByVal CommState As CommState)
        Try
            ' Convert the string data to byte data using ASCII encoding.
            Dim byteData As Byte() = Encoding.ASCII.GetBytes(CommState.ReqData1)

            ' Begin sending the data to the remote device.
            Dim client As Socket = CommState.Pool

            client.BeginSend(byteData, 0, byteData.Length, SocketFlags.None, _
                New AsyncCallback(AddressOf SendCallback), CommState)
        Catch ex As Exception

            If (CommState.Retry > 3) Then
                SyncLock mivoVan.Logger
                    FileLogger.Write("AsynClient::StartSend", ex)
                End SyncLock
            Else
                CommState.Retry += 1
                StartSend(CommState)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' After EndSend succeeds, Retry is reset and receiving starts on the same socket.
    ''' </summary>
    Private Sub SendCallback(ByVal ar As IAsyncResult)
        ' Retrieve the socket from the state object.
        Dim CommState As CommState = CType(ar.AsyncState, CommState)

        Try

            Dim client As Socket = CommState.Pool

            ' Complete sending the data to the remote device.
            client.EndSend(ar)

            If mivoVan.MySetting.Verbose = True Then
                SyncLock mivoVan.Logger
                    FileLogger.Write("AsynClient::SendCallback", CommState.MinerText, CommState.PoolText, CommState.ReqData1)
                End SyncLock
            End If

            CommState.Retry = 0
            StartReceive(CommState)

        Catch ex As Exception

            If (CommState.Retry > 3) Then

                SyncLock mivoVan.Logger
                    FileLogger.Write("AsynClient::SendCallbacl", ex)

                End SyncLock
            Else
                ' A failed send retries the entire request through StartSend on the same socket,
                ' without reconnecting.
                CommState.Retry += 1
                StartSend(CommState)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' In both delegate types, sender is the AsynClient that raised the event.
    ''' </summary>
    Public Delegate Sub ReceivedDelegate(ByVal sender As Object, ByVal e As ReceivedEvent_Args)

    Public Delegate Sub ConnectedDelegate(ByVal sender As Object, ByVal e As ConnectedEvent_Args)
End Class
