''' <summary>
''' Runs a numbered list of browser speed tests as a state machine driven by a WinForms timer, with
''' Timer1.Tag holding the state (START, WAIT, TIMEOUT, DONE, DONE_EC). Start hides and sizes the
''' browser and arms the timer. Each START tick reads the script and timeout for the current
''' Test.ActionIndex and launches it. WAIT then polls for results in one of three ways: clipboard
''' copies from fixed click points for PathEC scripts, the results-history page through getLastPost
''' for "/web/speedtest" scripts, or page-text parsing through ProcessTest for all other scripts.
''' Module-level strings such as DOWN, UP, PING and SPD_* carry the parsed values to the DONE
''' states, which append key=value lines to RET, fill output rows, post them and advance
''' ActionIndex.
''' </summary>
Module BSWOokla
    ''' <summary>
    ''' Re-entrancy guard for Timer1_Tick. It is set at the start of a tick and cleared at its end,
    ''' because the DoEvents calls inside a tick can let another Tick event run before the first one
    ''' finishes.
    ''' </summary>
    Private _timerbusy As Boolean = False
    Private OK As Boolean = False
    Private IP As String = ""
    ''' <summary>
    ''' Parsed results of the current test, kept as strings with "," as the decimal separator. DOWN
    ''' and UP are scaled by the unit word that follows them. START clears these whenever it
    ''' launches a non-empty script, so values from the previous action cannot be reported.
    ''' </summary>
    Private DOWN As String = ""
    Private UP As String = ""
    Private PING As String = ""
    ''' <summary>
    ''' Raw clipboard text from the two copy steps in ClickSpeedTestEcuador. Only DONE_EC reads
    ''' these values.
    ''' </summary>
    Private SPD_DOWN As String
    Private SPD_UP As String
    Private SERVER As String = ""
    Private DISTANCE As String = ""
    ''' <summary>
    ''' Time stamp of the newest results-history entry, captured right after a "/web/speedtest"
    ''' script is launched. WAIT reports completion once getLastPost returns something different.
    ''' </summary>
    Private DDATE As String = ""

    ''' <summary>
    ''' Its Tag string is the current state. Interval starts at 1000 ms, is set to 4000 ms once a
    ''' test is launched, and is never set back for later actions.
    ''' </summary>
    Dim Timer1 As New Windows.Forms.Timer
    Private SCRIPT As String = ""
    ''' <summary>
    ''' Site is the OKL name of the current action. It is appended to every OKL_*_ key that maps
    ''' results to output names.
    ''' </summary>
    Private Site As String = ""
    ''' <summary>
    ''' Scripts whose lowercased text contains this value are not launched in START. They are rerun
    ''' on every WAIT tick and finish through DONE_EC.
    ''' </summary>
    Dim PathEC As String = "http://miclaro.com.ec/medidordevelocidad/"

    ''' <summary>
    ''' Hides the browser and gives it a fixed undocked position and size. It then marks a test as
    ''' running, attaches the tick handler and begins at action 1 in the START state.
    ''' </summary>
    Public Sub Start()
        BSW.WebBrowser1.Visible = False
        BSW.WebBrowser1.Dock = DockStyle.None
        BSW.WebBrowser1.Left = 0
        BSW.WebBrowser1.Top = 0
        BSW.WebBrowser1.Width = 1101
        BSW.WebBrowser1.Height = 600

        BSW.VIDEOPAUSE.Visible = True
        BSW.VIDEOPAUSE.Text = ""

        TestRunning = True
        AddHandler Timer1.Tick, AddressOf Timer1_Tick
        Timer1.Tag = "START"
        Timer1.Interval = 1000
        ' The flag is cleared before the first tick so that a leftover value cannot block the new
        ' run.
        _timerbusy = False
        Test.ActionIndex = 1
        Timer1.Start()

    End Sub

    ''' <summary>
    ''' Refreshes the average-download label, then pumps messages so the label repaints before
    ''' ClickSpeedTestEcuador blocks on clicks and sleeps. WAIT calls this on each poll, right after
    ''' it reruns the PathEC script.
    ''' </summary>
    Private Function ProcessTestEcuador() As Boolean
        Test.BandwidthDownAverage = CalculateAverageDownload()
        BSW.AVGD.Text = Test.BandwidthDownAverage.ToString & "~↓"
        Application.DoEvents()
        ProcessTestEcuador = ClickSpeedTestEcuador()
    End Function

    ''' <summary>
    ''' Reads two values by clicking twice at a fixed point, sending Ctrl+C and reading the
    ''' clipboard, once for each point. It returns True only when both copies produced text. On
    ''' success it hides the browser, shows the copied text on the bars, recomputes the average and
    ''' resets Test.DNS.
    ''' </summary>
    Private Function ClickSpeedTestEcuador() As Boolean
        SPD_DOWN = ""
        SPD_UP = ""
        ' The clipboard is cleared before each copy, so a copy that fails leaves empty text rather
        ' than the previous value. The emptiness check below depends on this.
        Clipboard.Clear()

        DoClick(160, 328)
        DoClick(160, 328)
        ' The pauses around SendKeys give the keystroke time to be handled before GetText reads
        ' the clipboard.
        Sleep(1)
        SendKeys.Send("^(c)")
        Sleep(1)
        SPD_DOWN = Clipboard.GetText
        Clipboard.Clear()

        DoClick(627, 328)
        DoClick(627, 328)
        Sleep(1)
        SendKeys.Send("^(c)")
        Sleep(1)
        SPD_UP = Clipboard.GetText()

        ' Only emptiness is checked here. Non-numeric text still counts as success, and DONE_EC
        ' later turns it into 0 with IsNumeric.
        If SPD_UP.Length <> 0 And SPD_DOWN.Length <> 0 Then
            BSW.WebBrowser1.Navigate("www.google.com")
            BSW.WebBrowser1.Visible = False
            BSW.MAXDownBar.Visible = True
            BSW.MAXUpBar.Visible = True
            BSW.MAXDownBar.Text = SPD_DOWN
            BSW.MAXUpBar.Text = SPD_UP

            BSW.VIDEOPAUSE.Visible = True
            BSW.VIDEOPAUSE.Text = Test.SpeedTestPing.ToString

            Test.BandwidthDownAverage = CalculateAverageDownload()
            Test.DNS = 0
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Loads the results-history page in a separate temporary browser and waits for the
    ''' "yr-recent-results" marker. It then splits the HTML after the marker on "&lt;" and finds the
    ''' first token containing GMT, which is the newest entry's time stamp. Fields are read at fixed
    ''' offsets after that token. It returns the time stamp, "NO DATA" if the page loaded but SERVER
    ''' is still empty, or "" if the marker never appeared or loading failed.
    ''' </summary>
    Private Function getLastPost() As String
        getLastPost = ""
        Try
            Dim web As New WebBrowser()
            web.ScriptErrorsSuppressed = True
            web.Navigate("http://www.speedtest.net/results.php")
            If WaitForString(web, "yr-recent-results", 0) = True Then
                Try
                    If web.DocumentText <> "" Then
                        ' The result rows are parsed starting at the marker text. Removing small
                        ' tags keeps them from adding extra tokens that would shift the fixed
                        ' offsets.
                        Dim PostX As String = web.DocumentText.Substring(web.DocumentText.IndexOf("yr-recent-results")).Replace("<small>", "").Replace("</small>", "")
                        Dim post As String() = PostX.Split("<")
                        For I As Integer = 1 To post.Length - 1
                            post(I) = post(I).Replace("td>", "").Trim
                            If post(I).ToUpper.Contains("GMT") Then
                                getLastPost = post(I).Replace("td>", "").Trim
                                IP = post(I + 2).Replace("td>", "").Trim
                                ' Keeps only the number before the unit and swaps "." for ",". For
                                ' example, "td>95.42 Mbps" becomes "95,42".
                                DOWN = post(I + 4).Replace("td>", "").Trim.Split(" ")(0).Replace(".", ",")
                                UP = post(I + 6).Replace("td>", "").Trim.Split(" ")(0).Replace(".", ",")
                                PING = post(I + 8).Replace("td>", "").Trim.Split(" ")(0).Replace(".", ",")
                                SERVER = post(I + 10).Replace("td>", "")
                                DISTANCE = post(I + 10).Replace("td>", "").Replace(".", ",")
                                BSW.VIDEOPAUSE.Text = "LAST:" & SERVER & " " & DOWN & " Mbps/" & UP & " Mbps " & PING & " ms"
                                Exit For
                            End If
                        Next
                    End If
                Catch ex As Exception

                End Try
                ' SERVER was cleared in START, so an empty value means no entry has been parsed
                ' during this action.
                If SERVER = "" Then
                    getLastPost = "NO DATA"
                End If

            End If
            web.Dispose()
            web = Nothing

        Catch ex As Exception
            WriteError("Ookla", ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Tries three readers in order against the main browser and returns True once an upload or
    ''' ping value is found. A download value alone is not enough. All three readers convert units
    ''' the same way: KBPS values are divided by 1024, BPS values are multiplied by 1024 and MBPS
    ''' values are kept. For example, "512 Kbps" gives 512/1024 = 0.5, stored as "0,5".
    ''' </summary>
    Public Function ProcessTest() As Boolean
        Test.BandwidthDownAverage = CalculateAverageDownload()
        BSW.AVGD.Text = Test.BandwidthDownAverage.ToString & "~↓"

        ProcessTest = False

        Try
            Dim ELEMENT As HtmlElement = BSW.WebBrowser1.Document.ActiveElement()
            If ELEMENT.InnerText.ToUpper.Contains("KBPS") Then
                Dim lines As String() = ELEMENT.InnerText.Split(vbCrLf)
                Dim lineIndex As Integer = 0
                For Each line As String In lines
                    Select Case lineIndex
                        Case 6
                            Dim words As String() = line.Split(" ")
                            DOWN = words(0).Trim.Replace(".", ",")
                            If words(1).ToUpper = "KBPS" Then
                                DOWN = (CDbl(DOWN) / 1024).ToString.Replace(".", ",")
                            End If
                            If words(1).ToUpper = "MBPS" Then
                                DOWN = CDbl(DOWN).ToString.Replace(".", ",")
                            End If
                            If words(1).ToUpper = "BPS" Then
                                DOWN = (CDbl(DOWN) * 1024).ToString.Replace(".", ",")
                            End If
                            WriteLog("DOWNLOAD", DOWN & " " & words(1))
                        Case 9
                            Dim words As String() = line.Split(" ")
                            UP = words(0).Trim.Replace(".", ",")
                            If words(1).ToUpper = "KBPS" Then
                                UP = (CDbl(UP) / 1024).ToString.Replace(".", ",")
                            End If
                            If words(1).ToUpper = "MBPS" Then
                                UP = CDbl(UP).ToString.Replace(".", ",")
                            End If
                            If words(1).ToUpper = "BPS" Then
                                UP = (CDbl(UP) * 1024).ToString.Replace(".", ",")
                            End If
                            WriteLog("UPLOAD", UP & " " & words(1))
                        Case 12
                            Dim words As String() = line.Split(" ")
                            PING = words(0).Trim.Replace(".", ",")
                            WriteLog("PING", PING & " " & words(1))
                            ProcessTest = True
                    End Select
                    lineIndex += 1

                Next

            End If
        Catch ex As Exception

        End Try

        Try
            Dim lineasArray As String()
            Dim valor As String()
            ' Second reader: the page HTML is uppercased, strong tags are removed and br tags
            ' become line breaks, so each label starts its own line.
            Dim Contenido As String = BSW.WebBrowser1.Document.Body.InnerHtml.ToUpper.Replace("<STRONG>", "").Replace("</STRONG>", "").Replace("<BR>", vbCrLf)
            Application.DoEvents()
            If Contenido.ToUpper.Contains("DOWNLOAD") Or Contenido.ToUpper.Contains("VELOCIDAD DE DESCARGA") Then
                lineasArray = Contenido.Split(vbCrLf)
                For Each linea As String In lineasArray
                    valor = linea.Split(" ")
                    ' The label is the first word without its colon. For DOWNLOAD and UPLOAD, the
                    ' value is the third word and the unit the fourth. For LATENCY and LATENCIA,
                    ' the value is the second word.
                    Select Case valor(0).Replace(":", "").Trim
                        Case "DOWNLOAD"
                            DOWN = valor(2).Trim.Replace(".", ",")
                            If valor(3).ToUpper = "KBPS" Then
                                DOWN = (CDbl(DOWN) / 1024).ToString.Replace(".", ",")
                            End If
                            If valor(3).ToUpper = "MBPS" Then
                                DOWN = CDbl(DOWN).ToString.Replace(".", ",")
                            End If
                            If valor(3).ToUpper = "BPS" Then
                                DOWN = (CDbl(DOWN) * 1024).ToString.Replace(".", ",")
                            End If
                        Case "UPLOAD"
                            UP = valor(2).Trim.Replace(".", ",")
                            If valor(3).ToUpper = "KBPS" Then
                                UP = (CDbl(UP) / 1024).ToString.Replace(".", ",")
                            End If
                            If valor(3).ToUpper = "MBPS" Then
                                UP = CDbl(UP).ToString.Replace(".", ",")
                            End If
                            If valor(3).ToUpper = "BPS" Then
                                UP = (CDbl(UP) * 1024).ToString.Replace(".", ",")
                            End If
                            ProcessTest = True
                        Case "LATENCY"
                            PING = valor(1).Trim.Replace(".", ",")
                            ProcessTest = True
                        ' For a Spanish line, "VELOCIDAD DE DESCARGA: 10 MBPS" splits into
                        ' VELOCIDAD, DE, DESCARGA:, 10, MBPS. The third word selects download or
                        ' upload, the fourth is the value and the fifth is the unit.
                        Case "VELOCIDAD"
                            If valor(2).Replace(":", "").Trim.Contains("DESCARGA") Then
                                DOWN = valor(3).Trim.Replace(".", ",")
                                If valor(4).ToUpper = "KBPS" Then
                                    DOWN = (CDbl(DOWN) / 1024).ToString.Replace(".", ",")
                                End If
                                If valor(4).ToUpper = "MBPS" Then
                                    DOWN = CDbl(DOWN).ToString.Replace(".", ",")
                                End If
                                If valor(4).ToUpper = "BPS" Then
                                    DOWN = (CDbl(DOWN) * 1024).ToString.Replace(".", ",")
                                End If
                            End If
                            If valor(2).Replace(":", "").Trim.Contains("CARGA") Then
                                UP = valor(3).Trim.Replace(".", ",")
                                If valor(4).ToUpper = "KBPS" Then
                                    UP = (CDbl(UP) / 1024).ToString.Replace(".", ",")
                                End If
                                If valor(4).ToUpper = "MBPS" Then
                                    UP = CDbl(UP).ToString.Replace(".", ",")
                                End If
                                If valor(4).ToUpper = "BPS" Then
                                    UP = (CDbl(UP) * 1024).ToString.Replace(".", ",")
                                End If
                                ProcessTest = True
                            End If
                        Case "LATENCIA"
                            PING = valor(1).Trim.Replace(".", ",")
                            ProcessTest = True
                    End Select
                Next
                ' Third reader, used only when the page HTML gave no upload or ping. It clicks the
                ' page, copies the document selection with ExecCommand and parses the clipboard
                ' text with the same label rules.
                If Not ProcessTest Then
                    DoClick(200, 500)
                    DoClick(200, 500)
                    DoClick(200, 500)
                    BSW.WebBrowser1.Document.ExecCommand("Copy", False, vbNull)
                    Contenido = Clipboard.GetText()
                    WriteLog("Ookla", Contenido)
                    Dim lineasAr As String() = Contenido.Split(vbCrLf)
                    For Each lin As String In lineasAr
                        Dim val As String() = lin.Split(" ")
                        ' This reader catches errors per line, so one short line does not stop the
                        ' rest. In the second reader, a single bad line ends the whole pass
                        ' through the outer Catch.
                        Try
                            WriteLog("Ookla", val(0).Replace(":", "").Trim)
                            Select Case val(0).Replace(":", "").Trim
                                Case "DOWNLOAD"
                                    DOWN = val(2).Trim.Replace(".", ",")
                                    If val(3).ToUpper = "KBPS" Then
                                        DOWN = (CDbl(DOWN) / 1024).ToString.Replace(".", ",")
                                    End If
                                    If val(3).ToUpper = "MBPS" Then
                                        DOWN = CDbl(DOWN).ToString.Replace(".", ",")
                                    End If
                                    If val(3).ToUpper = "BPS" Then
                                        DOWN = (CDbl(DOWN) * 1024).ToString.Replace(".", ",")
                                    End If
                                Case "UPLOAD"
                                    UP = val(2).Trim.Replace(".", ",")
                                    If val(3).ToUpper = "KBPS" Then
                                        UP = (CDbl(UP) / 1024).ToString.Replace(".", ",")
                                    End If
                                    If val(3).ToUpper = "MBPS" Then
                                        UP = CDbl(UP).ToString.Replace(".", ",")
                                    End If
                                    If val(3).ToUpper = "BPS" Then
                                        UP = (CDbl(UP) * 1024).ToString.Replace(".", ",")
                                    End If
                                    ProcessTest = True
                                Case "LATENCY"
                                    PING = val(1).Trim.Replace(".", ",")
                                    ProcessTest = True
                                Case "VELOCIDAD"
                                    If val(2).Replace(":", "").Trim.Contains("DESCARGA") Then
                                        DOWN = val(3).Trim.Replace(".", ",")
                                        If val(4).ToUpper = "KBPS" Then
                                            DOWN = (CDbl(DOWN) / 1024).ToString.Replace(".", ",")
                                        End If
                                        If val(4).ToUpper = "MBPS" Then
                                            DOWN = CDbl(DOWN).ToString.Replace(".", ",")
                                        End If
                                        If val(4).ToUpper = "BPS" Then
                                            DOWN = (CDbl(DOWN) * 1024).ToString.Replace(".", ",")
                                        End If
                                    End If
                                    If val(2).Replace(":", "").Trim.Contains("CARGA") Then
                                        UP = val(3).Trim.Replace(".", ",")
                                        If val(4).ToUpper = "KBPS" Then
                                            UP = (CDbl(UP) / 1024).ToString.Replace(".", ",")
                                        End If
                                        If val(4).ToUpper = "MBPS" Then
                                            UP = CDbl(UP).ToString.Replace(".", ",")
                                        End If
                                        If val(4).ToUpper = "BPS" Then
                                            UP = (CDbl(UP) * 1024).ToString.Replace(".", ",")
                                        End If
                                        ProcessTest = True
                                    End If
                                Case "LATENCIA"
                                    PING = val(1).Trim.Replace(".", ",")
                                    ProcessTest = True
                            End Select
                        Catch ex As Exception

                        End Try
                    Next
                End If
                ' The bars show the Test object's SpeedTestDown and SpeedtestUp values, not the
                ' DOWN and UP strings parsed here.
                If ProcessTest = True Then
                    BSW.WebBrowser1.Navigate("www.google.com")
                    BSW.WebBrowser1.Visible = False
                    BSW.MAXDownBar.Visible = True
                    BSW.MAXUpBar.Visible = True
                    BSW.MAXDownBar.Text = Test.SpeedTestDown.ToString
                    BSW.MAXUpBar.Text = Test.SpeedtestUp.ToString
                    BSW.VIDEOPAUSE.Visible = True
                    BSW.VIDEOPAUSE.Text = Test.SpeedTestPing.ToString

                    Test.BandwidthDownAverage = CalculateAverageDownload()
                    Test.DNS = 0
                End If
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Performs one step of the state machine each tick. Any exception is logged and leaves Tag
    ''' unchanged, so the same state runs again on the next tick.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        '//DO NOT EVALUATE OFF HANDLER
        If _timerbusy = True Then Exit Sub
        _timerbusy = True

        Try
            Select Case Timer1.Tag
                Case "START"
                    ' Config keys follow the action index. For example, index 3 reads OKL3,
                    ' OKL3_TIMEOUT (default 180) and OKL3_SCRIPT from the OKL section. Only when
                    ' that script is empty are both the script and the wait time taken from LSP
                    ' item 3.
                    Site = INI.GetString("OKL", "OKL" & Test.ActionIndex.ToString, "")
                    Dim SELTIME As Integer = INI.GetInteger("OKL", "OKL" & Test.ActionIndex.ToString & "_TIMEOUT", 180)
                    SCRIPT = INI.GetString("OKL", "OKL" & Test.ActionIndex.ToString & "_SCRIPT", "")
                    If SCRIPT = "" Then
                        SCRIPT = getItemString("LSP", Test.ActionIndex, "SCRIPT", "")
                        SELTIME = getItemInteger("LSP", Test.ActionIndex, "WAITTIME", 180)
                    End If
                    ' An index of 100 or more ends the whole run. The sniffer, the timeout timer
                    ' and Timer1 are stopped, and the busy flag is cleared here because this path
                    ' exits before the end of the Sub.
                    If (Test.ActionIndex >= 100) Then
                        StopSniffer()
                        StopTimer()
                        Timer1.Stop()
                        _timerbusy = False
                        TestRunning = False
                        Exit Sub
                    End If
                    ' The scripts "1" and "2" are markers. They record the current index in VTRNAC
                    ' or VTRINT, then count as empty, so the search branch below moves on to the
                    ' next index.
                    If SCRIPT = "1" Then
                        SCRIPT = ""
                        VTRNAC = Test.ActionIndex
                    End If
                    If SCRIPT = "2" Then
                        SCRIPT = ""
                        VTRINT = Test.ActionIndex
                    End If
                    If SCRIPT <> "" Then
                        IP = ""
                        DOWN = ""
                        UP = ""
                        PING = ""
                        SERVER = ""
                        DISTANCE = ""
                        ' PathEC scripts are not launched here. WAIT runs them on each poll. Both
                        ' branches poll every 4 s and arm the SELTIME timeout that TimeOut checks.
                        If SCRIPT.ToLower.Contains(PathEC) Then
                            Timer1.Interval = 4000
                            Timer1.Tag = "WAIT"
                            StartTimer(SELTIME)
                            StartSniffer()
                        Else
                            ' For history-based scripts, the newest entry is captured right after
                            ' launch as the baseline for WAIT. It is retried once if the page did
                            ' not load.
                            RunScript(SCRIPT)
                            If SCRIPT.ToLower.Contains("/web/speedtest") Then
                                DDATE = getLastPost()
                                Application.DoEvents()
                                If DDATE = "" Then
                                    DDATE = getLastPost()
                                End If
                            End If
                            Timer1.Interval = 4000
                            Timer1.Tag = "WAIT"
                            StartTimer(SELTIME)
                            StartSniffer()
                        End If
                    Else
                        ' Skips empty actions. For example, if 4 and 5 have no script and 6 does,
                        ' ActionIndex ends at 6. The next START tick rereads all settings for that
                        ' index and ends the run if the index has passed 100.
                        Do
                            Test.ActionIndex += 1
                            SCRIPT = INI.GetString("OKL", "OKL" & Test.ActionIndex.ToString & "_SCRIPT", "")
                            If SCRIPT = "" Then
                                SCRIPT = getItemString("LSP", Test.ActionIndex, "SCRIPT", "")
                            End If
                        Loop Until SCRIPT <> "" Or Test.ActionIndex > 100
                        Timer1.Tag = "START"
                    End If
                Case "WAIT"
                    Dim DDX As String = ""
                    ' A timeout does not stop this tick's poll. If the poll below finds a result,
                    ' Tag is overwritten with DONE or DONE_EC, so a result found on the last tick
                    ' still counts.
                    If TimeOut() Then
                        Timer1.Tag = "TIMEOUT"
                    End If
                    If SCRIPT.ToLower.Contains(PathEC) Then
                        ' Reruns the PathEC script before every clipboard read.
                        RunScript(SCRIPT)
                        If ProcessTestEcuador() Then Timer1.Tag = "DONE_EC"
                    Else
                        ' Completion here means the newest entry on the results history differs
                        ' from the one saved in DDATE before the test; a page that did not load
                        ' (empty text) is not a new entry. getLastPost also fills DOWN, UP,
                        ' PING and SERVER, which DONE writes out.
                        If SCRIPT.ToLower.Contains("/web/speedtest") Then
                            DDX = getLastPost()
                            If DDX <> "" And DDATE <> DDX Then
                                Timer1.Tag = "DONE"
                            End If
                        Else
                            If ProcessTest() Then Timer1.Tag = "DONE"
                        End If

                    End If
                ' Records the action as timed out. The OUT key gets 1, the row gets TMO=1 with the
                ' sniffer counters but no speeds, and the run moves to the next action.
                Case "TIMEOUT"
                    StopSniffer()
                    ' Each output name is looked up in the OKL section under a key built from the
                    ' result type and Site, such as OKL_OUT_<Site>.
                    RET &= INI.GetString("OKL", "OKL_OUT_" & Site, -1) & "=1" & vbCrLf
                    fillHeader("LSP", Test.ActionIndex)
                    fillRow("TMO", 1)
                    fillRow("ACK", ackdup)
                    fillRow("SEQ", seqdup)
                    fillRow("TCP", tcpcount)
                    fillRow("UDP", udpcount)
                    fillRow("RST", rst)
                    fillRow("RSK", rstack)
                    Test.ActionIndex += 1
                    Timer1.Tag = "START"
                Case "DONE"
                    StopSniffer()
                    ' Blank values become "0" so that the CDbl and CInt conversions below do not
                    ' fail on empty text.
                    BSW.WebBrowser1.Navigate("")
                    If DOWN.Trim = "" Then
                        DOWN = "0"
                    End If
                    If UP.Trim = "" Then
                        UP = "0"
                    End If
                    If PING.Trim = "" Then
                        PING = "0"
                    End If
                    WriteLog("Ookla", Site & ":" & DOWN & " Mbps/" & UP & " Mbps " & PING & " ms (" & SERVER & "," & IP & "," & DISTANCE & " miles")
                    ' A positive download value decides between a full result and a counters-only
                    ' record. Speeds are scaled by 1024*1024, so a DOWN of 2 is written as
                    ' 2097152.
                    If CDbl(DOWN) > 0 Then
                        RET = RET & INI.GetString("OKL", "OKL_DNL_" & Site, -1) & "=" & Math.Round((CDbl(DOWN) * 1024 * 1024), 0).ToString & vbCrLf
                        RET = RET & INI.GetString("OKL", "OKL_UPL_" & Site, -1) & "=" & Math.Round((CDbl(UP) * 1024 * 1024), 0).ToString & vbCrLf
                        RET = RET & INI.GetString("OKL", "OKL_PNG_" & Site, -1) & "=" & CInt(PING).ToString & vbCrLf
                        RET = RET & INI.GetString("OKL", "OKL_ACK_" & Site, -1) & "=" & ackdup.ToString & vbCrLf
                        RET = RET & INI.GetString("OKL", "OKL_SEQ_" & Site, -1) & "=" & seqdup.ToString & vbCrLf
                        RET = RET & INI.GetString("OKL", "OKL_TCP_" & Site, -1) & "=" & tcpcount.ToString & vbCrLf
                        RET = RET & INI.GetString("OKL", "OKL_UDP_" & Site, -1) & "=" & udpcount.ToString & vbCrLf
                        RET = RET & INI.GetString("OKL", "OKL_RST_" & Site, -1) & "=" & rst.ToString & vbCrLf
                        RET = RET & INI.GetString("OKL", "OKL_RSK_" & Site, -1) & "=" & rstack.ToString & vbCrLf
                        ' OUT=0 together with TMO=0 marks a successful measurement.
                        RET = RET & INI.GetString("OKL", "OKL_OUT_" & Site, -1) & "=0" & vbCrLf
                        '************
                        'GRABA DATOS PARA ARCHIVOS DE SALIDA
                        fillHeader("LSP", Test.ActionIndex)
                        fillRow("TMO", 0)
                        fillRow("PING", PING)
                        fillRow("AVGD", Math.Round((CDbl(DOWN) * 1024 * 1024), 0))
                        fillRow("AVGU", Math.Round((CDbl(UP) * 1024 * 1024), 0))
                        fillRow("ACK", ackdup)
                        fillRow("SEQ", seqdup)
                        fillRow("TCP", tcpcount)
                        fillRow("UDP", udpcount)
                        fillRow("RST", rst)
                        fillRow("RSK", rstack)

                    Else
                        ' Without a download value, the record matches the TIMEOUT case: counters
                        ' only, with OUT=1 and TMO=1.
                        RET = RET & INI.GetString("OKL", "OKL_ACK_" & Site, -1) & "=" & ackdup.ToString & vbCrLf
                        RET = RET & INI.GetString("OKL", "OKL_SEQ_" & Site, -1) & "=" & seqdup.ToString & vbCrLf
                        RET = RET & INI.GetString("OKL", "OKL_TCP_" & Site, -1) & "=" & tcpcount.ToString & vbCrLf
                        RET = RET & INI.GetString("OKL", "OKL_UDP_" & Site, -1) & "=" & udpcount.ToString & vbCrLf
                        RET = RET & INI.GetString("OKL", "OKL_RST_" & Site, -1) & "=" & rst.ToString & vbCrLf
                        RET = RET & INI.GetString("OKL", "OKL_RSK_" & Site, -1) & "=" & rstack.ToString & vbCrLf
                        RET = RET & INI.GetString("OKL", "OKL_OUT_" & Site, -1) & "=1" & vbCrLf
                        '************
                        'GRABA DATOS PARA ARCHIVOS DE SALIDA
                        fillHeader("LSP", Test.ActionIndex)
                        fillRow("TMO", 1)
                        fillRow("ACK", ackdup)
                        fillRow("SEQ", seqdup)
                        fillRow("TCP", tcpcount)
                        fillRow("UDP", udpcount)
                        fillRow("RST", rst)
                        fillRow("RSK", rstack)
                    End If
                    BSW.MAXDownBar.Visible = False
                    ' Posting happens after every finished action, before ActionIndex moves on.
                    PostData()
                    Test.ActionIndex += 1
                    Timer1.Tag = "START"
                ' Same shape as DONE, but the output keys come from the LSP section and the speeds
                ' come from the clipboard text in SPD_DOWN and SPD_UP. These are converted by
                ' getInteger and scaled by 1024. For example, "2048" is logged as 2 Mbps and
                ' written as 2097152.
                Case "DONE_EC"
                    StopSniffer()
                    BSW.WebBrowser1.Navigate("")
                    Dim SPD_DOWN_CNV As Double = 0
                    Dim SPD_UP_CNV As Double = 0
                    If SPD_DOWN.Trim = "" Then
                        SPD_DOWN = "0"
                    End If
                    If SPD_UP.Trim = "" Then
                        SPD_UP = "0"
                    End If

                    If PING.Trim = "" Then
                        PING = "0"
                    End If
                    ' Clipboard text that is not numeric counts as 0 instead of raising an error
                    ' in getInteger.
                    If IsNumeric(SPD_DOWN) Then
                        SPD_DOWN_CNV = getInteger(SPD_DOWN)
                    Else
                        SPD_DOWN_CNV = 0
                    End If

                    If IsNumeric(SPD_UP) Then
                        SPD_UP_CNV = getInteger(SPD_UP)
                    Else
                        SPD_UP_CNV = 0
                    End If

                    WriteLog("SPD", Site & ": ↓" & Math.Round((SPD_DOWN_CNV / 1024), 0).ToString & " Mbps/ ↑" & Math.Round((SPD_UP_CNV / 1024), 0).ToString & " Mbps ")

                    ' AndAlso keeps CDbl from running on non-numeric text.
                    If IsNumeric(SPD_DOWN) AndAlso CDbl(SPD_DOWN) > 0 Then
                        RET = RET & INI.GetString("LSP", "OKL_DNL_" & Site, -1) & "=" & Math.Round((SPD_DOWN_CNV * 1024), 0).ToString & vbCrLf
                        RET = RET & INI.GetString("LSP", "OKL_UPL_" & Site, -1) & "=" & Math.Round((SPD_UP_CNV * 1024), 0).ToString & vbCrLf
                        RET = RET & INI.GetString("LSP", "OKL_PNG_" & Site, -1) & "=" & CInt(PING).ToString & vbCrLf
                        RET = RET & INI.GetString("LSP", "OKL_ACK_" & Site, -1) & "=" & ackdup.ToString & vbCrLf
                        RET = RET & INI.GetString("LSP", "OKL_SEQ_" & Site, -1) & "=" & seqdup.ToString & vbCrLf
                        RET = RET & INI.GetString("LSP", "OKL_TCP_" & Site, -1) & "=" & tcpcount.ToString & vbCrLf
                        RET = RET & INI.GetString("LSP", "OKL_UDP_" & Site, -1) & "=" & udpcount.ToString & vbCrLf
                        RET = RET & INI.GetString("LSP", "OKL_RST_" & Site, -1) & "=" & rst.ToString & vbCrLf
                        RET = RET & INI.GetString("LSP", "OKL_RSK_" & Site, -1) & "=" & rstack.ToString & vbCrLf
                        RET = RET & INI.GetString("LSP", "OKL_OUT_" & Site, -1) & "=0" & vbCrLf
                        '************
                        'GRABA DATOS PARA ARCHIVOS DE SALIDA
                        fillHeader("LSP", Test.ActionIndex)
                        fillRow("TMO", 0)
                        fillRow("PING", PING)
                        fillRow("AVGD", Math.Round((SPD_DOWN_CNV * 1024), 0))
                        fillRow("AVGU", Math.Round((SPD_UP_CNV * 1024), 0))
                        fillRow("ACK", ackdup)
                        fillRow("SEQ", seqdup)
                        fillRow("TCP", tcpcount)
                        fillRow("UDP", udpcount)
                        fillRow("RST", rst)
                        fillRow("RSK", rstack)

                    Else
                        RET = RET & INI.GetString("LSP", "OKL_ACK_" & Site, -1) & "=" & ackdup.ToString & vbCrLf
                        RET = RET & INI.GetString("LSP", "OKL_SEQ_" & Site, -1) & "=" & seqdup.ToString & vbCrLf
                        RET = RET & INI.GetString("LSP", "OKL_TCP_" & Site, -1) & "=" & tcpcount.ToString & vbCrLf
                        RET = RET & INI.GetString("LSP", "OKL_UDP_" & Site, -1) & "=" & udpcount.ToString & vbCrLf
                        RET = RET & INI.GetString("LSP", "OKL_RST_" & Site, -1) & "=" & rst.ToString & vbCrLf
                        RET = RET & INI.GetString("LSP", "OKL_RSK_" & Site, -1) & "=" & rstack.ToString & vbCrLf
                        RET = RET & INI.GetString("LSP", "OKL_OUT_" & Site, -1) & "=1" & vbCrLf
                        '************
                        'GRABA DATOS PARA ARCHIVOS DE SALIDA
                        fillHeader("LSP", Test.ActionIndex)
                        fillRow("TMO", 1)
                        fillRow("ACK", ackdup)
                        fillRow("SEQ", seqdup)
                        fillRow("TCP", tcpcount)
                        fillRow("UDP", udpcount)
                        fillRow("RST", rst)
                        fillRow("RSK", rstack)
                    End If
                    BSW.MAXDownBar.Visible = False
                    PostData()
                    Test.ActionIndex += 1
                    Timer1.Tag = "START"
            End Select

        Catch ex As Exception
            WriteError("Ookla", ex.Message)
        End Try
        ' Cleared after every path that reaches here, including caught exceptions, so the next
        ' tick can proceed.
        _timerbusy = False
    End Sub


    ''' <summary>
    ''' Replaces each "." with "," and converts the result with CInt. CInt rounds to the nearest
    ''' whole number and sends halves to the even neighbour, so text parsed as 12.5 becomes 12. Text
    ''' that does not convert throws, which is why callers check IsNumeric first.
    ''' </summary>
    Private Function getInteger(ByVal data As String) As Integer
        Dim ret As String = ""
        For I As Integer = 0 To data.Length - 1
            If data(I) <> "." Then
                ret &= data(I)
            Else
                ret &= ","
            End If
        Next
        getInteger = CInt(ret)
    End Function

End Module
