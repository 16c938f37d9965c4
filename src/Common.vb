Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Text.RegularExpressions

''' <summary>
''' Holds no state: each member is Shared and returns either raw HTTP request or reply text, a JSON
''' command body, or a parsed query dictionary, so opening connections and sending the text is left
''' to callers.
''' </summary>
Public Class Translator

    ' 上传Nonces，POC钱包转发
    ' 单挖时，假的Querystring：requestType=submitNonce&secretPhrase=ttttt&nonce=23188931
    Public Shared Function SoloSubmitNonce(Server As String, Port As Integer, AccountID As String, SecretPhrase As String, Nonce As String, Deadline As Long, Height As Long) As String
        Dim Sb As New StringBuilder
        ' The solo form uses a path-only request target and HTTP/1.0, and optional fields are
        ' added before the version token so they stay inside the query.
        Dim Request As String = String.Format("POST /burst?requestType=submitNonce&secretPhrase={0}&nonce={1}", SecretPhrase, Nonce)

        ' An empty account, a zero height or a zero deadline is left out entirely rather than sent
        ' empty; e.g. AccountID "", Height 0, Deadline 1234 gives "...&nonce=N&deadline=1234
        ' HTTP/1.0".
        If AccountID <> "" Then Request &= "&accountId=" & AccountID
        If Height <> 0 Then Request &= "&blockheight=" & Height
        If Deadline <> 0 Then Request &= "&deadline=" & Deadline

        Request &= " HTTP/1.0"
        Sb.AppendLine(Request)
        Sb.AppendLine(String.Format("User-Agent: mivoVan/{0}", My.Application.Info.Version.ToString))
        Sb.AppendLine(String.Format("Host: {0}:{1}", Server, Port))
        ' Content-Length 0 and Connection: close tell the peer there is no body and that the
        ' socket ends after the reply. The closing empty AppendLine writes the blank line that
        ' ends the header block.
        Sb.AppendLine("Content-Length: 0")
        Sb.AppendLine("Connection: close")
        Sb.AppendLine("")

        Return Sb.ToString
    End Function

    ''' <summary>
    ''' A non-empty secret phrase always routes to the solo form above. Otherwise an HTTP/1.1
    ''' request with an absolute URI is built, and every query field is written even when it is
    ''' empty.
    ''' </summary>
    Public Shared Function submitNonce(Server As String, Port As Integer, AccountID As String, SecretPhrase As String, Nonce As String, Deadline As Long, Height As Long) As String
        If SecretPhrase <> "" Then
            Return SoloSubmitNonce(Server, Port, AccountID, SecretPhrase, Nonce, Deadline, Height)
        End If
        Dim Sb As New StringBuilder

        ' IIf returns Object, so a zero Height is written as an empty "blockheight=" while
        ' Deadline is written as is, even 0. SecretPhrase is always empty here, because a
        ' non-empty value returned earlier.
        Sb.AppendLine(String.Format("POST http://{0}:{1}/burst?requestType=submitNonce&accountId={2}&blockheight={3}&nonce={4}&secretPhrase={5}&deadline={6} HTTP/1.1", Server, Port, AccountID, IIf(Height <> 0, Height, ""), Nonce, SecretPhrase, Deadline))
        Sb.AppendLine(String.Format("User-Agent: mivoVan/{0}", My.Application.Info.Version.ToString))
        Sb.AppendLine(String.Format("Host: {0}:{1}", Server, Port))
        Sb.AppendLine("")

        Return Sb.ToString
    End Function

    ''' <summary>
    ''' Overload for pools that identify the miner through X- headers. Server is used verbatim as
    ''' host or host:port in both the URL and the Host header, because there is no separate port
    ''' argument.
    ''' </summary>
    Public Shared Function submitNonce(AccountKey As String, MinerName As String, Capacity As Long, Server As String, AccountID As String, SecretPhrase As String, Nonce As String, Deadline As Long, Height As Long) As String
        Dim Sb As New StringBuilder

        Sb.AppendLine(String.Format("POST http://{0}/burst?requestType=submitNonce&accountId={1}&blockheight={2}&nonce={3}&secretPhrase={4}&deadline={5} HTTP/1.1", Server, AccountID, IIf(Height <> 0, Height, ""), Nonce, SecretPhrase, Deadline))
        Sb.AppendLine(String.Format("Host: {0}", Server))
        Sb.AppendLine("Accept: */*")
        Sb.AppendLine(String.Format("X-Account: {0}", AccountKey))
        Sb.AppendLine("X-Miner: poc-miner-v1.0.4.2")
        Sb.AppendLine(String.Format("X-MinerName: {0}", MinerName))
        Sb.AppendLine(String.Format("X-Capacity: {0}", Capacity))
        Sb.AppendLine("Content-Length: 0")
        Sb.AppendLine("Content-Type: application/x-www-form-urlencoded")
        Sb.AppendLine("")

        Return Sb.ToString
    End Function


    ''' <summary>
    ''' Produces a JSON command rather than an HTTP request. Fields are read from a dictionary with
    ''' lower-case keys, which is the form ToDictionary returns.
    ''' </summary>
    Public Shared Function submitNonce(AccountKey As String, Capacity As Long, MinerName As String, Submit As Dictionary(Of String, String)) As String
        ' Doubled braces are literal braces for String.Format. Placeholders 0 to 8 fill the key,
        ' capacity, agent mark, miner name and the single entry of the submit array.
        Dim Template As String = "{{""cmd"":""poolmgr.submit_nonce"",""para"":{{""account_key"":""{0}"",""capacity"":{1},""miner_mark"":""{2}"",""miner_name"":""{3}"",""submit"":[{{""accountId"":""{4}"",""height"":{5},""nonce"":""{6}"",""deadline"":{7},""ts"":{8}}}]}}}}"
        Dim AccountID As String = ""
        Dim Height As Integer = 0
        Dim Nonce As String = ""
        Dim Deadline As Long = 0

        ' A missing key keeps its default of an empty string or zero. Because blockheight is read
        ' after height, its value wins when both keys are present.
        If Submit.ContainsKey("accountid") Then AccountID = Submit("accountid")
        ' Height is an Integer filled by implicit conversion from text, so a non-numeric value or
        ' one beyond the Integer range throws.
        If Submit.ContainsKey("height") Then Height = Submit("height")
        If Submit.ContainsKey("blockheight") Then Height = Submit("blockheight")
        If Submit.ContainsKey("nonce") Then Nonce = Submit("nonce")
        If Submit.ContainsKey("deadline") Then Deadline = Submit("deadline")
        ' ts is Now.Ticks / 10000000. The / operator divides as floating point, so the result is a
        ' Double count of seconds since DateTime.MinValue in local time and can have a fractional
        ' part.
        Return String.Format(Template, AccountKey, Capacity, "mivoVan/" + My.Application.Info.Version.ToString(), MinerName, AccountID, Height, Nonce, Deadline, Now.Ticks / 10000000)
    End Function

    ''' <summary>
    ''' Port 8732 is the only value sent to the solo HTTP/1.0 form; any other port gets an HTTP/1.1
    ''' request with an absolute URI.
    ''' </summary>
    Public Shared Function getMiningInfo(Server As String, Port As Integer) As String
        Dim Sb As New StringBuilder

        If Port = 8732 Then
            Return SoloGetMiningInfo(Server, Port)
        Else
            Sb.AppendLine(String.Format("POST http://{0}:{1}/burst?requestType=getMiningInfo HTTP/1.1", Server, Port))
            Sb.AppendLine(String.Format("User-Agent: mivoVan/{0}", My.Application.Info.Version.ToString))
            Sb.AppendLine(String.Format("Host: {0}:{1}", Server, Port))
            Sb.AppendLine("")

            Return Sb.ToString
        End If
    End Function

    ''' <summary>
    ''' Builds a path-only HTTP/1.0 request with no body that closes after the reply. Server and
    ''' Port appear only in the Host header.
    ''' </summary>
    Public Shared Function SoloGetMiningInfo(Server As String, Port As Integer) As String
        Dim Sb As New StringBuilder()

        Sb.AppendLine(String.Format("POST /burst?requestType=getMiningInfo HTTP/1.0", Server, Port))
        Sb.AppendLine(String.Format("User-Agent: mivoVan/{0}", My.Application.Info.Version.ToString))
        Sb.AppendLine(String.Format("Host: {0}:{1}", Server, Port))
        Sb.AppendLine("Content-Length: 0")
        Sb.AppendLine("Connection: close")
        Sb.AppendLine("")

        Return Sb.ToString
    End Function

    ''' <summary>
    ''' Header-identified counterpart of the matching submitNonce overload. Server is used verbatim
    ''' as host or host:port, and the request has no body.
    ''' </summary>
    Public Shared Function getMiningInfo(AccountKey As String, MinerName As String, Capacity As Long, Server As String) As String
        Dim Sb As New StringBuilder

        Sb.AppendLine(String.Format("POST http://{0}/burst?requestType=getMiningInfo HTTP/1.1", Server))
        Sb.AppendLine(String.Format("Host: {0}", Server))
        Sb.AppendLine("Accept: */*")
        Sb.AppendLine(String.Format("X-Account: {0}", AccountKey))
        Sb.AppendLine("X-Miner: poc-miner-v1.0.4.2")
        Sb.AppendLine(String.Format("X-MinerName: {0}", MinerName))
        Sb.AppendLine(String.Format("X-Capacity: {0}", Capacity))
        Sb.AppendLine("Content-Length: 0")
        Sb.AppendLine("Content-Type: application/x-www-form-urlencoded")
        Sb.AppendLine("")
        Return Sb.ToString
    End Function

    ''' <summary>
    ''' Lets errors reach the client as an ordinary 200 reply carrying a one-line JSON object; e.g.
    ''' Code 1 and Message "x" give {"errorCode":"1","errorDescription":"x"}.
    ''' </summary>
    Public Shared Function ErrMessage(Code As Integer, Message As String) As String
        Dim Template As String = "{{""errorCode"":""{0}"",""errorDescription"":""{1}""}}"
        Dim Reply As String = String.Format(Template, Code, Message)
        Return mivoVanReply(Reply)
    End Function


    ''' <summary>
    ''' Wraps upstream text into a complete HTTP 200 reply, keeping only the JSON object found in it
    ''' as the body.
    ''' </summary>
    Public Shared Function mivoVanReply(RspData As String) As String
        Dim Sb As New StringBuilder
        ' Without RegexOptions.Singleline the dot does not match line breaks. The match therefore
        ' runs from the first { to the last } on a single line, so status lines and headers around
        ' the object are dropped.
        Dim Reg As Regex = New Regex("(?<RSP>{.+})")
        Dim Match As Match = Reg.Match(RspData)

        If Match.Success Then
            ' 有合法JSON数据
            Sb.AppendLine("HTTP/1.1 200 OK")
            Sb.AppendLine(String.Format("Server: mivoVan/{0}", My.Application.Info.Version.ToString))
            ' The "r" format writes the date in GMT in the usual HTTP header form.
            Sb.AppendLine(String.Format("Date: {0:r}", Now.ToUniversalTime))
            Sb.AppendLine(String.Format("Content-Length: {0}", Match.Groups("RSP").ToString.Length))
            Sb.AppendLine("Content-Type: application/json")
            Sb.AppendLine("Connection: close")
            Sb.AppendLine("")
            Sb.Append(Match.Groups("RSP").ToString)
        Else
            '没有JSON数据，返回空
            Sb.AppendLine("HTTP/1.1 200 OK")
            ' With no JSON found, the reply still has a full header block but Content-Length 0 and
            ' an empty body, so the caller always gets a well-formed response.
            Sb.AppendLine(String.Format("Server: mivoVan/{0}", My.Application.Info.Version.ToString))
            Sb.AppendLine("Date: " + Now.ToLongDateString)
            Sb.AppendLine(String.Format("Content-Length: {0}", 0))
            Sb.AppendLine("Content-Type: application/json")
            Sb.AppendLine("Connection: close")
            Sb.AppendLine("")
            Sb.Append("")
        End If

        Return Sb.ToString
    End Function

    ''' <summary>
    ''' Reads the part after the first ? of a URL or a whole request line. Keys are lower-cased, and
    ''' values are kept exactly as given, without URL-decoding.
    ''' </summary>
    Public Shared Function ToDictionary(QueryString As String) As Dictionary(Of String, String)
        Dim Parameters As New Dictionary(Of String, String)
        Dim Start As Integer
        Dim Query As String

        ' 找到问号，取得查询字符串
        Start = QueryString.IndexOf("?")
        ' Text with no ? yields an empty dictionary.
        If Start < 0 Then
            ' 无查询字串
        Else
            Query = QueryString.Substring(Start + 1)
            ' 查询字符串可能最后还有空格和“HTTP/xxx"
            ' 里面的每一个参数键值对都用&隔开
            Start = Query.IndexOf(" ")
            ' Cutting at the first space drops the " HTTP/1.1" tail of a request line; e.g. "POST
            ' /burst?requestType=x&Nonce=5 HTTP/1.1" yields requesttype=x and nonce=5.
            If Start < 0 Then
            Else
                Query = Query.Substring(0, Start)
            End If
            For Each Pair In Query.Split("&"c)
                Dim Arr As String()
                Arr = Pair.Split("="c)
                ' A pair with no = gets an empty value, and text after a second = is dropped. A
                ' repeated key keeps its last value, because the indexer overwrites earlier ones.
                Parameters(Arr(0).ToLower) = If(Arr.Length > 1, Arr(1), "")
            Next
        End If
        Return Parameters
    End Function

End Class

Public Class Utility
    ''' <summary>
    ''' Uses fewer decimals as the number grows (2 below 10, 1 below 100, 0 up to 1023) and moves up
    ''' a unit for each division by 1024; e.g. 2048 with "G" recurses to 2 with "T" and gives "2 T".
    ''' </summary>
    Public Shared Function CapacityText(Capacity As Double, Unit As String) As String
        If Capacity < 1024 Then
            If Capacity < 10 Then
                Return String.Format("{0} {1}", Math.Round(Capacity, 2), Unit)
            ElseIf Capacity < 100 Then
                Return String.Format("{0} {1}", Math.Round(Capacity, 1), Unit)
            Else
                Return String.Format("{0} {1}", Math.Round(Capacity, 0), Unit)
            End If
        Else
            ' Only "G" steps up to "T"; any other unit, including "T", becomes "P".
            Return CapacityText(Capacity / 1024, CStr(IIf(Unit = "G", "T", "P")))
        End If
    End Function

    ''' <summary>
    ''' The TimeSpan constructor normalises the seconds; e.g. 3725 becomes 1 hour, 2 minutes and 5
    ''' seconds.
    ''' </summary>
    Public Shared Function TimeText(TotalSeconds As Integer, LocRM As System.Resources.ResourceManager) As String
        Return TimeText(New TimeSpan(0, 0, TotalSeconds), LocRM)
    End Function

    ''' <summary>
    ''' Concatenates only the non-zero parts, with unit names taken from LocRM, and adds the plural
    ''' suffix when a part exceeds 1. A zero span gives an empty string; e.g. 90061 seconds gives
    ''' one day, one hour, one minute and one second, none of them plural.
    ''' </summary>
    Public Shared Function TimeText(Time As TimeSpan, LocRM As System.Resources.ResourceManager) As String
        Dim Sb As New StringBuilder

        If Time.Days > 0 Then
            Sb.Append(String.Format("{0}{1}", Time.Days, LocRM.GetString("strDay")))
            If Time.Days > 1 Then Sb.Append(LocRM.GetString("strPlural"))
        End If

        If Time.Hours > 0 Then
            Sb.Append(String.Format("{0}{1}", Time.Hours, LocRM.GetString("strHour")))
            If Time.Hours > 1 Then Sb.Append(LocRM.GetString("strPlural"))
        End If

        If Time.Minutes > 0 Then
            Sb.Append(String.Format("{0}{1}", Time.Minutes, LocRM.GetString("strMinute")))
            If Time.Minutes > 1 Then Sb.Append(LocRM.GetString("strPlural"))
        End If

        If Time.Seconds > 0 Then
            Sb.Append(String.Format("{0}{1}", Time.Seconds, LocRM.GetString("strSecond")))
            If Time.Seconds > 1 Then Sb.Append(LocRM.GetString("strPlural"))
        End If

        Return Sb.ToString
    End Function

    ''' <summary>
    ''' True when the height in the query string is within 100 of RefBhdHeight in either direction;
    ''' e.g. a reference of 5000 and a height of 4950 differ by 50, so the result is true.
    ''' </summary>
    Public Shared Function IsBhdNonce(QueryString As String, RefBhdHeight As Integer) As Boolean
        ' "blockheight=" also matches, because it ends in "height=". Only the first occurrence is
        ' used.
        Dim Regex As New Regex("height=(?<HEIGHT>\d+)", RegexOptions.IgnoreCase)
        Dim Match As Match = Regex.Match(QueryString)
        Dim BhdHeight As Integer

        ' With no height in the text, BhdHeight stays 0, so the result is true only when
        ' RefBhdHeight is at most 100 away from zero. CInt throws on digits beyond the Integer
        ' range.
        If Match.Success Then
            BhdHeight = CInt(Match.Groups("HEIGHT").ToString)
        End If
        Return Math.Abs(RefBhdHeight - BhdHeight) <= 100
    End Function

    ''' <summary>
    ''' Decides from the operating system name text alone: any name that contains "Windows 7"
    ''' counts.
    ''' </summary>
    Public Shared Function IsWIN7() As Boolean
        Dim FullName As String = My.Computer.Info.OSFullName


        If FullName.Contains("Windows 7") Then
            Return True
        Else
            Return False
        End If

    End Function
