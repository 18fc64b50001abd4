' Rules the network jobs rest on: reading the tools' output and replies, lost targets and
' failed transfers.
Public Class NetworkRuleTests

    ''' <summary>
    ''' The INI key PNG&lt;i&gt; wins over the item URL and its lines are keyed by the target; an
    ''' unresolvable target posts TMO 1, PNG_OUT 1 and its DNS time, and no times; one post per run.
    ''' </summary>
    <Fact>
    Public Sub PingReadsTargetsAndReportsALostOne()
        Probe.Run(Sub()
                      Dim id = Probe.Configure(NetworkTests.Lines("[PNG]", "TIMEOUT=5", "PNG1=127.0.0.1", "PNG_1_PARAM_URL=nohost.invalid", "PNG_1_PARAM_COUNT=2",
                                                                      "PNG_AVG_127.0.0.1=PNG_AVG_IP", "PNG_SND_127.0.0.1=PNG_SND_IP", "PNG_2_PARAM_URL=nohost.invalid", "PNG_2_PARAM_COUNT=2",
                                                                      "PNG_OUT_nohost.invalid=PNG_OUT_LOST") & NetworkTests.Results("PNG", 1, "TMO REC") & NetworkTests.Results("PNG", 2, "TMO AVG DNS"))
                      BSWPing.DoPing()
                      Dim p = Probe.Posts(id)
                      Assert.Single(p)
                      Assert.Equal("0", Probe.Posted(p(0), "PNG_TMO_1"))
                      Assert.Equal("2", Probe.Posted(p(0), "PNG_REC_1"))
                      Assert.Equal("2", Probe.Posted(p(0), "PNG_SND_IP"))
                      Assert.True(Integer.Parse(Probe.Posted(p(0), "PNG_AVG_IP")) >= 0)
                      Assert.Equal("1", Probe.Posted(p(0), "PNG_TMO_2"))
                      Assert.Equal("1", Probe.Posted(p(0), "PNG_OUT_LOST"))
                      Assert.Null(Probe.Posted(p(0), "PNG_AVG_2"))
                      Assert.True(NetworkTests.Num(p(0), "PNG_DNS_2") >= 0)
                  End Sub)
    End Sub

    ''' <summary>
    ''' Traceroutes from the serial: a target that does not resolve gives no hops and AVG 0; an entry
    ''' without URL is skipped; a hop with an IPv6 address counts as a hop but not as answered; a
    ''' trace that outlasts TOUT posts TMO 0.
    ''' </summary>
    <Fact>
    Public Sub TracerouteCountsHopsAndTimesOut()
        Probe.Run(Sub()
                      Dim ini = NetworkTests.Lines("[TCT]", "TCT_COUNT=4", "TCT_1_PARAM_URL=nohost.invalid", "TCT_3_PARAM_URL=::1", "TCT_4_PARAM_URL=127.0.0.1", "TCT_4_PARAM_TOUT=1")
                      For Each n In {1, 3, 4}
                          ini &= NetworkTests.Lines("TCT_" & n & "_PARAM_NHOP=3", If(n < 4, "TCT_" & n & "_PARAM_TOUT=10", "")) & NetworkTests.Results("TCT", n, "AVG HOPS LOOPS MAX TMO TOTAL ROUTE HOPX HOPOK FIN")
                      Next
                      Dim id = Probe.Configure(ini)
                      NetworkTests.RunTraceroutes(30)
                      ' The timed-out dialog's trace thread runs on for about 2 s more, and posts nothing.
                      Probe.WaitUntil(Function() False, 3)
                      Dim p = Probe.Posts(id)
                      Assert.Equal(3, p.Count)
                      Assert.Equal({"0", "0", "0", "1", "0"}, {"HOPS", "HOPOK", "HOPX", "TMO", "AVG"}.Select(Function(k) Probe.Posted(p(0), "TCT_" & k & "_1")))
                      Assert.Equal({"1", "0", "0", "1", "1"}, {"HOPS", "HOPOK", "FIN", "AVG", "TMO"}.Select(Function(k) Probe.Posted(p(1), "TCT_" & k & "_3")))
                      Assert.Equal("0", Probe.Posted(p(2), "TCT_TMO_4"))
                  End Sub)
    End Sub

    ''' <summary>
    ''' Entries without URL are skipped but keep their index; a download from a closed port posts
    ''' TMO 1 and no speed; an INI entry DWLn/DWLn_FILE without "http://" is fetched and its lines
    ''' are keyed by its name.
    ''' </summary>
    <Fact>
    Public Sub DownloadReportsAFailedFetchAndNamedEntries()
        Probe.Run(Sub()
                      Dim id = Probe.Configure(NetworkTests.Lines("[DWL]", "DWL_1_PARAM_URL=http://127.0.0.1:" & NetworkTests.ClosedPort() & "/files/1000", "DWL_1_PARAM_WAITTIME=5",
                                                                      "DWL3=LOOP", "DWL3_FILE=127.0.0.1:8880/files/1000", "DWL3_TIMEOUT=0", "DWL_SPE_LOOP=DWL_SPE_L", "DWL_SIZ_LOOP=DWL_SIZ_L", "DWL_TMO_LOOP=DWL_TMO_L") &
                                                  NetworkTests.Results("DWL", 1, "TMO AVG DNS") & NetworkTests.Results("DWL", 3, "TMO"))
                      BSWcurl.DownloadFile()
                      Dim p = Probe.Posts(id)
                      Assert.Equal(2, p.Count)
                      Assert.Equal("1", Probe.Posted(p(0), "DWL_TMO_1"))
                      Assert.Null(Probe.Posted(p(0), "DWL_AVG_1"))
                      Assert.True(NetworkTests.Num(p(0), "DWL_DNS_1") >= 0)
                      Assert.Equal("0", Probe.Posted(p(1), "DWL_TMO_L"))
                      Assert.Equal("0", Probe.Posted(p(1), "DWL_TMO_3"))
                      Assert.Equal("1000", Probe.Posted(p(1), "DWL_SIZ_L"))
                      Assert.True(NetworkTests.Num(p(1), "DWL_SPE_L") > 0)
                  End Sub)
    End Sub

    ''' <summary>
    ''' Answers each GET on a free loopback port with the reply for its first path segment, and
    ''' records the paths asked.
    ''' </summary>
    Friend Shared Function Serve(replies As Dictionary(Of String, String), asked As List(Of String)) As Net.Sockets.TcpListener
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim t As New Threading.Thread(Sub()
                                          Try
                                              Do
                                                  Using c = l.AcceptTcpClient(), s = c.GetStream(), r As New StreamReader(s)
                                                      Dim path = r.ReadLine().Split(" "c)(1)
                                                      Do While r.ReadLine() <> ""
                                                      Loop
                                                      SyncLock asked
                                                          asked.Add(path)
                                                      End SyncLock
                                                      Dim body = replies(path.Split("/"c)(1))
                                                      Dim a = Text.Encoding.ASCII.GetBytes("HTTP/1.0 200 OK" & vbCrLf & "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & body)
                                                      s.Write(a, 0, a.Length)
                                                  End Using
                                              Loop
                                          Catch ex As Exception
                                          End Try
                                      End Sub)
        t.IsBackground = True
        t.Start()
        Return l
    End Function

    ''' <summary>
    ''' Reply fields are taken by position: "a=b=c" gives b and a field without '=' an empty value;
    ''' a short reply skips its entry, which does not count toward RTR_COUNT, so the next entry is
    ''' asked and the one after RTR_COUNT posted probes is not.
    ''' </summary>
    <Fact>
    Public Sub ReverseTracerouteReadsReplyFields()
        Probe.Run(Sub()
                      Dim full = "NUMHOPS={0};NUMNULLS;NUMLOOPS=2=9;D=1;E=2;F=3;G=4;H=5;I=6;TIMEEXECUTION=7"
                      Dim asked As New List(Of String)
                      Dim l = Serve(New Dictionary(Of String, String) From {{"a", String.Format(full, 4)}, {"b", "NUMHOPS=9;NUMNULLS=1"}, {"c", String.Format(full, 5)}, {"d", String.Format(full, 6)}}, asked)
                      Try
                          Dim ini = NetworkTests.Lines("[RTR]", "RTR_COUNT=2")
                          For n = 1 To 4
                              ini &= NetworkTests.Lines("RTR_" & n & "_PARAM_URL=http://127.0.0.1:" & CType(l.LocalEndpoint, Net.IPEndPoint).Port, "RTR_" & n & "_PARAM_PAGE=" & "abcd".Substring(n - 1, 1), "RTR_" & n & "_PARAM_MAXHOPS=1") &
                                  NetworkTests.Results("RTR", n, "NUMHOPS NUMNULLS NUMLOOPS TIMEEXECUTION")
                          Next
                          Dim id = Probe.Configure(ini)
                          ' Not asserted (reported bug): the short reply's first lines stay in RET and go
                          ' out with entry 3's post.
                          BSWReverseTraceroute.Start()
                          Dim p = Probe.Posts(id)
                          Assert.Equal({"/a/1", "/b/1", "/c/1"}, asked)
                          Assert.Equal(2, p.Count)
                          Assert.Equal("4", Probe.Posted(p(0), "RTR_NUMHOPS_1"))
                          Assert.Equal("", Probe.Posted(p(0), "RTR_NUMNULLS_1"))
                          Assert.Equal("2", Probe.Posted(p(0), "RTR_NUMLOOPS_1"))
                          Assert.Equal("7", Probe.Posted(p(0), "RTR_TIMEEXECUTION_1"))
                          Assert.Equal("5", Probe.Posted(p(1), "RTR_NUMHOPS_3"))
                      Finally
                          l.Stop()
                      End Try
                  End Sub)
    End Sub

    ''' <summary>
    ''' CalculateDNS keys its lines by the page's host, whatever its web scheme.
    ''' </summary>
    <Fact>
    Public Sub DnsKeysLinesByThePageHost()
        Probe.Run(Sub()
                      Probe.Configure(NetworkTests.Lines("[DNS]", "DNS_OUT_localhost=DNS_OUT_L"))
                      BSWDns.CalculateDNS("https://localhost/page")
                      Assert.Contains("DNS_OUT_L=", BSWVars.RET)
                      BSWVars.RET = ""
                  End Sub)
    End Sub
End Class
