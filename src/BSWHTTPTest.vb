''' <summary>
''' Runs a per-page web load test as a state machine: each call executes only the branch named by
''' Test.Action and leaves the next action there, so the test advances over repeated calls. For each
''' page index, START reads the page URL, looks up DNS and waits for a blank page; DO opens the page
''' through a script or by navigating; WAITFORLOAD polls until the page loads or the time runs out.
''' FINISHED or TIMEOUT then writes the page's results to RET and BSWFillData and moves to the next
''' index. When no URL remains past index 100, DONE cleans up and posts the data. The fields URL,
''' SCRIPT and contadorBytes carry each page's state from START and DO into the result branches.
''' </summary>
Module BSWHTTPTest
    ''' <summary>
    ''' Created fresh in DO and read in FINISHED, so FINISHED counts only the bytes of the page that
    ''' DO opened; TIMEOUT never reads it.
    ''' </summary>
    Dim contadorBytes As BSWBytesInOut
    ''' <summary>
    ''' Set in START; DO opens it, and TIMEOUT and FINISHED append it to each RET key name.
    ''' </summary>
    Dim URL As String = ""
    Dim SCRIPT As String = ""
    Public Sub HTTPTest(ByVal WebBrowser1 As System.Windows.Forms.WebBrowser)
        BSW.WebBrowser1.Visible = True
        Try
            Select Case Test.Action
                Case "INIT"
                    ' PROCESSING matches no case, so a call that arrives while this branch is
                    ' still working falls through without doing anything.
                    Test.Action = "PROCESSING"

                    Test.Start("HTTP")
                    WriteLog("HTTP", "HTTP INIT")

                    WebBrowser1.Dock = DockStyle.Fill

                    BSW.WebBrowser1.Visible = True
                    BSW.HTTPTimer.Interval = 1000
                    ' Page indexes start at 1, so INIT restarts the whole list.
                    Test.ActionIndex = 1
                    Test.Action = "START"
                Case "RESET"
                    ' A true TryAgain enables the extra 40-second check in WAITFORLOAD2.
                    Test.TryAgain = True
                    Test.Action = "START"
                Case "START"

                    ' An empty result means this index has no page, and the Else branch below
                    ' searches forward for the next one.
                    URL = BSWFillData.getItemString("HTTP", Test.ActionIndex, "URL", "")
                    If URL <> "" Then
                        BSW.PingTestLabel.Text = URL
                        BSW.PingTestLabel.Visible = True
                        Sniffer.StartSniffer()

                        Test.Action = "PROCESSING"
                        WriteLog("HTTP", "HTTP START")

                        ' -1 means no DNS value; both result branches write a DNS row only when
                        ' the value is 0 or more.
                        Test.DNS = -1

                        Test.InitBandwidth()
                        BSW.HTTPTimer.Interval = 500
                        StopTimer()

                        SWTimer.Reset()
                        SWTimer.Start()

                        TimeOutDescription = ""
                        BSW.AVGD.Text = "0 sec"

                        Test.DNS = CInt(CalculateDNS(URL, False))
                        StartTimer(40)

                        ' After the blank navigation, the loop waits until the document text
                        ' contains a closing HTML tag, compared in upper case. Reads that throw
                        ' while the document is not ready are ignored and retried. DoEvents lets
                        ' the browser keep working, and a timeout leaves the Select with Action
                        ' set to TIMEOUT, which skips the change to DO.
                        WebBrowser1.Navigate("")

                        BSW.WebBrowser1.Visible = True
                        Dim status As Boolean = False
                        While status = False
                            Try
                                status = WebBrowser1.DocumentText.ToUpper.Contains("</HTML>")
                            Catch ex As Exception
                            End Try
                            Application.DoEvents()
                            If TimeOut() Then
                                Test.Action = "TIMEOUT"
                                Exit Select
                            End If
                        End While
                        Test.Action = "DO"
                    Else
                        ' Skips forward one index at a time, trying the INI entry "WEB<n>" and
                        ' then the BSWFillData URL. It stops at the first non-empty value or once
                        ' the index passes 100. For example, if nothing is found, the loop ends at
                        ' index 101 and the action becomes DONE; otherwise START runs again for
                        ' the new index.
                        Do
                            Test.ActionIndex = Test.ActionIndex + 1
                            URL = INI.GetString("WEB", "WEB" & Test.ActionIndex.ToString, "")
                            If URL = "" Then
                                URL = BSWFillData.getItemString("HTTP", Test.ActionIndex, "URL", "")
                            End If
                        Loop Until URL <> "" Or Test.ActionIndex > 100
                        Test.Action = "START"
                        If Test.ActionIndex > 100 Then
                            Test.Action = "DONE"
                        End If

                    End If
                Case "DO"
                    ' Starts byte counting before the page is opened, so the page's traffic is
                    ' included.
                    contadorBytes = New BSWBytesInOut()
                    Call contadorBytes.iniciar()
                    Test.Action = "PROCESSING"
                    WriteLog("HTTP", "HTTP DO")

                    WebPageLoadTimer.Reset()
                    WebPageLoadTimerFirst.Reset()
                    Test.HTTPLoadCompleted = False
                    KillIE()
                    SCRIPT = BSWFillData.getItemString("HTTP", Test.ActionIndex, "SCRIPT", "")
                    WriteLog("PROCESSING SCRIPT", SCRIPT)

                    ' For example, a script containing "@@URL" runs against the current page's
                    ' URL.
                    SCRIPT = SCRIPT.Replace("@@URL", URL)
                    Try

                        ' With a script, both load timers start only after RunScript returns;
                        ' without one, they start before Navigate. The two paths therefore time
                        ' from different points.
                        If SCRIPT <> "" Then
                            StopTimer()
                            RunScript(SCRIPT)
                            WebPageLoadTimerFirst.Start()
                            WebPageLoadTimer.Start()

                        Else
                            WebPageLoadTimerFirst.Start()
                            WebPageLoadTimer.Start()
                            WebBrowser1.Dock = DockStyle.Fill
                            WebBrowser1.Navigate(URL)
                        End If

                    Catch ex As Exception
                        ' TimeOutDescription was cleared in START, so after this block an empty
                        ' value means the page opened without an exception.
                        TimeOutDescription = ex.Message
                    End Try

                    If TimeOutDescription = "" Then
                        ' The page timeout comes from the INI entry WEBPAGE/TIMEOUT, or 40 seconds
                        ' when it is absent.
                        Dim timeout As Integer = INI.GetInteger("WEBPAGE", "TIMEOUT", 40)
                        StartTimer(timeout)
                        Test.Action = "WAITFORLOAD"
                    Else
                        Test.Action = "TIMEOUT"
                    End If
                    BSW.HTTPTimer.Interval = 500
                    KillIE()
                Case "WAITFORLOAD"
                    BSW.VIDEOPAUSE.Text = FormatNumber(WebPageLoadTimer.Elapsed.TotalSeconds, 2) & " sec"
                    BSW.HTTPTimer.Interval = 500
                    ' The completion flag is checked before the timeout, so a timeout on the same
                    ' call overrides FINISHED. A flag set by the check below takes effect on the
                    ' next call.
                    If Test.HTTPLoadCompleted = True Then
                        Test.Action = "FINISHED"
                    End If
                    If TimeOut() Then
                        Test.Action = "TIMEOUT"
                        TimeOutDescription = "Timeout on web page load (first phase)"
                    End If
                    Try
                        ' A page counts as loaded once the browser is Interactive and
                        ' CurrentDownload is below 100. Both conditions are always evaluated
                        ' because the operator is And.
                        If WebBrowser1.ReadyState = WebBrowserReadyState.Interactive And CurrentDownload < 100 Then
                            Test.HTTPLoadCompleted = True

                        End If


                        ' This fixed 40-second limit applies whatever the INI timeout is. With
                        ' TIMEOUT=60, for example, a page still loading after 41 seconds times out
                        ' here, and TimeOutDescription is not set.
                        If WebPageLoadTimer.Elapsed.TotalSeconds > 40 Then
                            Test.Action = "TIMEOUT"
                        End If

                    Catch ex As Exception
                    End Try
                    BSW.AVGD.Text = Format(WebPageLoadTimer.Elapsed.TotalSeconds, "0.00") + " sec/" + Format(WebPageLoadTimerFirst.Elapsed.TotalSeconds, "0.00") + " sec"
                Case "WAITFORLOAD2"

                    BSW.HTTPTimer.Interval = 500
                    ' Returns to WAITFORLOAD while the load timer still runs and goes to FINISHED
                    ' once it has stopped. Either timeout check below overrides that choice.
                    If WebPageLoadTimer.IsRunning Then
                        Test.Action = "WAITFORLOAD"
                    Else
                        Test.Action = "FINISHED"
                    End If

                    If TimeOut() Then
                        Test.Action = "TIMEOUT"
                        TimeOutDescription = "Timeout on web page load (second phase)"
                    End If
                    If WebPageLoadTimer.Elapsed.TotalSeconds > 40 And Test.TryAgain = True Then
                        Test.Action = "TIMEOUT"
                    End If
                    BSW.AVGD.Text = Format(WebPageLoadTimer.Elapsed.TotalSeconds, "0.00") + " sec/" + Format(WebPageLoadTimerFirst.Elapsed.TotalSeconds, "0.00") + " sec"

                Case "TRYAGAIN"
                    ' Clearing TryAgain turns off the 40-second check in WAITFORLOAD2, and INIT
                    ' restarts the list from index 1.
                    Test.TryAgain = False
                    Test.Action = "INIT"
                    WriteLog("HTTP", "HTTP TRYAGAIN")
                Case "TIMEOUT"
                    WriteLog("HTTP", "HTTP TIMEOUT")
                    ' The timeout record has TMO=1 and the packet counters, but no byte counts or
                    ' load times.
                    BSWFillData.fillHeader("HTTP", Test.ActionIndex)
                    BSWFillData.fillRow("TMO", 1)
                    BSWFillData.fillRow("ACK", Sniffer.ackdup)
                    BSWFillData.fillRow("SEQ", Sniffer.seqdup)
                    BSWFillData.fillRow("TCP", Sniffer.tcpcount)
                    BSWFillData.fillRow("UDP", Sniffer.udpcount)
                    BSWFillData.fillRow("RST", Sniffer.rst)
                    BSWFillData.fillRow("RSK", Sniffer.rstack)
                    If Test.DNS >= 0 Then
                        BSWFillData.fillRow("DNS", Test.DNS)
                    End If
                    ' Each RET line is "<key>=<value>"; the key is read from the INI entry
                    ' WEB/WEB_OUT_<URL>, with -1 as the default.
                    RET = RET & INI.GetString("WEB", "WEB_OUT_" & URL, -1) & "=1" + vbCrLf

                    ' The timed-out page has its record: the next page starts.
                    Test.ActionIndex = Test.ActionIndex + 1
                    Test.Action = "START"

                Case "FINISHED"
                    ' The timers are stopped before their elapsed values are read below, so RET
                    ' and BSWFillData get the same numbers.
                    Test.Action = "PROCESSING"

                    Sniffer.StopSniffer()
                    WriteLog("HTTP", "HTTP FINISHED")
                    BSW.HTTPTimer.Interval = 500
                    WebPageLoadTimer.Stop()
                    WebPageLoadTimerFirst.Stop()
                    StopTimer()
                    BSW.httpstatus.Text = BSW.httpstatus.Text + " - Test Completed"
                    BSW.VIDEOPAUSE.Text = "Load Time:" & WebPageLoadTimer.Elapsed.TotalSeconds.ToString & " sec/" & WebPageLoadTimerFirst.Elapsed.TotalSeconds.ToString & " sec"
                    BSW.VIDEOPAUSE.Text = ""

                    BSW.HTTPTimer.Stop()
                    BSW.HTTPTimer.Start()
                    contadorBytes.detener()


                    ' Every line looks up its key from INI as WEB_<code>_<URL>. MAX is
                    ' BandwidthDown times 1000, so 2.5 gives 2500, and SIZ is the length of the
                    ' loaded document stream.
                    RET = RET & INI.GetString("WEB", "WEB_CBI_" & URL, -1) & "=" & contadorBytes.obtenerBytesIn().ToString() + vbCrLf
                    RET = RET & INI.GetString("WEB", "WEB_CBO_" & URL, -1) & "=" & contadorBytes.obtenerBytesOut().ToString() + vbCrLf


                    RET = RET & INI.GetString("WEB", "WEB_OUT_" & URL, -1) & "=0" + vbCrLf
                    RET = RET & INI.GetString("WEB", "WEB_FIR_" & URL, -1) & "=" & WebPageLoadTimerFirst.Elapsed.TotalSeconds.ToString() + vbCrLf
                    RET = RET & INI.GetString("WEB", "WEB_FUL_" & URL, -1) & "=" & WebPageLoadTimer.Elapsed.TotalSeconds.ToString() + vbCrLf
                    RET = RET & INI.GetString("WEB", "WEB_SIZ_" & URL, -1) & "=" & WebBrowser1.DocumentStream.Length.ToString() + vbCrLf
                    RET = RET & INI.GetString("WEB", "WEB_MAX_" & URL, -1) & "=" & (Test.BandwidthDown * 1000).ToString() + vbCrLf
                    RET = RET & INI.GetString("WEB", "WEB_ACK_" & URL, -1) & "=" & Sniffer.ackdup.ToString() + vbCrLf
                    RET = RET & INI.GetString("WEB", "WEB_SEQ_" & URL, -1) & "=" & Sniffer.seqdup.ToString() + vbCrLf
                    RET = RET & INI.GetString("WEB", "WEB_TCP_" & URL, -1) & "=" & Sniffer.tcpcount.ToString() + vbCrLf
                    RET = RET & INI.GetString("WEB", "WEB_UDP_" & URL, -1) & "=" & Sniffer.udpcount.ToString() + vbCrLf
                    RET = RET & INI.GetString("WEB", "WEB_RST_" & URL, -1) & "=" & Sniffer.rst.ToString() + vbCrLf
                    RET = RET & INI.GetString("WEB", "WEB_RSK_" & URL, -1) & "=" & Sniffer.rstack.ToString() + vbCrLf

                    ' The same values go to BSWFillData under this page's HTTP header, with TMO=0
                    ' marking a completed load.
                    BSWFillData.fillHeader("HTTP", Test.ActionIndex)
                    BSWFillData.fillRow("TMO", 0)
                    BSWFillData.fillRow("CBI", contadorBytes.obtenerBytesIn())
                    BSWFillData.fillRow("CBO", contadorBytes.obtenerBytesOut())
                    BSWFillData.fillRow("FIR", WebPageLoadTimerFirst.Elapsed.TotalSeconds)
                    BSWFillData.fillRow("FUL", WebPageLoadTimer.Elapsed.TotalSeconds)
                    BSWFillData.fillRow("SIZ", WebBrowser1.DocumentStream.Length)
                    BSWFillData.fillRow("MAX", (Test.BandwidthDown * 1000))
                    BSWFillData.fillRow("ACK", Sniffer.ackdup)
                    BSWFillData.fillRow("SEQ", Sniffer.seqdup)
                    BSWFillData.fillRow("TCP", Sniffer.tcpcount)
                    BSWFillData.fillRow("UDP", Sniffer.udpcount)
                    BSWFillData.fillRow("RST", Sniffer.rst)
                    BSWFillData.fillRow("RSK", Sniffer.rstack)
                    If Test.DNS >= 0 Then
                        BSWFillData.fillRow("DNS", Test.DNS)
                    End If

                    ' START reads the next index; an empty entry there sends it searching forward
                    ' or to DONE.
                    Test.ActionIndex = Test.ActionIndex + 1
                    Test.Action = "START"
                    SWTimer.Reset()
                Case "DONE"

                    ' DONE ends the run: it stops the sniffer and timers, hides the browser and
                    ' kills any process named exactly "iexplore". It then posts the collected data
                    ' and clears TestRunning.
                    BSW.PingTestLabel.Text = ""
                    BSW.PingTestLabel.Visible = False
                    Sniffer.StopSniffer()
                    WriteLog("HTTP", "HTTP DONE")
                    BSW.HTTPTimer.Stop()
                    StopTimer()
                    WebBrowser1.Navigate("")
                    BSWMouse.SetCursor(1, 1)
                    WebBrowser1.Dock = DockStyle.None
                    WebBrowser1.Visible = False
                    Dim clsProcess As Process
                    For Each clsProcess In Process.GetProcesses()
                        Application.DoEvents()
                        ' A process that exits meanwhile has no name to read: it is passed over.
                        Try
                            If clsProcess.ProcessName = "iexplore" Then
                                clsProcess.Kill()
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                    clsProcess = Nothing
                    PostData()
                    TestRunning = False

            End Select
            ' Shows the action that the branch just set, which is the one the next call will run.
            BSW.ActionStatus.Text = Test.Action
        Catch ex As Exception
            ' Any error sends the next call to DONE, so the run still cleans up and posts its
            ' data.
            WriteError("HTTP_Tick", ex.Message)
            Test.Action = "DONE"
            Sniffer.StartSniffer()
        End Try

    End Sub


End Module