End Class

Public Class WebUtil
    ''' <summary>
    ''' Returns true when there are no policy errors. A name mismatch or a missing certificate is
    ''' rejected at once. For each other chain status except an unknown revocation status, the chain
    ''' is rebuilt with online revocation checks over the entire chain and a one-minute retrieval
    ''' timeout, and BoolRet can only change from true to false.
    ''' </summary>
    Private Shared Function RemoteCertificateValidationCallbackHandler(sender As Object, certificate As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Dim BoolRet As Boolean = True

        If sslPolicyErrors <> 0 Then
            '证书有错误
            If (sslPolicyErrors And (System.Net.Security.SslPolicyErrors.RemoteCertificateNameMismatch Or System.Net.Security.SslPolicyErrors.RemoteCertificateNotAvailable)) <> 0 Then Return False
            For i As Integer = 0 To chain.ChainStatus.Length - 1
                If (chain.ChainStatus(i).Status <> System.Security.Cryptography.X509Certificates.X509ChainStatusFlags.RevocationStatusUnknown) Then
                    chain.ChainPolicy.RevocationFlag = System.Security.Cryptography.X509Certificates.X509RevocationFlag.EntireChain
                    chain.ChainPolicy.RevocationMode = System.Security.Cryptography.X509Certificates.X509RevocationMode.Online
                    chain.ChainPolicy.UrlRetrievalTimeout = New TimeSpan(0, 1, 0)
                    chain.ChainPolicy.VerificationFlags = System.Security.Cryptography.X509Certificates.X509VerificationFlags.NoFlag
                    Dim chainIsValid = chain.Build(CType(certificate, System.Security.Cryptography.X509Certificates.X509Certificate2))
                    If Not chainIsValid Then
                        BoolRet = False
                    End If
                End If
            Next
        Else
            '没有证书错误
        End If

        Return BoolRet
    End Function

    Public Shared Function [GET](Uri As Uri, Headers As Specialized.NameValueCollection) As Byte()
        Dim Client As CookieAwareWebClient
        Dim RspBytes As Byte()

        ' The ServicePointManager settings are process-wide, so TLS 1.2 only, this validation
        ' callback and the disabled Expect: 100-continue also apply to every later request in the
        ' process, including those made by POST.
        Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

        Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf RemoteCertificateValidationCallbackHandler
        Net.ServicePointManager.Expect100Continue = False
        Client = New CookieAwareWebClient
        Client.Timeout = 60000

        For Each HeaderKey As String In Headers.Keys
            Client.Headers.Add(HeaderKey, Headers(HeaderKey))
        Next
        Try
            RspBytes = Client.DownloadData(Uri)
            Return RspBytes
        Catch ex As Net.WebException When ex.Response IsNot Nothing
            ' An HTTP error that carries a response is rethrown as a plain Exception whose message
            ' is the server's body text, so callers see the server's own error. Any other failure
            ' is rethrown unchanged.
            Using sr = New StreamReader(ex.Response.GetResponseStream)
                Dim respText = sr.ReadToEnd()
                Throw New Exception(respText)
            End Using

        Catch ex As Exception

            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Data is assigned to WebClient.QueryString and the call is DownloadData, so the values travel
    ''' in the URL of a GET request rather than in a form body. The reply bytes are decoded as
    ''' UTF-8.
    ''' </summary>
    Public Shared Function POST(Uri As Uri, Headers As Specialized.NameValueCollection, Data As Specialized.NameValueCollection) As String
        Dim Client As CookieAwareWebClient
        Dim BytesRet As Byte()
        Dim Response As String = ""

        Client = New CookieAwareWebClient
        Client.Timeout = 60000
        For Each HeaderKey As String In Headers.Keys
            Client.Headers.Add(HeaderKey, Headers(HeaderKey))
        Next
        Try
            Client.QueryString = Data

            BytesRet = Client.DownloadData(Uri)

            Response = Text.Encoding.UTF8.GetString(BytesRet)
        Catch ex As Net.WebException When ex.Response IsNot Nothing
            ' HTTP errors are handled as in GET: the server's body text becomes the message of the
            ' rethrown exception.
            Using sr = New StreamReader(ex.Response.GetResponseStream)
                Dim respText = sr.ReadToEnd()
                Throw New Exception(respText)
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return Response
    End Function

    ''' <summary>
    ''' A port counts as taken only if an active TCP listener on any local address uses it. UDP
    ''' bindings and outgoing connections are not checked.
    ''' </summary>
    Public Shared Function IsPortAvailable(Port As Integer) As Boolean
        Dim IpGP As Net.NetworkInformation.IPGlobalProperties = Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties()
        Dim TcpLis As Net.IPEndPoint() = IpGP.GetActiveTcpListeners()

        For Each T As Net.IPEndPoint In TcpLis
            If T.Port = Port Then Return False
        Next
        Return True
    End Function

End Class
