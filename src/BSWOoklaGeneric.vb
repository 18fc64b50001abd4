''' <summary>
''' Runs one browser-driven speed test and appends its results as key=value lines to the shared text
''' BSWVars.RET. InitOokla stores the item code in TheItem and, depending on that code, either sets
''' up the browser or runs a configured script. It then starts the timeout timer, average-download
''' tracking and the sniffer, and polls ProcessTest until ProcessTest returns False or
''' BSWTimer.TimeOut is set. ProcessTest scrapes the page for download, upload and ping figures and
''' calls TestDone once a latency value is read, while InitOokla calls TestTimeout when the timer
''' expires or setup throws. Both finishers stop the timers and choose INI key names from TheItem,
''' so TheItem must be set before either one runs.
''' </summary>
Module BSWOoklaGeneric

    ''' <summary>
    ''' Item code written only by InitOokla. ProcessTest, TestTimeout and TestDone read it to build
    ''' log prefixes and pick INI sections. Being module-level, it keeps the last code between runs.
    ''' </summary>
    Private TheItem As String

    ''' <summary>
    ''' ItemID selects one of four setups, and URL is used only by the "C" and "G" branches. Any
    ''' other code runs no setup and starts no timer here, so only ProcessTest returning False ends
    ''' the poll.
    ''' </summary>
    Public Sub InitOokla(ByVal ItemID As String, ByVal URL As String)
        TheItem = ItemID
        ' Reset to False at the end of the Sub, which both the normal path and the catch path
        ' reach because the Try block falls through.
        BSWVars.TestRunning = True
        BSWMouse.DoClick(1, 1)
        Try
            BSWError.WriteLog("OOkla Generic", "Start")

            ' Stops script errors on the loaded page from raising dialogs, which would otherwise
            ' stall the unattended poll below.
            BSW.WebBrowser1.ScriptErrorsSuppressed = True

            ' A docked control's bounds are managed by its parent, so undocking is what lets the
            ' Left, Top, Width and Height settings below take effect.
            BSW.WebBrowser1.Dock = DockStyle.None


            ' "C" and "G" drive the browser by clicking at fixed coordinates after a wait. "N" and
            ' "I" run a script read from the INI instead and never touch URL.
            Select Case TheItem
                Case "C"

                    BSW.WebBrowser1.Navigate(URL)

                    ' The click at (320, 235) is tuned to this 750x550 layout at the origin;
                    ' changing the size or position moves what the click lands on.
                    BSW.WebBrowser1.Left = 0
                    BSW.WebBrowser1.Top = 0
                    BSW.WebBrowser1.Width = 750
                    BSW.WebBrowser1.Height = 550
                    BSW.WebBrowser1.BringToFront()
                    BSW.WebBrowser1.Visible = True
                    ' A fixed wait, not a load event, paces the page here, so a slow page may not
                    ' be ready when the click fires.
                    BSWScript.Sleep(12)
                    BSW.Show()
                    BSWScript.Sleep(1)
                    BSWMouse.DoClick(320, 235)
                    ' A non-numeric timeout value makes CInt throw. The catch then logs it and
                    ' reports the test as a timeout.
                    BSWTimer.StartTimer(CInt(BSWVars.INI.GetString("SND", "SND1_TIMEOUT", "300")))

                Case "G"
                    BSW.WebBrowser1.Navigate(URL)

                    ' The negative offsets and 1300 height shift the page up and left inside the
                    ' form, so that a point lower on the page sits under the click at (307, 226).
                    BSW.WebBrowser1.Left = -200
                    BSW.WebBrowser1.Top = -800
                    BSW.WebBrowser1.Width = 750
                    BSW.WebBrowser1.Height = 1300

                    ' This wait goes through the script interpreter as a "sleep 65" command rather
                    ' than through BSWScript.Sleep.
                    BSWScript.RunScript("sleep 65")

                    BSW.Show()
                    BSWMouse.DoClick(307, 226)
                    BSWTimer.StartTimer(CInt(BSWVars.INI.GetString("SND", "SND1_TIMEOUT", "300")))

                Case "N"
                    ' If SND1_SCRIPT is missing, the empty default is passed to RunScript and only
                    ' the timer below bounds the test.
                    BSWScript.RunScript(BSWVars.INI.GetString("SND", "SND1_SCRIPT", ""))
                    BSW.Show()
                    BSWTimer.StartTimer(CInt(BSWVars.INI.GetString("SND", "SND1_TIMEOUT", "300")))

                Case "I"
                    ' "I" reads its script and timeout from the SID section, matching the SID keys
                    ' that TestTimeout and TestDone write for this code.
                    BSWScript.RunScript(BSWVars.INI.GetString("SID", "SID1_SCRIPT", ""))
                    BSW.Show()
                    BSWTimer.StartTimer(CInt(BSWVars.INI.GetString("SID", "SID1_TIMEOUT", "300")))
            End Select

            ' The display and TimeOutDescription are cleared before polling, so values left from
            ' an earlier run are not shown while this one starts.
            BSW.AVGD.Text = "0~↓"
            BSW.AVGD.Visible = True

            BSWVars.TimeOutDescription = ""
            BSW.httpstatus.Text = "Status: 0"

            ' Test state is initialised before the average-download tracking and the sniffer
            ' start, so CalculateAverageDownload in ProcessTest works from this run's data.
            BSWVars.Test.InitBandwidth()
            BSWVars.Test.VideoDropCounter = 0

            BSWTools.StartAverageDownload()
            Sniffer.StartSniffer()

            ' VB's And evaluates both sides, so ProcessTest still runs once more on the pass where
            ' TimeOut is found set. DoEvents lets the browser and the form process messages
            ' between polls.
            While ProcessTest() And BSWTimer.TimeOut = False
                Application.DoEvents()
            End While

            ' If the loop ended because ProcessTest returned False, TestDone has already run
            ' inside that call.
            If BSWTimer.TimeOut = True Then
                TestTimeout()
            End If

        Catch e As Exception
            ' TestDone and TestTimeout stop the timers and the sniffer on the normal paths, and
            ' this handler does the same when setup fails, then reports the test as timed out.
            BSWError.WriteError("Ookla Generic", e.Message)
            BSWTimer.StopTimer()
            BSWVars.SWTimer.Stop()
            Sniffer.StopSniffer()
            TestTimeout()
        End Try

        ' Runs after both the normal path and the catch path.
        BSW.Show()
        BSWVars.TestRunning = False
    End Sub

    ''' <summary>
    ''' Makes one poll and returns True while no latency value has been read yet. It parses in two
    ''' passes, first the focused element's text and then the body HTML, and either pass can end the
    ''' test by clearing StillProcessing.
    ''' </summary>
    Public Function ProcessTest() As Boolean

        ' The running average is recomputed and shown on every poll, whether or not the page has
        ' results yet.
        BSWVars.Test.BandwidthDownAverage = BSWTools.CalculateAverageDownload()
        BSW.AVGD.Text = BSWVars.Test.BandwidthDownAverage.ToString() & "~↓"

        Dim StillProcessing As Boolean = True

        Try
            Dim el As HtmlElement = BSW.WebBrowser1.Document.ActiveElement
            If el.InnerText.ToUpper.Contains("KBPS") Then
                Dim speedtext() As String = el.InnerText.Split(vbNewLine)
                Dim counter As Integer = 0
                For Each st In speedtext
                    Dim result() As String = st.Split(" ")
                    Select Case counter
                        Case 6
                            ' The number is trimmed so that stray whitespace around it does not
                            ' reach the numeric conversion.
                            BSWVars.Test.SpeedTestDown = result(0).Trim
                            ' Units scale by powers of 1024: KBPS multiplies by 1024, MBPS by
                            ' 1048576 and BPS by 1. For example "40 Mbps" becomes 40 * 1048576 =
                            ' 41943040. An unrecognised unit leaves the raw number as it is.
                            If result(1).ToUpper = "KBPS" Then BSWVars.Test.SpeedTestDown *= 1024
                            If result(1).ToUpper = "MBPS" Then BSWVars.Test.SpeedTestDown *= 1024 * 1024
                            If result(1).ToUpper = "BPS" Then BSWVars.Test.SpeedTestDown *= 1
                            BSWError.WriteLog("DOWNLOAD", BSWVars.Test.SpeedTestDown.ToString & " " & result(1))
                        Case 9
                            BSWVars.Test.SpeedtestUp = result(0).Trim
                            If result(1).ToUpper = "KBPS" Then BSWVars.Test.SpeedtestUp *= 1024
                            If result(1).ToUpper = "MBPS" Then BSWVars.Test.SpeedtestUp *= 1024 * 1024
                            If result(1).ToUpper = "BPS" Then BSWVars.Test.SpeedtestUp *= 1
                            BSWError.WriteLog("UPLOAD", BSWVars.Test.SpeedtestUp.ToString & " " & result(1))
                        Case 12
                            BSWVars.Test.SpeedTestPing = result(0).Trim
                            BSWError.WriteLog("PING", BSWVars.Test.SpeedTestPing.ToString & " " & result(1))
                            ' Ping is the last value read, so a page showing download and upload
                            ' but no ping keeps the poll going.
                            StillProcessing = False
                        Case Else
                    End Select
                    counter = counter + 1
                Next

            End If

        Catch W As Exception
            ' Any parse failure just lets the loop poll again.
        End Try

        Try

            ' Second pass: the body HTML is uppercased first, which is why the STRONG and BR tags
            ' are matched in uppercase. Removing STRONG and turning BR into line breaks puts each
            ' label and its value on one text line.
            Dim html As String = BSW.WebBrowser1.Document.Body.InnerHtml.ToUpper.Replace("<STRONG>", "").Replace("</STRONG>", "").Replace("<BR>", vbNewLine)

            ' Gives the browser a chance to process messages in the middle of the poll.
            Application.DoEvents()

            ' This header check gates the whole parse and the display update. Without it, a page
            ' still in progress would be reported as finished.
            If html.ToUpper.Contains("DOWNLOAD") Or html.ToUpper.Contains("VELOCIDAD DE DESCARGA") Then
                Dim htmlLines() As String = html.Split(vbNewLine)
                For Each line In htmlLines
                    Dim words() As String = line.Split(" ")
                    ' The label is the first space-separated word with its colon removed, or the
                    ' first three for the Spanish VELOCIDAD labels. The value is expected in the
                    ' third word and the unit in the fourth (the fourth and fifth after a Spanish
                    ' label), while latency has its value in the second word.
                    Dim label As String = words(0).Replace(":", "").Trim
                    ' Example: "VELOCIDAD DE DESCARGA: 40 MBPS" yields the label "VELOCIDAD DE
                    ' DESCARGA", value words(3) = "40" and unit words(4) = "MBPS". The stored
                    ' result is 40 * 1048576 = 41943040.
                    If label = "VELOCIDAD" And words.Length > 2 Then label = String.Join(" ", words, 0, 3).Replace(":", "").Trim

                    ' A label line cut short of its value is passed over; the other lines are read.
                    Try
                        ' Only IndexOutOfRangeException is caught per line. A value that fails
                        ' numeric conversion escapes to the outer catch instead, which abandons
                        ' the rest of this poll's parse and display update.
                        Select Case label
                            Case "DOWNLOAD"
                                BSWVars.Test.SpeedTestDown = words(2).Trim
                                If words(3).ToUpper = "KBPS" Then BSWVars.Test.SpeedTestDown *= 1024
                                If words(3).ToUpper = "MBPS" Then BSWVars.Test.SpeedTestDown *= 1024 * 1024
                                If words(3).ToUpper = "BPS" Then BSWVars.Test.SpeedTestDown *= 1
                                ' The log key takes only the first word, so Spanish labels are
                                ' logged under "VELOCIDAD".
                                BSWError.WriteLog(TheItem & ":" & words(0).Replace(":", "").Trim, BSWVars.Test.SpeedTestDown.ToString)
                            Case "UPLOAD"
                                BSWVars.Test.SpeedtestUp = words(2).Trim
                                If words(3).ToUpper = "KBPS" Then BSWVars.Test.SpeedtestUp *= 1024
                                If words(3).ToUpper = "MBPS" Then BSWVars.Test.SpeedtestUp *= 1024 * 1024
                                If words(3).ToUpper = "BPS" Then BSWVars.Test.SpeedtestUp *= 1
                                BSWError.WriteLog(TheItem & ":" & words(0).Replace(":", "").Trim, BSWVars.Test.SpeedtestUp.ToString)
                            Case "LATENCY"
                                ' Latency is taken from the second word and stored without any
                                ' unit scaling.
                                BSWVars.Test.SpeedTestPing = words(1).Trim
                                BSWError.WriteLog(TheItem & ":" & words(0).Replace(":", "").Trim, BSWVars.Test.SpeedTestPing.ToString)
                                StillProcessing = False
                            Case "VELOCIDAD DE DESCARGA"
                                BSWVars.Test.SpeedTestDown = words(3).Trim
                                If words(4).ToUpper = "KBPS" Then BSWVars.Test.SpeedTestDown *= 1024
                                If words(4).ToUpper = "MBPS" Then BSWVars.Test.SpeedTestDown *= 1024 * 1024
                                If words(4).ToUpper = "BPS" Then BSWVars.Test.SpeedTestDown *= 1
                                BSWError.WriteLog(TheItem & ":" & words(0).Replace(":", "").Trim, BSWVars.Test.SpeedTestDown.ToString)
                            Case "VELOCIDAD DE CARGA"
                                BSWVars.Test.SpeedtestUp = words(3).Trim
                                If words(4).ToUpper = "KBPS" Then BSWVars.Test.SpeedtestUp *= 1024
                                If words(4).ToUpper = "MBPS" Then BSWVars.Test.SpeedtestUp *= 1024 * 1024
                                If words(4).ToUpper = "BPS" Then BSWVars.Test.SpeedtestUp *= 1
                                BSWError.WriteLog(TheItem & ":" & words(0).Replace(":", "").Trim, BSWVars.Test.SpeedtestUp.ToString)
                            Case "LATENCIA"
                                BSWVars.Test.SpeedTestPing = words(1).Trim
                                BSWError.WriteLog(TheItem & ":" & words(0).Replace(":", "").Trim, BSWVars.Test.SpeedTestPing.ToString)
                                StillProcessing = False
                        End Select
                    Catch ex As IndexOutOfRangeException
                    End Try

                Next

                ' The block from here down runs on every poll where the header is present, whether
                ' or not a latency line was matched in this pass.
                BSWError.WriteLog("Ookla Generic", TheItem & ":" & BSWVars.Test.SpeedTestDown.ToString & " bps/" & BSWVars.Test.SpeedtestUp.ToString & " bps " & BSWVars.Test.SpeedTestPing.ToString & " ms")

                ' The browser navigates to a fixed page and is hidden once results are on screen,
                ' so later polls read that page instead.
                BSW.WebBrowser1.Navigate("www.google.com")
                BSW.WebBrowser1.Visible = False

                BSW.MAXDownBar.Visible = True
                BSW.MAXUpBar.Visible = True

                ' The scraped values, already scaled to bits per second, are shown in the bars,
                ' and the ping value is shown in VIDEOPAUSE.
                BSW.MAXDownBar.Text = BSWVars.Test.SpeedTestDown.ToString
                BSW.MAXUpBar.Text = BSWVars.Test.SpeedtestUp.ToString
                BSW.VIDEOPAUSE.Visible = True
                BSW.VIDEOPAUSE.Text = BSWVars.Test.SpeedTestPing.ToString

                ' The average is refreshed after the parse so that TestDone sees the current
                ' value; DNS is zeroed for this kind of test.
                BSWVars.Test.BandwidthDownAverage = BSWTools.CalculateAverageDownload()
                BSWVars.Test.DNS = 0

            End If
        Catch E As Exception
        End Try

        ' TestDone runs once, when either pass has matched a latency line and polling ends.
        If Not StillProcessing Then TestDone()
        ' True keeps the InitOokla loop polling, and False means TestDone has already run.
        Return StillProcessing
    End Function


    ''' <summary>
    ''' Stops the timers and the sniffer, then appends one KEY=1 line whose key name comes from two
    ''' INI lookups. The catch path in InitOokla has already stopped them, so they are stopped a
    ''' second time on that path.
    ''' </summary>
    Private Sub TestTimeout()
        BSWTimer.StopTimer()
        BSWVars.SWTimer.Stop()
        Sniffer.StopSniffer()

        Select Case TheItem
            Case "C"
                ' Example: if SND1 holds "7", the lookup reads SND_OUT_7, and its value becomes
                ' the name written before "=1". If SND_OUT_7 is missing, the -1 default gives
                ' "-1=1".
                BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SND", "SND_OUT_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=1" & vbNewLine
            Case "G"
                BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SND", "SND_OUT_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=1" & vbNewLine
            Case "N"
                BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SND", "SND_OUT_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=1" & vbNewLine
            Case "I"
                ' "I" uses the SID section, mirroring its setup in InitOokla.
                BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SID", "SID_OUT_" & BSWVars.INI.GetString("SID", "SID1", ""), -1) & "=1" & vbNewLine
        End Select

        BSWError.WriteLog("Ookla Generic", TheItem & ":TIMEOUT")

        BSW.VideoData.Visible = False
        BSW.WebBrowser1.Visible = False

        ' The captured image is cleared and the video controls are hidden so that nothing from
        ' this run stays on screen.
        BSWVars.CapturedImage = Nothing
        BSW.VideoNameTxt.Visible = False

    End Sub

    ''' <summary>
    ''' Writes the success record: the OUT key gets 0, where TestTimeout writes 1. It also writes
    ''' the scraped speeds, the measured bandwidth and the sniffer counters, all under key names
    ''' looked up in the INI.
    ''' </summary>
    Private Sub TestDone()
        BSWTimer.StopTimer()
        BSWVars.SWTimer.Stop()

        Try
            BSW.WebBrowser1.Visible = False
            BSW.VideoNameTxt.Visible = False
            ' If no running average was collected, BandwidthDown is used in its place.
            If BSWVars.Test.BandwidthDownAverage = 0 Then BSWVars.Test.BandwidthDownAverage = BSWVars.Test.BandwidthDown
            ' Replaces the ping-only text that ProcessTest put in VIDEOPAUSE with a combined
            ' summary.
            BSW.VIDEOPAUSE.Text = "NAC:" & BSWVars.Test.SpeedTestDown.ToString & " bps/" & BSWVars.Test.SpeedtestUp.ToString & " bps " & BSWVars.Test.SpeedTestPing.ToString & " ms"

            ' Each branch appends a fixed set of lines. AVG gets the scraped download, AVN gets
            ' BandwidthDown * 1000 (2.5 becomes 2500), OUT gets 0 and PNG gets the ping. The
            ' matching upload trio follows in a second section, then six sniffer counters.
            Select Case TheItem
                Case "I"
                    ' As in TestTimeout, the inner lookup supplies a suffix and the outer lookup
                    ' turns the prefixed name into the output key, with -1 as the fallback.
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SID", "SID_AVG_" & BSWVars.INI.GetString("SID", "SID1", ""), -1) & "=" & BSWVars.Test.SpeedTestDown.ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SID", "SID_AVN_" & BSWVars.INI.GetString("SID", "SID1", ""), -1) & "=" & (BSWVars.Test.BandwidthDown * 1000).ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SID", "SID_OUT_" & BSWVars.INI.GetString("SID", "SID1", ""), -1) & "=0" & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SID", "SID_PNG_" & BSWVars.INI.GetString("SID", "SID1", ""), -1) & "=" & BSWVars.Test.SpeedTestPing.ToString & vbNewLine
                    ' Upload results for "I" go under the SIU section, using the SIU1 suffix
                    ' instead of SID1.
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SIU", "SIU_AVG_" & BSWVars.INI.GetString("SIU", "SIU1", ""), -1) & "=" & BSWVars.Test.SpeedtestUp.ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SIU", "SIU_AVN_" & BSWVars.INI.GetString("SIU", "SIU1", ""), -1) & "=" & (BSWVars.Test.BandwidthUp * 1000).ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SIU", "SIU_OUT_" & BSWVars.INI.GetString("SIU", "SIU1", ""), -1) & "=0" & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SID", "SID_ACK_" & BSWVars.INI.GetString("SID", "SID1", ""), -1) & "=" & Sniffer.ackdup.ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SID", "SID_SEQ_" & BSWVars.INI.GetString("SID", "SID1", ""), -1) & "=" & Sniffer.seqdup.ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SID", "SID_TCP_" & BSWVars.INI.GetString("SID", "SID1", ""), -1) & "=" & Sniffer.tcpcount.ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SID", "SID_UDP_" & BSWVars.INI.GetString("SID", "SID1", ""), -1) & "=" & Sniffer.udpcount.ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SID", "SID_RST_" & BSWVars.INI.GetString("SID", "SID1", ""), -1) & "=" & Sniffer.rst.ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SID", "SID_RSK_" & BSWVars.INI.GetString("SID", "SID1", ""), -1) & "=" & Sniffer.rstack.ToString & vbNewLine
                ' "C" writes to the SND and SNU sections with the same layout as "I".
                Case "C"
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SND", "SND_AVG_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & BSWVars.Test.SpeedTestDown.ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SND", "SND_AVN_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & (BSWVars.Test.BandwidthDown * 1000).ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SND", "SND_OUT_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=0" & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SND", "SND_PNG_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & BSWVars.Test.SpeedTestPing.ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SNU", "SNU_AVG_" & BSWVars.INI.GetString("SNU", "SNU1", ""), -1) & "=" & BSWVars.Test.SpeedtestUp.ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SNU", "SNU_AVN_" & BSWVars.INI.GetString("SNU", "SNU1", ""), -1) & "=" & (BSWVars.Test.BandwidthUp * 1000).ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SNU", "SNU_OUT_" & BSWVars.INI.GetString("SNU", "SNU1", ""), -1) & "=0" & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SND", "SND_ACK_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & Sniffer.ackdup.ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SND", "SND_SEQ_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & Sniffer.seqdup.ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SND", "SND_TCP_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & Sniffer.tcpcount.ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SND", "SND_UDP_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & Sniffer.udpcount.ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SND", "SND_RST_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & Sniffer.rst.ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SND", "SND_RSK_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & Sniffer.rstack.ToString & vbNewLine
                ' "G" and "N" write the same lines as "C".
                Case "G", "N"
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SND", "SND_AVG_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & BSWVars.Test.SpeedTestDown.ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SND", "SND_AVN_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & (BSWVars.Test.BandwidthDown * 1000).ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SND", "SND_OUT_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=0" & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SND", "SND_PNG_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & BSWVars.Test.SpeedTestPing.ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SNU", "SNU_AVG_" & BSWVars.INI.GetString("SNU", "SNU1", ""), -1) & "=" & BSWVars.Test.SpeedtestUp.ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SNU", "SNU_AVN_" & BSWVars.INI.GetString("SNU", "SNU1", ""), -1) & "=" & (BSWVars.Test.BandwidthUp * 1000).ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SNU", "SNU_OUT_" & BSWVars.INI.GetString("SNU", "SNU1", ""), -1) & "=0" & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SND", "SND_ACK_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & Sniffer.ackdup.ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SND", "SND_SEQ_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & Sniffer.seqdup.ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SND", "SND_TCP_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & Sniffer.tcpcount.ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SND", "SND_UDP_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & Sniffer.udpcount.ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SND", "SND_RST_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & Sniffer.rst.ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SND", "SND_RSK_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & Sniffer.rstack.ToString & vbNewLine
                Case "N"
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SND", "SND_AVG_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & BSWVars.Test.SpeedTestDown.ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SND", "SND_AVN_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & (BSWVars.Test.BandwidthDown * 1000).ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SND", "SND_OUT_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=0" & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SND", "SND_PNG_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & BSWVars.Test.SpeedTestPing.ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SNU", "SNU_AVG_" & BSWVars.INI.GetString("SNU", "SNU1", ""), -1) & "=" & BSWVars.Test.SpeedtestUp.ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SNU", "SNU_AVN_" & BSWVars.INI.GetString("SNU", "SNU1", ""), -1) & "=" & (BSWVars.Test.BandwidthUp * 1000).ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SNU", "SNU_OUT_" & BSWVars.INI.GetString("SNU", "SNU1", ""), -1) & "=0" & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SND", "SND_ACK_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & Sniffer.ackdup.ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SND", "SND_SEQ_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & Sniffer.seqdup.ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SND", "SND_TCP_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & Sniffer.tcpcount.ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SND", "SND_UDP_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & Sniffer.udpcount.ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SND", "SID_RST_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & Sniffer.rst.ToString & vbNewLine
                    BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("SND", "SID_RSK_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & Sniffer.rstack.ToString & vbNewLine
            End Select

            ' This log line is reached only if every append above succeeded.
            BSWError.WriteLog("Ookla Generic", "Ookla DONE")

            BSW.WebBrowser1.Visible = False

            ' The sniffer is stopped only after its counters have been read into RET above.
            Sniffer.StopSniffer()

            BSW.Refresh()
        Catch E As Exception
            ' Lines appended to RET before the failure stay in it. The sniffer is still stopped
            ' and the browser hidden, as on the normal path.
            BSWError.WriteError("Ookla Generic", E.StackTrace)
            Sniffer.StopSniffer()
            BSW.WebBrowser1.Visible = False
        End Try
    End Sub

End Module
