' Jobs that read web pages. WebBrowser has no engine under Mono, so each job test follows the
' job's timeout path from ProcessSerial to what reaches the QoE stand-in, and checks that the job
' ends: TestRunning back to False and its timer stopped.
Public Class PageTests
    Private Const Web As String = "http://127.0.0.1:8880/web/"

    ' BSW's first Show runs its Load (Initalize: server sync, CycleSerial and Network started):
    ' done here once, then those timers are stopped so only the test drives ProcessSerial.
    Private Shared Function Ini(ByVal ParamArray lines() As String) As String
        Return String.Join(vbCrLf, lines) & vbCrLf
    End Function

    Private Shared Function Watch(ByVal tick As Action) As System.Windows.Forms.Timer
        Dim t As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler t.Tick, Sub() tick()
        t.Start()
        Return t
    End Function

    ''' <summary>
    ''' Runs serial code through ProcessSerial with the configuration, calls started once it has
    ''' returned, pumps until TestRunning is False and returns the monitor id. A job still holding
    ''' after the seconds is ended by a throw from inside its hold, and the test fails.
    ''' </summary>
    Private Shared Function RunCode(ByVal code As String, ByVal config As String, ByVal seconds As Double, Optional ByVal started As Action = Nothing) As String
        Dim id As String = Probe.Configure(config)
        BSWVTRSpeedtest.VTRNAC = 0
        BSWVTRSpeedtest.VTRINT = 0
        BSWVars.Serial = code
        BSWMain.CurrentTestPosition = -1
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Dim late As Boolean = False
        Dim dog As System.Windows.Forms.Timer = Watch(Sub()
                                                          If sw.Elapsed.TotalSeconds < seconds Then Return
                                                          late = True
                                                          Throw New TimeoutException(code & " held past " & seconds & " s")
                                                      End Sub)
        Try
            ProcessSerial()
            If started IsNot Nothing Then started()
            Probe.WaitUntil(Function() Not BSWVars.TestRunning, seconds + 1)
        Finally
            dog.Stop()
        End Try
        Assert.False(late, code & " held past " & seconds & " s")
        Assert.False(BSWVars.TestRunning, code & " did not end")
        Return id
    End Function

    ' The next ProcessSerial posts what the job left in RET and ends the serial; one post in all.
    Private Shared Function Finish(ByVal id As String) As String
        ProcessSerial()
        Assert.Equal(-1, BSWMain.CurrentTestPosition)
        Return Assert.Single(Probe.Posts(id))
    End Function

    Private Shared Function Lines(ByVal body As String) As String()
        Return body.Substring(body.IndexOf("data=") + 5).Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>
    ''' 4: START holds until the page holds "&lt;/HTML&gt;" or its hard-coded 40 s countdown ends;
    ''' the test ends that countdown once the hold has lasted 1 s. TIMEOUT reports TMO 1 and the
    ''' page's OUT key, once, and the next page starts; DONE posts and stops HTTPTimer.
    ''' </summary>
    <Fact>
    Public Sub HttpPageTimesOut()
        Probe.Run(Sub()
                      Const url As String = Web & "page"
                      Dim held As New Stopwatch
                      Dim w As System.Windows.Forms.Timer = Nothing
                      Dim id As String = RunCode("4", Ini("[HTTP]", "HTTP_1_PARAM_URL=" & url, "HTTP_1_RESULT_TMO=HTTP_TMO_1", "HTTP_1_RESULT_TCP=HTTP_TCP_1", "HTTP_1_RESULT_DNS=HTTP_DNS_1",
                                                          "HTTP_2_PARAM_URL=" & url & "2", "HTTP_2_RESULT_TMO=HTTP_TMO_2", "[WEB]", "WEB_OUT_" & url & "=HTTP_OUT_1"), 20,
                                                 Sub() w = Watch(Sub()
                                                                     If BSWVars.Test.Action = "PROCESSING" AndAlso Probe.Window.PingTestLabel.Text.StartsWith(url) Then
                                                                         held.Start()
                                                                         If held.Elapsed.TotalSeconds >= 1 Then BSWTimer.StartTimer(0)
                                                                     End If
                                                                 End Sub))
                      w.Stop()
                      Assert.True(held.Elapsed.TotalSeconds >= 1)
                      Assert.Equal("DONE", BSWVars.Test.Action)
                      Assert.False(Probe.Window.HTTPTimer.Enabled)
                      Dim body As String = Finish(id)
                      Assert.Equal({"HTTP_TMO_1 1"}, Lines(body).Where(Function(l) l.StartsWith("HTTP_TMO_1 ")))
                      Assert.Equal({"HTTP_OUT_1 1"}, Lines(body).Where(Function(l) l.StartsWith("HTTP_OUT_1 ")))
                      Assert.NotNull(Probe.Posted(body, "HTTP_TCP_1"))
                      Assert.True(CInt(Probe.Posted(body, "HTTP_DNS_1")) >= 0)
                      Assert.Equal("1", Probe.Posted(body, "HTTP_TMO_2"))
                  End Sub)
    End Sub

    ''' <summary>
    ''' T: once TOR1_TIMEOUT has passed the torrent job posts the peak (MAX) and the mean of the
    ''' network samples since its start (AVG) times 1000; two samples stand in for the Network
    ''' timer.
    ''' </summary>
    <Fact>
    Public Sub TorrentPostsPeakAndAverage()
        Probe.Run(Sub()
                      Dim sw As Stopwatch = Stopwatch.StartNew()
                      Dim id As String = RunCode("T", Ini("[TOR]", "TOR1=" & Web & "torrent", "TOR1_TIMEOUT=2", "TOR_1_RESULT_MAX=TOR_MAX_1", "TOR_1_RESULT_AVG=TOR_AVG_1"), 8,
                                                 Sub()
                                                     BSWVars.DataNet(0, 199) = 100
                                                     BSWVars.DataNet(0, 200) = 300
                                                     BSWTools.AVGC = 2
                                                     BSWVars.Test.BandwidthDown = 2.5
                                                 End Sub)
                      Assert.True(sw.Elapsed.TotalSeconds >= 2)
                      Assert.False(Probe.Window.TorrentTimer.Enabled)
                      Dim body As String = Finish(id)
                      Assert.Equal("2500", Probe.Posted(body, "TOR_MAX_1"))
                      Assert.Equal("200000", Probe.Posted(body, "TOR_AVG_1"))
                  End Sub)
    End Sub

    ''' <summary>
    ''' V (7 runs the same InitVideo): the player page never loads, so after YOU1_TIMEOUT the
    ''' video is reported as timed out with its DNS time, the empty slots are skipped and the job
    ''' ends; the next ProcessSerial posts its lines.
    ''' </summary>
    <Fact>
    Public Sub VideoTimesOut()
        Probe.Run(Sub()
                      Dim id As String = RunCode("V", Ini("[YOU]", "YOU1=loopvideo", "YOU1_TIMEOUT=1", "YOU_OUT_loopvideo=YOU_OUT_1", "YOU_1_RESULT_TMO=YOU_TMO_1",
                                                          "YOU_1_RESULT_EXP=YOU_EXP_1", "YOU_1_RESULT_AVG=YOU_AVG_1", "YOU_1_RESULT_PLY=YOU_PLY_1", "YOU_1_RESULT_DNS=YOU_DNS_1",
                                                          "[DNS]", "DNS_TMO_www.youtube.com=DNS_TMO_YOU", "DNS_OUT_www.youtube.com=DNS_OUT_YOU"), 8)
                      Assert.Equal("VIDEO", BSWVars.VideoType)
                      Assert.False(Probe.Window.YouTubeTimer2.Enabled)
                      Assert.False(BSWTimer.TimeOut())
                      Assert.Empty(Probe.Posts(id))
                      Dim body As String = Finish(id)
                      Assert.Equal("1", Probe.Posted(body, "YOU_TMO_1"))
                      Assert.Equal("1", Probe.Posted(body, "YOU_OUT_1"))
                      Assert.Equal("0", Probe.Posted(body, "YOU_EXP_1"))
                      Assert.Equal("1", Probe.Posted(body, "YOU_PLY_1"))
                      Assert.Null(Probe.Posted(body, "YOU_AVG_1"))
                      Assert.Equal("1", Probe.Posted(body, "DNS_OUT_YOU"))
                      Assert.Equal(Probe.Posted(body, "DNS_TMO_YOU"), Probe.Posted(body, "YOU_DNS_1"))
                  End Sub)
    End Sub

    ''' <summary>
    ''' K: the item's script runs, no result shows, so after OKL1_TIMEOUT the item is reported with
    ''' TMO 1 and its OUT key; the empty slots are skipped and the module's timer stops.
    ''' </summary>
    <Fact>
    Public Sub OoklaTimesOut()
        Probe.Run(Sub()
                      Dim id As String = RunCode("K", Ini("[OKL]", "OKL1=LOOPOKL", "OKL1_TIMEOUT=1", "OKL1_SCRIPT=navigate 0 " & Web & "ookla", "OKL_OUT_LOOPOKL=OKL_OUT_1",
                                                          "OKL_DNL_LOOPOKL=OKL_DNL_1", "[LSP]", "LSP_1_RESULT_TMO=OKL_TMO_1", "LSP_1_RESULT_TCP=OKL_TCP_1"), 30)
                      Dim timer1 As Object = GetType(BSWOokla).GetField("Timer1", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
                      Assert.False(CType(timer1, System.Windows.Forms.Timer).Enabled)
                      Assert.Empty(Probe.Posts(id))
                      Dim body As String = Finish(id)
                      Assert.Equal("1", Probe.Posted(body, "OKL_TMO_1"))
                      Assert.Equal("1", Probe.Posted(body, "OKL_OUT_1"))
                      Assert.NotNull(Probe.Posted(body, "OKL_TCP_1"))
                      Assert.Null(Probe.Posted(body, "OKL_DNL_1"))
                  End Sub)
    End Sub

    Private Shared ReadOnly Snd() As String = {"[SND]", "SND1=LOOPSND", "SND1_TIMEOUT=1", "SND1_SCRIPT=navigate 0 " & Web & "snd", "SND_OUT_LOOPSND=SND_OUT_1", "SND_AVG_LOOPSND=SND_AVG_1"}

    ''' <summary>
    ''' N (for the generic speed tests C, G, N, I): runs SND1_SCRIPT, polls the page until
    ''' SND1_TIMEOUT, then reports SND's OUT key as 1, and nothing else, and ends.
    ''' </summary>
    <Fact>
    Public Sub GenericSpeedtestTimesOut()
        Probe.Run(Sub()
                      Dim sw As Stopwatch = Stopwatch.StartNew()
                      Dim id As String = RunCode("N", Ini(Snd), 10)
                      Assert.True(sw.Elapsed.TotalSeconds >= 1)
                      Assert.False(BSWTimer.TimeOut())
                      Assert.Empty(Probe.Posts(id))
                      Assert.Equal({"SND_OUT_1 1"}, Lines(Finish(id)))
                  End Sub)
    End Sub

    ''' <summary>
    ''' I reads SID (script, timeout, OUT key), not SND. C opens its own page at 0,0 750x550 and
    ''' holds 13 s before its SND1_TIMEOUT; G holds 65 s in a script "sleep", ended here by a throw
    ''' that RunScript swallows, then times out as N does.
    ''' </summary>
    <Fact>
    Public Sub GenericSpeedtestBranches()
        Probe.Run(Sub()
                      Dim id As String = RunCode("I", Ini("[SND]", "SND1_TIMEOUT=30", "SND_OUT_LOOPSND=SND_OUT_1", "[SID]", "SID1=LOOPSID", "SID1_TIMEOUT=1", "SID1_SCRIPT=analyse 0 1 2 3 4", "SID_OUT_LOOPSID=SID_OUT_1"), 10)
                      Assert.Equal({1, 2, 3, 4}, {BSWScript.REDBOXL, BSWScript.REDBOXT, BSWScript.REDBOXW, BSWScript.REDBOXH})
                      Assert.Equal({"SID_OUT_1 1"}, Lines(Finish(id)))

                      Dim b As WebBrowser = Probe.Window.WebBrowser1
                      Dim seen As String = ""
                      Dim w As System.Windows.Forms.Timer = Watch(Sub()
                                                                      If Not IsNumeric(Probe.Window.DSLEEP.Text) Then Return
                                                                      If seen = "" Then seen = String.Join(",", b.Left, b.Top, b.Width, b.Height, Probe.Window.DSLEEP.Text)
                                                                      If BSWVars.CurrentTestID = "G" Then Throw New TimeoutException("ends the 65 s sleep")
                                                                  End Sub)
                      Dim sw As Stopwatch = Stopwatch.StartNew()
                      id = RunCode("C", Ini(Snd), 25)
                      Assert.True(sw.Elapsed.TotalSeconds >= 14)
                      Assert.Equal("0,0,750,550,12", seen)
                      Assert.Equal({"SND_OUT_1 1"}, Lines(Finish(id)))

                      seen = ""
                      id = RunCode("G", Ini(Snd), 10)
                      w.Stop()
                      Assert.Equal("-200,-800,750,1300,65", seen)
                      Assert.Equal({"SND_OUT_1 1"}, Lines(Finish(id)))
                  End Sub)
    End Sub

    Private Shared Function VtrLog() As String
        Return File.ReadAllLines("c:\pridenor\Log\" & System.Net.Dns.GetHostName & ".VTR.txt").Last()
    End Function

    ''' <summary>
    ''' 1 (E is NAC too; 2 and F INT): DNS, page load, then after TimeOutLoadPage the NAC
    ''' timeout: logs -1 speeds, reports TMO 1 under LSP_0 with SND/SNU OUT 0 and no speeds; DONE
    ''' posts and stops VTRSpeedtestTimer.
    ''' </summary>
    <Fact>
    Public Sub VtrSpeedtestTimesOut()
        Probe.Run(Sub()
                      Dim id As String = RunCode("1", Ini("[VTR]", "TimeOutLoadPage=1", "[SND]", "SND1=LOOPSND", "SND_OUT_LOOPSND=SND_OUT_1", "SND_TCP_LOOPSND=SND_TCP_1", "SND_AVG_LOOPSND=SND_AVG_1",
                                                          "[SNU]", "SNU1=LOOPSNU", "SNU_OUT_LOOPSNU=SNU_OUT_1", "[LSP]", "LSP_0_RESULT_TMO=VTR_TMO", "[DNS]", "DNS_OUT_speedtestvtr.vtr.net=DNS_OUT_VTR"), 45)
                      Assert.False(Probe.Window.VTRSpeedtestTimer.Enabled)
                      Assert.EndsWith(";SITE=VTR-NAC;MAXDOWN=-1;MAXUP=-1", VtrLog())
                      Dim body As String = Finish(id)
                      Assert.Equal("1", Probe.Posted(body, "VTR_TMO"))
                      Assert.Equal("0", Probe.Posted(body, "SND_OUT_1"))
                      Assert.Equal("0", Probe.Posted(body, "SNU_OUT_1"))
                      Assert.NotNull(Probe.Posted(body, "SND_TCP_1"))
                      Assert.Null(Probe.Posted(body, "SND_AVG_1"))
                      Assert.Equal("1", Probe.Posted(body, "DNS_OUT_VTR"))
                  End Sub)
    End Sub

    ''' <summary>
    ''' A K item whose script is "2" queues an INT speed test at its index; ProcessSerial runs the
    ''' queue before the serial moves on, BSW drives it as INT, and its timeout reports under
    ''' SID/SIU and LSP_&lt;index&gt; and clears the queue. The page wait is skipped (see above).
    ''' </summary>
    <Fact>
    Public Sub VtrQueuedFromOoklaRunsInt()
        Probe.Run(Sub()
                      Dim id As String = RunCode("K", Ini("[OKL]", "OKL1_SCRIPT=2", "[SND]", "SND1=LOOPSND", "SND_OUT_LOOPSND=SND_OUT_1", "[SID]", "SID1=LOOPSID", "SID_OUT_LOOPSID=SID_OUT_1",
                                                          "[SIU]", "SIU1=LOOPSIU", "SIU_OUT_LOOPSIU=SIU_OUT_1", "[LSP]", "LSP_1_RESULT_TMO=OKL_TMO_1"), 10)
                      Assert.Equal(1, BSWVTRSpeedtest.VTRINT)
                      ProcessSerial()
                      Assert.Equal("2", BSWVars.Test.Test)
                      Assert.Equal(0, BSWMain.CurrentTestPosition)
                      Assert.True(Probe.Window.VTRSpeedtestTimer.Enabled)
                      BSWVars.Test.Action = "TIMEOUT"
                      Probe.Window.VTRSpeedtestTimer.Interval = 100
                      Assert.True(Probe.WaitUntil(Function() Not BSWVars.TestRunning, 5))
                      Assert.False(Probe.Window.VTRSpeedtestTimer.Enabled)
                      Assert.Equal(0, BSWVTRSpeedtest.VTRINT)
                      Assert.EndsWith(";SITE=VTR-INT;MAXDOWN=-1;MAXUP=-1", VtrLog())
                      Dim body As String = Finish(id)
                      Assert.Equal("1", Probe.Posted(body, "OKL_TMO_1"))
                      Assert.Equal("0", Probe.Posted(body, "SID_OUT_1"))
                      Assert.Equal("0", Probe.Posted(body, "SIU_OUT_1"))
                      Assert.Null(Probe.Posted(body, "SND_OUT_1"))
                  End Sub)
    End Sub

    ''' <summary>
    ''' P: ProcessSerial slows the Network timer to 60 s and moves on. Each tick after the first
    ''' shifts DataNet left and stores at 200 the kbit/s of the byte delta (0 without a baseline;
    ''' the first drawn tick resets the peaks); Test.BandwidthDown keeps the peak.
    ''' </summary>
    <Fact>
    Public Sub NetworkGraphSamples()
        Probe.Run(Sub()
                      Dim net As System.Windows.Forms.Timer = Probe.Window.Network
                      RunCode("P", "", 5)
                      Assert.Equal(60000, net.Interval)
                      Assert.Equal(0, BSWMain.CurrentTestPosition)

                      BSWVars.SW.Reset()
                      Probe.Window.Znet.GraphPane.CurveList.Clear()
                      BSWVars.BytesIn = 0
                      BSWVars.DataNet(0, 200) = 7
                      BSWNetworkGraph.UpdateNetworkGraph(net)
                      Assert.True(BSWVars.SW.IsRunning)
                      Assert.Equal(7L, BSWVars.DataNet(0, 200))

                      BSWVars.Test.BandwidthDown = 9
                      Dim n As Integer = BSWTools.AVGC
                      BSWNetworkGraph.UpdateNetworkGraph(net)
                      Assert.Equal(7L, BSWVars.DataNet(0, 199))
                      Assert.Equal(0L, BSWVars.DataNet(0, 200))
                      Assert.Equal(0.0, BSWVars.Test.BandwidthDown)
                      Assert.Equal(2, Probe.Window.Znet.GraphPane.CurveList.Count)

                      ' 12800000 bytes over the baseline in e seconds are 100000 / e kbit/s.
                      Probe.WaitUntil(Function() False, 1)
                      Dim received As Double = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces().
                          Where(Function(i) i.OperationalStatus = System.Net.NetworkInformation.OperationalStatus.Up AndAlso i.NetworkInterfaceType <> System.Net.NetworkInformation.NetworkInterfaceType.Loopback).
                          Sum(Function(i) CDbl(i.GetIPv4Statistics.BytesReceived))
                      BSWVars.BytesIn = received - 12800000
                      BSWVars.Test.BandwidthDown = 1
                      Dim e As Double = BSWVars.SW.Elapsed.TotalSeconds
                      BSWNetworkGraph.UpdateNetworkGraph(net)
                      Assert.Equal(7L, BSWVars.DataNet(0, 198))
                      Assert.InRange(BSWVars.DataNet(0, 200), CLng(99000 / e), CLng(101000 / e))
                      Assert.Equal(BSWVars.CurrentDownload, BSWVars.Test.BandwidthDown)
                      Assert.Equal(n + 2, BSWTools.AVGC)
                      Assert.Matches("^\d\d:\d\d:\d\d$", BSWVars.LabelsNet(200))
                      Assert.Equal("", CStr(net.Tag))

                      Dim peak As Double = BSWVars.Test.BandwidthDown
                      Probe.WaitUntil(Function() False, 1)
                      BSWNetworkGraph.UpdateNetworkGraph(net)
                      Assert.True(BSWVars.DataNet(0, 200) < BSWVars.DataNet(0, 199))
                      Assert.Equal(peak, BSWVars.Test.BandwidthDown)
                  End Sub)
    End Sub

    ''' <summary>
    ''' Script commands that place things: webshow/webhide (dock, or x y w h as far as given),
    ''' moveweb (moves and shrinks), analyse (red box), sleep (counts down in DSLEEP); an unknown
    ''' command is skipped, a bad number stops the script and returns False.
    ''' </summary>
    <Fact>
    Public Sub ScriptLayoutCommands()
        Probe.Run(Sub()
                      Probe.Configure("")
                      Dim b As WebBrowser = Probe.Window.WebBrowser1
                      Assert.True(BSWScript.RunScript("webshow 0 10 20 300 200;moveweb   0 5 7;bogus 3"))
                      Assert.Equal({15, 27, 295, 193}, {b.Left, b.Top, b.Width, b.Height})
                      Assert.True(b.Visible)
                      Assert.Equal(DockStyle.None, b.Dock)
                      Assert.True(BSWScript.RunScript("webhide 0 1 2"))
                      Assert.Equal({1, 2, 295}, {b.Left, b.Top, b.Width})
                      Assert.False(b.Visible)
                      BSWScript.RunScript("webshow 0 dock")
                      Assert.Equal(DockStyle.Fill, b.Dock)
                      Assert.True(b.Visible)
                      BSWScript.RunScript("webhide 0 dock")
                      Assert.False(b.Visible)
                      Assert.False(BSWScript.RunScript("moveweb 0 x 1;webshow 0"))
                      Assert.False(b.Visible)

                      Dim f As BSW = Probe.Window
                      BSWScript.RunScript("analyse 0 30 40 50 60")
                      Assert.Equal({30, 40, 50, 60}, {BSWScript.REDBOXL, BSWScript.REDBOXT, BSWScript.REDBOXW, BSWScript.REDBOXH})
                      Assert.Equal({29, 39, 51, 29, 100, 80, 39}, {f.boxT.Left, f.boxT.Top, f.boxT.Width, f.boxB.Left, f.boxB.Top, f.boxR.Left, f.boxL.Top})
                      Assert.True(f.boxT.Visible And f.boxB.Visible And f.boxL.Visible And f.boxR.Visible)

                      Dim shown As New List(Of String)
                      Dim w As System.Windows.Forms.Timer = Watch(Sub() shown.Add(f.DSLEEP.Text))
                      Dim sw As Stopwatch = Stopwatch.StartNew()
                      BSWScript.RunScript("sleep 1")
                      w.Stop()
                      Assert.True(sw.Elapsed.TotalSeconds >= 1)
                      Assert.Contains("1", shown)
                      Assert.Equal(" ", f.DSLEEP.Text)
                  End Sub)
    End Sub

    ''' <summary>
    ''' "text" puts the quoted words (JoinString) on the clipboard for its ^v; "shell" starts
    ''' sendkey.exe with its words, which types them into the window under the pointer: a test
    ''' form's TextBox.
    ''' </summary>
    <Fact>
    Public Sub ScriptTypingCommands()
        Probe.Run(Sub()
                      Probe.Configure("")
                      Assert.Equal("a b", BSWScript.JoinString({"text", "0", "'a", "b'", "c'"}, 2))
                      Assert.Equal("y", BSWScript.JoinString({"text", "0", "x'y'z"}, 2))
                      Assert.Equal("", BSWScript.JoinString({"text", "0", "'open", "end"}, 2))
                      Assert.Equal("", BSWScript.JoinString({"text", "0", "plain"}, 2))
                      Assert.True(BSWScript.RunScript("text 0 'hello   big world' tail"))
                      Assert.Equal("hello big world", Clipboard.GetText())

                      Dim f As New Form With {.Text = "typing", .Width = 300, .Height = 100}
                      Dim tb As New TextBox With {.Dock = DockStyle.Fill}
                      f.Controls.Add(tb)
                      f.Show()
                      tb.Focus()
                      Cursor.Position = tb.PointToScreen(New System.Drawing.Point(10, 10))
                      Probe.WaitUntil(Function() False, 0.3)
                      Assert.True(BSWScript.RunScript("shell typed by  sendkey"))
                      Probe.WaitUntil(Function() tb.Text = "typed by sendkey", 10)
                      f.Close()
                      Assert.Equal("typed by sendkey", tb.Text)
                  End Sub)
    End Sub

    ' BMP1 all (200, 150, 150); BMP2 the same but pixel x, y darker by dr, dg, db.
    Private Shared Function Pair(ByVal x As Integer, ByVal y As Integer, ByVal dr As Integer, ByVal dg As Integer, ByVal db As Integer) As CaptureScreen
        Dim c As New CaptureScreen With {.BMP1 = New System.Drawing.Bitmap(4, 4), .BMP2 = New System.Drawing.Bitmap(4, 4)}
        For i As Integer = 0 To 15
            c.BMP1.SetPixel(i Mod 4, i \ 4, System.Drawing.Color.FromArgb(200, 150, 150))
            c.BMP2.SetPixel(i Mod 4, i \ 4, System.Drawing.Color.FromArgb(200, 150, 150))
        Next
        c.BMP2.SetPixel(x, y, System.Drawing.Color.FromArgb(200 - dr, 150 - dg, 150 - db))
        Return c
    End Function

    ''' <summary>
    ''' CaptureScreen's comparisons (True = no pixel over the threshold): Compare exact, discard
    ''' trims right and bottom; Compare2 red only, over 70; CompareT only the top-left maxt square;
    ''' CompareAB ARGB value over 70 (blue 1, green 256), trimmed from/to; Compare3 any channel
    ''' over 120, discard trims all edges.
    ''' </summary>
    <Fact>
    Public Sub CaptureComparisons()
        Assert.True(Pair(1, 1, 0, 0, 0).Compare(0))
        Assert.False(Pair(1, 1, 0, 0, 1).Compare(0))
        Assert.True(Pair(3, 3, 0, 0, 1).Compare(1))
        Assert.False(Pair(0, 0, 0, 0, 1).Compare(1))

        Assert.True(Pair(1, 1, 70, 0, 0).Compare2(0))
        Assert.False(Pair(1, 1, 71, 0, 0).Compare2(0))
        Assert.True(Pair(1, 1, 0, 140, 140).Compare2(0))
        Assert.True(Pair(3, 3, 100, 0, 0).Compare2(1))

        Assert.True(Pair(1, 1, 70, 0, 0).CompareT(3))
        Assert.False(Pair(2, 2, 71, 0, 0).CompareT(3))
        Assert.True(Pair(3, 3, 100, 0, 0).CompareT(3))

        Assert.True(Pair(1, 1, 0, 0, 70).CompareAB(0, 0))
        Assert.False(Pair(1, 1, 0, 0, 71).CompareAB(0, 0))
        Assert.False(Pair(1, 1, 0, 1, 0).CompareAB(0, 0))
        Assert.True(Pair(2, 0, 0, 1, 0).CompareAB(1, 0))
        Assert.True(Pair(3, 3, 0, 1, 0).CompareAB(0, 1))

        Assert.True(Pair(1, 1, 120, 120, 120).Compare3(0))
        Assert.False(Pair(1, 1, 0, 121, 0).Compare3(0))
        Assert.True(Pair(1, 0, 0, 121, 0).Compare3(1))
        Assert.True(Pair(0, 2, 0, 121, 0).Compare3(1))
        Assert.True(Pair(3, 3, 0, 0, 121).Compare3(1))
        Assert.False(Pair(2, 2, 121, 0, 0).Compare3(1))

        ' Differences over the thresholds with the darker pixel in BMP1.
        Dim c As CaptureScreen = Pair(2, 2, 121, 121, 121)
        Dim swapped As New CaptureScreen With {.BMP1 = c.BMP2, .BMP2 = c.BMP1}
        Assert.False(swapped.Compare2(0))
        Assert.False(swapped.CompareT(3))
        Assert.False(swapped.Compare3(0))

        ' Any failure, such as missing bitmaps, answers False.
        Dim none As New CaptureScreen
        Assert.False(none.Compare2(0))
        Assert.False(none.CompareAB(0, 0))
        Assert.False(none.Compare3(0))
    End Sub
End Class
