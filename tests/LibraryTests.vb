Imports System.IO
Imports System.Resources
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class LibraryTests
    ''' <summary>
    ''' Reads the mivoVan.English resources from the assembly that holds Translator, so TimeText
    ''' yields the English unit words the asserts compare against.
    ''' </summary>
    Private Shared ReadOnly English As New ResourceManager("mivoVan.English", GetType(Translator).Assembly)

    <Fact>
    Public Sub TranslatorWritesEachDialectsRequests()
        ' The hpool form takes the account key, miner name, capacity and host:port; the asserts
        ' expect an absolute-URI POST with the key and capacity sent as X- headers.
        Dim Hpool As String = Translator.getMiningInfo("KEY", "m1", 42, "pool:80")
        Assert.StartsWith("POST http://pool:80/burst?requestType=getMiningInfo HTTP/1.1", Hpool)
        Assert.Contains("X-Account: KEY", Hpool)
        Assert.Contains("X-Capacity: 42", Hpool)

        ' With a host name and port only, a pool request uses an absolute URI and HTTP/1.1, while
        ' a wallet request uses the bare path and HTTP/1.0.
        Assert.StartsWith("POST http://pool:8124/burst?requestType=getMiningInfo HTTP/1.1", Translator.getMiningInfo("pool", 8124))
        Assert.StartsWith("POST /burst?requestType=getMiningInfo HTTP/1.0", Translator.getMiningInfo("wallet", 8732))

        ' A height of 0 is expected to leave blockheight empty, and the pool form puts its
        ' parameters in the order accountId, blockheight, nonce, secretPhrase, deadline.
        Assert.StartsWith("POST http://pool:8124/burst?requestType=submitNonce&accountId=7&blockheight=&nonce=9&secretPhrase=&deadline=5 HTTP/1.1",
                          Translator.submitNonce("pool", 8124, "7", "", "9", 5, 0))
        ' The wallet form sends only secretPhrase, nonce and blockheight, in that order, with no
        ' accountId or deadline.
        Assert.StartsWith("POST /burst?requestType=submitNonce&secretPhrase=pass&nonce=9&blockheight=3 HTTP/1.0",
                          Translator.submitNonce("wallet", 8732, "", "pass", "9", 0, 3))
        Dim HpoolSubmit As String = Translator.submitNonce("KEY", "m1", 42, "pool:80", "7", "", "9", 5, 3)
        Assert.StartsWith("POST http://pool:80/burst?requestType=submitNonce&accountId=7&blockheight=3&nonce=9&secretPhrase=&deadline=5 HTTP/1.1", HpoolSubmit)
        Assert.Contains("X-MinerName: m1", HpoolSubmit)

        ' The hdpool submission is JSON built from the parsed query: accountId and nonce stay
        ' strings, height and deadline become numbers, and capacity 42 follows the account key.
        Dim Hdpool As String = Translator.submitNonce("KEY", 42, "m1", Translator.ToDictionary("/burst?accountId=7&blockheight=3&nonce=9&deadline=5 HTTP/1.1"))
        Assert.Contains("""account_key"":""KEY"",""capacity"":42", Hdpool)
        Assert.Contains("""submit"":[{""accountId"":""7"",""height"":3,""nonce"":""9"",""deadline"":5,", Hdpool)
    End Sub

    <Fact>
    Public Sub TranslatorRepliesWithTheJsonOrAnEmptyBody()
        ' Only the JSON body is kept: "{"height":5}" is 12 characters, hence Content-Length: 12,
        ' and the headers end with two Environment.NewLine.
        Dim Reply As String = Translator.mivoVanReply("HTTP/1.1 200 OK" & vbCrLf & vbCrLf & "{""height"":5}")
        Assert.StartsWith("HTTP/1.1 200 OK", Reply)
        Assert.Contains("Content-Length: 12", Reply)
        Assert.EndsWith(Environment.NewLine & Environment.NewLine & "{""height"":5}", Reply)

        ' Text with no JSON in it gets an empty body with Content-Length 0; ErrMessage writes the
        ' error code as a JSON string.
        Assert.Contains("Content-Length: 0", Translator.mivoVanReply("no json"))
        Assert.EndsWith("{""errorCode"":""1"",""errorDescription"":""Bad""}", Translator.ErrMessage(1, "Bad"))
    End Sub

    <Fact>
    Public Sub ToDictionaryTakesTheQueryUpToTheSpaceWithLowerCaseKeys()
        ' The query is read up to the space before the HTTP version, and its keys are lower-cased,
        ' so accountId is looked up as accountid.
        Dim KVs As Dictionary(Of String, String) = Translator.ToDictionary("GET /burst?requestType=submitNonce&accountId=7&nonce=9 HTTP/1.1")
        Assert.Equal(3, KVs.Count)
        Assert.Equal("7", KVs("accountid"))
        Assert.Equal("9", KVs("nonce"))
        ' A path with no query gives an empty dictionary.
        Assert.Empty(Translator.ToDictionary("GET /burst HTTP/1.1"))
    End Sub

    <Fact>
    Public Sub TimeTextAddsThePluralOnlyAboveOne()
        ' New TimeSpan(2, 1, 0, 2) is 2 days, 1 hour, 0 minutes and 2 seconds: the zero part is
        ' left out, the parts are joined with no separator, and only counts above one take the
        ' plural.
        Assert.Equal("2 days1 hour2 seconds", Utility.TimeText(New TimeSpan(2, 1, 0, 2), English))
        ' The overload taking a number reads 600 as seconds, giving 10 minutes.
        Assert.Equal("10 minutes", Utility.TimeText(600, English))
    End Sub

    <Fact>
    Public Sub CapacityTextClimbsUnitsAndRounds()
        ' The asserts expect three significant digits: 5.268 gives 5.27, 15.27 gives 15.3 and
        ' 512.4 gives 512.
        Assert.Equal("5.27 G", Utility.CapacityText(5.268, "G"))
        Assert.Equal("15.3 G", Utility.CapacityText(15.27, "G"))
        Assert.Equal("512 G", Utility.CapacityText(512.4, "G"))
        ' Units climb by 1024: 2048 G is 2 T, and 1.5 × 1024 × 1024 G is 1.5 P.
        Assert.Equal("2 T", Utility.CapacityText(2048, "G"))
        Assert.Equal("1.5 P", Utility.CapacityText(1.5 * 1024 * 1024, "G"))
    End Sub

    <Fact>
    Public Sub IsBhdNonceAllowsAHundredBlocksEitherWay()
        ' With height 100, blockheight 200 is 100 away and still counts as BHD, while height 201
        ' is 101 away and does not.
        Assert.True(Utility.IsBhdNonce("requestType=submitNonce&blockheight=200", 100))
        Assert.False(Utility.IsBhdNonce("requestType=submitNonce&height=201", 100))
        ' A submission with no height at all is still taken as BHD.
        Assert.True(Utility.IsBhdNonce("requestType=submitNonce", 100))
    End Sub

    <Fact>
    Public Sub MiningInfoParsesTheJsonInAReply()
        ' The header and the blank line come before the JSON; baseTarget is a string in the JSON
        ' yet is expected to be read as the number 70000.
        Dim Raw As String = "HTTP/1.1 200 OK" & vbCrLf & vbCrLf & "{""height"":5,""generationSignature"":""ab"",""baseTarget"":""70000"",""targetDeadline"":86400}"
        Dim Info As MiningInfo = MiningInfo.Parse(Raw)
        Assert.Equal(5, Info.height)
        Assert.Equal("ab", Info.generationSignature)
        Assert.Equal(70000, Info.baseTarget)
        Assert.Equal(86400, Info.targetDeadline)
        Assert.Equal(Raw, Info.RawRsp)
        ' Text with no header and blank line ahead of its JSON is expected to give height 0.
        Assert.Equal(0, MiningInfo.Parse("{" & vbLf & """height"":5}").height)
    End Sub

    <Fact>
    Public Sub DLacceptedReadsSuccessAndBothFailures()
        ' A result of "success" is read as accepted, and its deadline and height are taken from
        ' the JSON.
        Dim Accepted As New DLacceptedEvent_Args("{""result"":""success"",""deadline"":3000,""height"":7}")
        Assert.True(Accepted.Success)
        Assert.Equal(3000, Accepted.Deadline)
        Assert.Equal(7, Accepted.Height)
        Assert.Equal("late", New DLacceptedEvent_Args("{""result"":""failure"",""errorDescription"":""late""}").Comment)
        ' A failure with no errorDescription is expected to use the result text itself as the
        ' comment.
        Dim Refused As New DLacceptedEvent_Args("{""result"":""failure""}")
        Assert.False(Refused.Success)
        Assert.Equal("failure", Refused.Comment)
        ' A reply with an errorCode and no result is also expected to count as a failure, with its
        ' description as the comment.
        Dim Coded As New DLacceptedEvent_Args("{""errorCode"":""1005"",""errorDescription"":""late""}")
        Assert.False(Coded.Success)
        Assert.Equal("late", Coded.Comment)
    End Sub

    <Fact>
    Public Sub SettingsFileFillsTheSettingsRoot()
        ' Reads the mivoVan.json copied next to the test binaries; Import fills the public
        ' properties of a new Config.
        Dim Setting As Config = Jayrock.Json.Conversion.JsonConvert.Import(GetType(Config), File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mivoVan.json")))
        Assert.Equal(11000, Setting.BHD.BhdListenPort)
        ' The text has unquoted member names and a trailing comma, which the Newtonsoft parser
        ' accepts.
        Setting = Jayrock.Json.Conversion.JsonConvert.Import(GetType(Config), "{Capacity: 8, Network: {NicName: ""lo"",}}")
        Assert.Equal(8, Setting.Capacity)
        Assert.Equal("lo", Setting.Network.NicName)
        ' ListenPort does not appear in the text, so it keeps the value 13000 that a new Config
        ' has.
        Assert.Equal(13000, Setting.Network.ListenPort)
    End Sub

    <Fact>
    Public Sub MinerCountsTakeOnlyOnlineMiners()
        ' Miners a and c are online with 100 and 25, and b is offline with 50.
        Dim Miners As New Dictionary(Of String, MonitorMessage) From {
            {"a", New MonitorMessage("a", "g", "c", "", True, 100, 1)},
            {"b", New MonitorMessage("b", "g", "c", "", False, 50, 1)},
            {"c", New MonitorMessage("c", "g", "c", "", True, 25, 1)}}
        Dim Args As New MinerChangedEvent_Args(Miners)
        ' Clearing the dictionary after the args are built must leave the counts unchanged: 2
        ' online miners and 100 + 25 = 125 capacity, with b left out.
        Miners.Clear()
        Assert.Equal(2, Args.OnlineCount)
        Assert.Equal(125, Args.OnlineCapacity)
    End Sub

    <Fact>
    Public Sub ComparersOrderByTimeThenSenderAndByStartNonce()
        Dim Comparer As New IMonitorMessage_Comparer
        ' Early has the lower TimeTicks but the sender that sorts later, so the first compare is
        ' decided by time.
        Dim Early As New MonitorMessage("b", "", "", "") With {.TimeTicks = 1}
        Dim Late As New MonitorMessage("a", "", "", "") With {.TimeTicks = 2}
        Assert.True(Comparer.Compare(Early, Late) < 0)
        ' Once the ticks are equal the senders decide, and "b" after "a" makes the result
        ' positive.
        Late.TimeTicks = 1
        Assert.True(Comparer.Compare(Early, Late) > 0)

        Dim Plots As New List(Of PlotInfo) From {New PlotInfo With {.StartNonce = 20}, New PlotInfo With {.StartNonce = 10}}
        Plots.Sort(New IPlotInfoComparer)
        Assert.Equal(10D, Plots(0).StartNonce)
        ' Only StartNonce is compared, so plots with the same start and different NonceCount
        ' compare as equal.
        Assert.Equal(0, New IPlotInfoComparer().Compare(Plots(0), New PlotInfo With {.StartNonce = 10, .NonceCount = 5}))
    End Sub

    <Fact>
    Public Sub NonceExceptionTellsAnUnfinishedPlotFromAnOverlap()
        Dim P1 As New PlotInfo With {.PlotPath = "/p/1"}
        Dim P2 As New PlotInfo With {.PlotPath = "/p/2"}
        ' With no second plot the message names one path and reports an unfinished plot; with two
        ' plots it names both paths and reports a nonce overlap.
        Assert.Equal("/p/1" & vbCrLf & vbCrLf & "P 盘未完成！", New NonceException(P1, Nothing).ToString)
        Assert.Equal("/p/1" & vbCrLf & "/p/2" & vbCrLf & vbCrLf & "Nonce 范围重叠！", New NonceException(P1, P2).ToString)
    End Sub

    <Fact>
    Public Sub FileLoggerAppendsStampedEntries()
        Dim Mark As String = Guid.NewGuid.ToString
        FileLogger.Write("Test::Text", Mark)
        FileLogger.Write("Test::Exception", New InvalidOperationException(Mark & "!"))
        FileLogger.Write("Test::Data", "miner", "pool", Mark & "?")
        Dim Log As String = File.ReadAllText(FileLogger.LogFile)
        ' Each entry starts with a timestamp of the form yyyy-MM-dd HH:mm:ss.fff followed by the
        ' caller tag and a colon.
        Assert.Matches("\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3} Test::Text: " & Mark, Log)
        Assert.Contains("Test::Exception: System.InvalidOperationException: " & Mark & "!", Log)
        ' The three-argument form writes "miner <-> pool" on the tag line and the data on the next
        ' line, after a CRLF.
        Assert.Contains("Test::Data: miner <-> pool" & vbCrLf & Mark & "?", Log)
    End Sub

    <Fact>
    Public Sub IsPortAvailableSeesAListener()
        ' Port 0 lets the system pick a free port, which is then read back from LocalEndpoint.
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        Try
            ' The port is still bound by the listener, so it must be reported as not available.
            Assert.False(WebUtil.IsPortAvailable(CType(Listener.LocalEndpoint, Net.IPEndPoint).Port))
        Finally
            Listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub RandomizeKeepsEveryItem()
        Dim Items As New List(Of Integer)(Enumerable.Range(1, 20))
        ' Sorting the shuffled list back must give 1 to 20 again, so Randomize neither drops nor
        ' repeats any item.
        Assert.Equal(Enumerable.Range(1, 20), Items.Randomize().OrderBy(Function(i) i))
    End Sub

    <Fact>
    Public Sub WebClientKeepsCookiesAndRefererAndWebUtilTurnsAnErrorIntoItsText()
        Dim Port As Integer
        ' Binds port 0 to learn a free port and then releases it so that the HttpListener can use
        ' it.
        Dim Finder As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Finder.Start()
        Port = CType(Finder.LocalEndpoint, Net.IPEndPoint).Port
        Finder.Stop()
        Dim Base As String = String.Format("http://127.0.0.1:{0}/", Port)
        Dim Seen As New List(Of String)
        Using Listener As New Net.HttpListener
            Listener.Prefixes.Add(Base)
            Listener.Start()
            Dim Server As New Threading.Thread(Sub()
                                                   ' The server answers exactly three requests: the
                                                   ' first sets a session cookie, and the third returns
                                                   ' status 500 with the body "oops".
                                                   For i As Integer = 1 To 3
                                                       Dim Context As Net.HttpListenerContext = Listener.GetContext()
                                                       Seen.Add(String.Format("{0}|{1}|{2}", Context.Request.Url.AbsolutePath, Context.Request.Headers("Cookie"), Context.Request.Headers("Referer")))
                                                       If i = 1 Then Context.Response.Headers.Add("Set-Cookie", "session=abc; Path=/")
                                                       If i = 3 Then Context.Response.StatusCode = 500
                                                       Dim Body As Byte() = Text.Encoding.ASCII.GetBytes(If(i = 3, "oops", "ok"))
                                                       Context.Response.OutputStream.Write(Body, 0, Body.Length)
                                                       Context.Response.Close()
                                                   Next
                                               End Sub) With {.IsBackground = True}
            Server.Start()

            Dim Client As New CookieAwareWebClient With {.Timeout = 5000}
            Assert.Equal("ok", Client.DownloadString(Base & "first"))
            Assert.Equal("ok", Client.DownloadString(Base & "second"))
            ' WebUtil.GET is expected to throw on the 500 reply with the reply body as the
            ' exception message.
            Dim Failure As Exception = Assert.ThrowsAny(Of Exception)(Function() WebUtil.GET(New Uri(Base & "third"), New Specialized.NameValueCollection))
            Assert.Equal("oops", Failure.Message)
            ' The join waits for the server thread so that Seen holds all three entries before the
            ' asserts read it.
            Server.Join(5000)
        End Using
        ' The first request carries neither a cookie nor a Referer; the second carries the cookie
        ' that was set and the first URL as its Referer.
        Assert.Equal("/first||", Seen(0))
        Assert.Equal("/second|session=abc|" & Base & "first", Seen(1))

        Using Proxy As New TestPool("", "ok")
            ' TestPool serves as the proxy and answers any request other than getMiningInfo with
            ' "ok"; the cookie passed to the constructor must be sent with its '+' and '='
            ' characters unchanged.
            Dim Given As New CookieAwareWebClient("token=a-b+c==; path=/") With {.Timeout = 5000, .Proxy = New Net.WebProxy("127.0.0.1", Proxy.Port)}
            Assert.Equal("ok", Given.DownloadString("http://bonuscloud.io/"))
            Assert.Contains("Cookie: token=a-b+c==" & vbCrLf, Proxy.Requests.Single)
        End Using
    End Sub

    <Fact>
    Public Sub FindNICsSelectsByNameOrAddressAndGetIP4ReadsIt()
        ' An empty filter is expected to return at least one interface, and the first one must
        ' have an IPv4 address that GetIP4 returns.
        Dim Up As Net.NetworkInformation.NetworkInterface = NicUtil.FindNICs("").Values.First
        Dim Address As Net.NetworkInformation.UnicastIPAddressInformation = Up.GetIPProperties.UnicastAddresses.First(Function(a) a.Address.AddressFamily = Net.Sockets.AddressFamily.InterNetwork)
        Assert.Equal(Address.Address.ToString, NicUtil.GetIP4(Up))
        Assert.Equal({Up.Name}, NicUtil.FindNICs(Up.Name).Keys)
        ' A filter of the form address:mask must find the interface by its address, and a name
        ' with an extra character must find nothing.
        Assert.Contains(Up.Name, NicUtil.FindNICs(Address.Address.ToString & ":" & Address.IPv4Mask.ToString).Keys)
        Assert.Empty(NicUtil.FindNICs(Up.Name & "x"))
        ' stubs/start gives mivo0 two IPv4 addresses.
        Assert.Equal({"mivo0"}, NicUtil.FindNICs("mivo0").Keys)
    End Sub

    <Fact>
    Public Sub CommStateResetDropsTheExchangeButKeepsTheHeight()
        ' Reset must keep Height, clear both request buffers, set Retry and BaseTarget to 0, and
        ' leave MinerText as "mivoVan".
        Dim State As New CommState With {.Height = 9, .ReqData1 = "x", .Retry = 2, .BaseTarget = 4}
        State.ReqData.Append("x")
        State.Reset()
        Assert.Equal(9, State.Height)
        Assert.Equal("", State.ReqData.ToString & State.ReqData1)
        Assert.Equal(0, State.Retry + State.BaseTarget)
        Assert.Equal("mivoVan", State.MinerText)
    End Sub
End Class
