' Network jobs (D, 3, S, R, Q, 6, M and the sniffer's counters) run as the program joins them,
' against the loopback stand-ins, checked at what reaches the QoE stand-in.
Public Class NetworkTests

    ''' <summary>INI text from lines.</summary>
    Friend Shared Function Lines(ParamArray l As String()) As String
        Return String.Join(vbCrLf, l) & vbCrLf
    End Function

    ''' <summary>Result keys ID_n_RESULT_P=ID_P_n for each name P in params.</summary>
    Friend Shared Function Results(id As String, n As Integer, params As String) As String
        Return String.Concat(params.Split(" "c).Select(Function(p) id & "_" & n & "_RESULT_" & p & "=" & id & "_" & p & "_" & n & vbCrLf))
    End Function


    ''' <summary>A loopback port that nothing listens on.</summary>
    Friend Shared Function ClosedPort() As Integer
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        ClosedPort = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
    End Function

    ''' <summary>
    ''' Runs test S through ProcessSerial. A traceroute dialog still open after the seconds is
    ''' closed and fails the test: its trace thread can fail before the dialog has a window, stop
    ''' its timeout and leave it open for good.
    ''' </summary>
    Friend Shared Sub RunTraceroutes(seconds As Integer)
        Dim hung = False
        Dim guard As New Timer With {.Interval = seconds * 1000}
        AddHandler guard.Tick, Sub()
                                   hung = True
                                   Application.OpenForms.OfType(Of BSWTracerout)().ToList().ForEach(Sub(f) f.Close())
                               End Sub
        BSWVars.Serial = "S"
        BSWMain.CurrentTestPosition = -1
        guard.Start()
        BSWMain.ProcessSerial()
        guard.Dispose()
        Assert.False(hung, "a traceroute dialog did not close")
    End Sub

    ''' <summary>A posted value as a number (posts use dot decimals).</summary>
    Friend Shared Function Num(body As String, key As String) As Double
        Return Double.Parse(Probe.Posted(body, key), Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Test D: a curl download of the stand-in's file posts TMO 0, curl's speed, time and size, and dig's DNS time.</summary>
    <Fact>
    Public Sub DownloadPostsCurlSpeedTimeSizeAndDns()
        Probe.Run(Sub()
                      Dim id = Probe.Configure(Lines("[DWL]", "DWL_1_PARAM_URL=http://127.0.0.1:8880/files/200000", "DWL_1_PARAM_WAITTIME=10") & Results("DWL", 1, "TMO AVG TIM SIZ DNS"))
                      BSWVars.TestRunning = True
                      BSWcurl.DownloadFile()
                      Dim p = Probe.Posts(id)
                      Assert.Single(p)
                      Assert.Equal("0", Probe.Posted(p(0), "DWL_TMO_1"))
                      Assert.Equal("200000", Probe.Posted(p(0), "DWL_SIZ_1"))
                      Assert.True(Num(p(0), "DWL_AVG_1") > 0)
                      Assert.True(Num(p(0), "DWL_TIM_1") > 0)
                      Assert.True(Num(p(0), "DWL_DNS_1") >= 0)
                      Assert.False(BSWVars.TestRunning)
                  End Sub)
    End Sub

    ''' <summary>Test 3: fping to 127.0.0.1 posts sent, received, lost, TMO 0 and whole-number min &lt;= avg &lt;= max and jitter.</summary>
    <Fact>
    Public Sub PingPostsMinMaxAverageJitterSentReceived()
        Probe.Run(Sub()
                      Dim id = Probe.Configure(Lines("[PNG]", "TIMEOUT=5", "PNG_1_PARAM_URL=127.0.0.1", "PNG_1_PARAM_COUNT=3") & Results("PNG", 1, "AVG JIT MIN MAX SND REC TMO LOS"))
                      BSWPing.DoPing()
                      Dim p = Probe.Posts(id)
                      Assert.Single(p)
                      Assert.Equal("3", Probe.Posted(p(0), "PNG_SND_1"))
                      Assert.Equal("3", Probe.Posted(p(0), "PNG_REC_1"))
                      Assert.Equal("0", Probe.Posted(p(0), "PNG_LOS_1"))
                      Assert.Equal("0", Probe.Posted(p(0), "PNG_TMO_1"))
                      Dim min = Integer.Parse(Probe.Posted(p(0), "PNG_MIN_1")), max = Integer.Parse(Probe.Posted(p(0), "PNG_MAX_1"))
                      Dim avg = Integer.Parse(Probe.Posted(p(0), "PNG_AVG_1")), jit = Integer.Parse(Probe.Posted(p(0), "PNG_JIT_1"))
                      Assert.True(min <= avg AndAlso avg <= max AndAlso jit >= 0)
                  End Sub)
    End Sub

    ''' <summary>Test S from the serial: tracert to 127.0.0.1 posts one hop, AVG 1 (the "&lt;1 ms" hop), FIN 1, TMO 1 and the route.</summary>
    <Fact>
    Public Sub TracerouteFromSerialPostsHopsAvgFin()
        Probe.Run(Sub()
                      Dim id = Probe.Configure(Lines("[TCT]", "TCT_COUNT=1", "TCT_1_PARAM_URL=127.0.0.1", "TCT_1_PARAM_NHOP=5", "TCT_1_PARAM_TOUT=10") & Results("TCT", 1, "AVG HOPS LOOPS MAX TMO TOTAL ROUTE HOPX HOPOK FIN"))
                      RunTraceroutes(20)
                      Dim p = Probe.Posts(id)
                      Assert.Single(p)
                      Assert.Equal("1", Probe.Posted(p(0), "TCT_HOPS_1"))
                      Assert.Equal("1", Probe.Posted(p(0), "TCT_AVG_1"))
                      Assert.Equal("1", Probe.Posted(p(0), "TCT_FIN_1"))
                      Assert.Equal("1", Probe.Posted(p(0), "TCT_TMO_1"))
                      Assert.Equal("127.0.0.1", Probe.Posted(p(0), "TCT_ROUTE_1"))
                      Assert.False(BSWVars.TestRunning)
                  End Sub)
    End Sub

    ''' <summary>Test R: RTR_COUNT 2 with two entries probes and posts each once with its own keys, then ends the test.</summary>
    <Fact>
    Public Sub ReverseTraceroutePostsEachEntryOnce()
        Probe.Run(Sub()
                      Dim ini = Lines("[MAIN]", "SERVER=127.0.0.1:8880", "[RTR]", "RTR_COUNT=2")
                      For n = 1 To 2
                          ini &= Lines("RTR_" & n & "_PARAM_URL=http://127.0.0.1:8880/rtr", "RTR_" & n & "_PARAM_PAGE=p" & n, "RTR_" & n & "_PARAM_MAXHOPS=2") & Results("RTR", n, "NUMHOPS NUMNULLS TIMEEXECUTION")
                      Next
                      Dim id = Probe.Configure(ini)
                      BSWVars.TestRunning = True
                      BSWReverseTraceroute.Start()
                      Dim p = Probe.Posts(id)
                      Assert.Equal(2, p.Count)
                      For n = 1 To 2
                          Assert.Equal("1", Probe.Posted(p(n - 1), "RTR_NUMHOPS_" & n))
                          Assert.Equal("0", Probe.Posted(p(n - 1), "RTR_NUMNULLS_" & n))
                          Assert.True(Num(p(n - 1), "RTR_TIMEEXECUTION_" & n) > 0)
                          Assert.Null(Probe.Posted(p(n - 1), "RTR_NUMHOPS_" & (3 - n)))
                      Next
                      Assert.False(BSWVars.TestRunning)
                  End Sub)
    End Sub

    ''' <summary>
    ''' Test Q: each of two entries (1 and 2 threads) posts its threads, mean size in KiB, speed and
    ''' time, and entry 1's INI key URL1 wins over its item URL; a third entry, whose downloads come
    ''' back empty, is tried RETRY times after the others succeeded.
    ''' </summary>
    <Fact>
    Public Sub BandwidthStressPostsAveragesOfEachEntry()
        Probe.Run(Sub()
                      ' ThreadDownloadFile runs once a process (Contador stays).
                      Dim asked As New List(Of String)
                      Dim empty = NetworkRuleTests.Serve(New Dictionary(Of String, String) From {{"empty", ""}}, asked)
                      Try
                          Dim ini = Lines("[TDF]", "COUNT=3", "URL1=http://127.0.0.1:8880/files/10240", "TDF_3_PARAM_URL=http://127.0.0.1:" & CType(empty.LocalEndpoint, Net.IPEndPoint).Port & "/empty",
                                          "TDF_3_PARAM_NUMTHREAD=1", "TDF_3_PARAM_RETRY=3", "TDF_3_PARAM_TIMEOUT=2", "TDF_3_PARAM_TIMEDOWNLOAD=5") & Results("TDF", 3, "AVGSPEED")
                          For n = 1 To 2
                              ini &= Lines("TDF_" & n & "_PARAM_URL=http://127.0.0.1:8880/files/" & If(n = 1, 1, 20480), "TDF_" & n & "_PARAM_NUMTHREAD=" & n, "TDF_" & n & "_PARAM_RETRY=1", "TDF_" & n & "_PARAM_TIMEOUT=2", "TDF_" & n & "_PARAM_TIMEDOWNLOAD=5") & Results("TDF", n, "AVGSPEED AVGTIME AVGSIZE NUMTHREAD")
                          Next
                          Dim id = Probe.Configure(ini)
                          BSWVars.TestRunning = True
                          BSWcurl.ThreadDownloadFile()
                          Dim p = Probe.Posts(id)
                          Assert.Equal(3, p.Count)
                          For n = 1 To 2
                              Assert.Equal(CStr(n), Probe.Posted(p(n - 1), "TDF_NUMTHREAD_" & n))
                              Assert.Equal(CStr(n * 10), Probe.Posted(p(n - 1), "TDF_AVGSIZE_" & n))
                              Assert.True(Num(p(n - 1), "TDF_AVGSPEED_" & n) > 0)
                              Assert.True(Num(p(n - 1), "TDF_AVGTIME_" & n) > 0)
                          Next
                          Assert.Equal("0", Probe.Posted(p(2), "TDF_AVGSPEED_3"))
                          Assert.Equal(3, asked.Count)
                          Assert.False(BSWVars.TestRunning)
                      Finally
                          empty.Stop()
                      End Try
                  End Sub)
    End Sub

    ''' <summary>
    ''' An FTP server on a free loopback port for one download: any RETR gets three 1000-byte
    ''' chunks, each after a pause of ms.
    ''' </summary>
    Private Shared Function SlowFtp(ms As Integer) As Net.Sockets.TcpListener
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim t As New Threading.Thread(Sub()
                                          Try
                                              Using c = l.AcceptTcpClient(), s = c.GetStream(), r As New StreamReader(s), w As New StreamWriter(s) With {.AutoFlush = True, .NewLine = vbCrLf}
                                                  Dim data As Net.Sockets.TcpListener = Nothing
                                                  w.WriteLine("220 ready")
                                                  Do
                                                      Dim cmd = r.ReadLine()
                                                      Select Case cmd.Split(" "c)(0).ToUpper()
                                                          Case "USER" : w.WriteLine("331 password")
                                                          Case "PASS" : w.WriteLine("230 in")
                                                          Case "PWD" : w.WriteLine("257 ""/""")
                                                          Case "PASV"
                                                              data = New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
                                                              data.Start()
                                                              Dim port = CType(data.LocalEndpoint, Net.IPEndPoint).Port
                                                              w.WriteLine("227 Entering Passive Mode (127,0,0,1," & (port \ 256) & "," & (port Mod 256) & ")")
                                                          Case "RETR"
                                                              w.WriteLine("150 sending")
                                                              Using d = data.AcceptTcpClient(), ds = d.GetStream()
                                                                  For i = 1 To 3
                                                                      Threading.Thread.Sleep(ms)
                                                                      ds.Write(New Byte(999) {}, 0, 1000)
                                                                  Next
                                                              End Using
                                                              w.WriteLine("226 done")
                                                          Case Else : w.WriteLine("200 ok")
                                                      End Select
                                                  Loop
                                              End Using
                                          Catch ex As Exception
                                          End Try
                                      End Sub)
        t.IsBackground = True
        t.Start()
        Return l
    End Function

    ''' <summary>
    ''' Test 6: the stand-in's FTP file posts TMO 0 and TIM; an entry at a closed port posts TMO 1;
    ''' a server that pauses between chunks within the entry's TIMEOUT posts TMO 0, one that pauses
    ''' longer TMO 1; one post.
    ''' </summary>
    <Fact>
    Public Sub FtpPostsTimeAndTimeoutOfEachEntry()
        Probe.Run(Sub()
                      Dim slow = SlowFtp(100), stalled = SlowFtp(3000)
                      Try
                          Dim id = Probe.Configure(Lines("[FTP]", "FTP1=127.0.0.1:2121", "PAR1=USR=pridenor;PWD=pridenor;FILE=qoe.bin;TIMEOUT=10",
                                               "FTP2=127.0.0.1:" & ClosedPort(), "PAR2=USR=pridenor;PWD=pridenor;FILE=qoe.bin;TIMEOUT=5",
                                               "FTP3=127.0.0.1:" & CType(slow.LocalEndpoint, Net.IPEndPoint).Port, "PAR3=USR=u;PWD=p;FILE=f;TIMEOUT=5",
                                               "FTP4=127.0.0.1:" & CType(stalled.LocalEndpoint, Net.IPEndPoint).Port, "PAR4=USR=u;PWD=p;FILE=f;TIMEOUT=1") &
                                               Results("FTP", 1, "TMO TIM") & Results("FTP", 2, "TMO") & Results("FTP", 3, "TMO") & Results("FTP", 4, "TMO"))
                          BSWVars.TestRunning = True
                          BSWFTP.FtpTest()
                          Dim p = Probe.Posts(id)
                          Assert.Single(p)
                          Assert.Equal("0", Probe.Posted(p(0), "FTP_TMO_1"))
                          Assert.True(Num(p(0), "FTP_TIM_1") > 0)
                          Assert.Equal("1", Probe.Posted(p(0), "FTP_TMO_2"))
                          Assert.Equal("0", Probe.Posted(p(0), "FTP_TMO_3"))
                          Assert.Equal("1", Probe.Posted(p(0), "FTP_TMO_4"))
                          Assert.False(BSWVars.TestRunning)
                      Finally
                          slow.Stop()
                          stalled.Stop()
                      End Try
                  End Sub)
    End Sub

    ''' <summary>Test M: a mail to the SMTP stand-in posts TMO 0 and TIM; one to a closed port posts TMO 1 and no TIM.</summary>
    <Fact>
    Public Sub MailPostsTimeAndTimeoutOfEachEntry()
        Probe.Run(Sub()
                      Dim ini = Lines("[MAIL]")
                      For Each e In {"1=127.0.0.1:2525", "2=127.0.0.1:" & ClosedPort()}
                          Dim n = e.Substring(0, 1)
                          ini &= Lines("MAIL_" & n & "_PARAM_SMTP" & e.Substring(1), "MAIL_" & n & "_PARAM_FROM=probe@pridenor.test", "MAIL_" & n & "_PARAM_TO=qoe@pridenor.test", "MAIL_" & n & "_PARAM_WAITTIME=5") & Results("MAIL", CInt(n), "TMO TIM")
                      Next
                      Dim id = Probe.Configure(ini)
                      BSWVars.TestRunning = True
                      BSWMail.Start()
                      Dim p = Probe.Posts(id)
                      Assert.Single(p)
                      Assert.Equal("0", Probe.Posted(p(0), "MAIL_TMO_1"))
                      Assert.True(Num(p(0), "MAIL_TIM_1") > 0)
                      Assert.Equal("1", Probe.Posted(p(0), "MAIL_TMO_2"))
                      Assert.Null(Probe.Posted(p(0), "MAIL_TIM_2"))
                      Assert.False(BSWVars.TestRunning)
                  End Sub)
    End Sub

    ''' <summary>
    ''' StartSniffer counts the loopback packets: a refused connect's RST+ACK counts in rst and
    ''' rstack, and SYNs that a full listen queue makes the client send again count in seqdup.
    ''' StartSniffer again sets every counter back to 0.
    ''' </summary>
    <Fact>
    Public Sub SnifferCountsLoopbackTrafficAndRestartResets()
        Probe.Run(Sub()
                      Probe.Configure("")
                      Sniffer.StartSniffer()
                      Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
                      Dim cs As New List(Of Net.Sockets.TcpClient)
                      Try
                          Try
                              Using c As New Net.Sockets.TcpClient()
                                  c.Connect("127.0.0.1", ClosedPort())
                              End Using
                          Catch ex As Net.Sockets.SocketException
                          End Try
                          Assert.True(Probe.WaitUntil(Function() Sniffer.rst >= 1 AndAlso Sniffer.rstack >= 1 AndAlso Sniffer.tcpcount >= 2, 3))
                          l.Start(1)
                          For i = 1 To 4
                              cs.Add(New Net.Sockets.TcpClient())
                              cs(cs.Count - 1).BeginConnect("127.0.0.1", CType(l.LocalEndpoint, Net.IPEndPoint).Port, Nothing, Nothing)
                          Next
                          Assert.True(Probe.WaitUntil(Function() Sniffer.seqdup >= 1, 5))
                          Sniffer.StartSniffer()
                          Assert.Equal({0UL, 0UL, 0UL, 0UL, 0UL, 0UL}, {Sniffer.tcpcount, Sniffer.udpcount, Sniffer.rst, Sniffer.rstack, CULng(Sniffer.seqdup), CULng(Sniffer.ackdup)})
                      Finally
                          Sniffer.StopSniffer()
                          cs.ForEach(Sub(c) c.Close())
                          l.Stop()
                      End Try
                  End Sub)
    End Sub

End Class
