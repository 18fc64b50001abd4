' ProcessSerial runs one step of a test cycle. The cycle is BSWVars.Serial, a string in which each
' character is a test code, and CurrentTestPosition keeps its place between calls.
' BSWVars.TestRunning works as a busy flag: a branch sets it before starting work, and branches
' that finish within the call clear it again. Queued speedtests come first, then the MAIN STATUS
' setting, which can pause the cycle or keep it idle. Only after those does the next character get
' dispatched. Code "0" waits out the rest of the cycle window, posts data, kills helper processes
' and ends the application.
Imports BSWSniffer.Sniffer

Module BSWMain
    ''' <summary>
    ''' -1 means no test of the current cycle has run yet; it is incremented before use, so the
    ''' first dispatched index is 0.
    ''' </summary>
    Public CurrentTestPosition As Integer = -1

    Sub ProcessSerial()

        Try
            ' Re-entry guard: while a test started by an earlier call still has TestRunning set,
            ' this call does nothing and the position does not move.
            If BSWVars.TestRunning Then Exit Sub


            ' Queued speedtests are checked before STATUS and before the serial, so they run even
            ' when paused and do not consume a serial position.
            If BSWVTRSpeedtest.VTRINT > 0 Then             'Test queued speedtest int
                BSWVars.TestRunning = True
                ' The test numbers "2" and "1" match the serial codes that start the same timer
                ' further down.
                BSWVars.Test.Test = "2"
                BSWVars.Test.Action = "INIT"
                BSWError.WriteLog("ProcessSerial", "VTR Speedtest INT")
                BSWVars.INI.counterAdd("TEST_VTRINT")
                BSW.VTRSpeedtestTimer.Start()
                Exit Sub
            ElseIf BSWVTRSpeedtest.VTRNAC > 0 Then     'Test queued speedtest nac
                BSWVars.TestRunning = True
                BSWVars.Test.Test = "1"
                BSWVars.Test.Action = "INIT"
                BSWError.WriteLog("ProcessSerial", "VTR Speedtest NAC")
                BSWVars.INI.counterAdd("TEST_VTRNAC")
                BSW.VTRSpeedtestTimer.Start()
                Exit Sub
            End If

            BSWScript.HideRedBox()

            ' A missing key counts as ACTIVE, and any value other than the three cases below falls
            ' through to normal serial processing.
            Dim STATUS As String = BSWVars.INI.GetString("MAIN", "STATUS", "ACTIVE")

            Select Case STATUS.ToUpper()
                ' Five one-minute waits make 300 seconds, which is the length given to StartTimer;
                ' TestRunning stays set for the whole wait.
                Case "PAUSED"                               ' FOR X * 60 SECONDS
                    BSWVars.TestRunning = True
                    Dim cycle As Integer = 5
                    BSWTimer.StartTimer((60 * cycle))
                    For ii As Integer = 1 To cycle
                        BSWSyncFromServer.WaitPing(60, STATUS)
                    Next
                    BSWTimer.StopTimer()
                    BSWVars.TestRunning = False

                    Exit Sub
                ' The position is not advanced here, so once STATUS changes the serial resumes at
                ' the test it would have run next.
                Case "DISABLED"
                    BSWVars.TestRunning = True
                    BSW.WebBrowser1.Dock = DockStyle.Fill
                    BSW.WebBrowser1.Navigate("www.google.cl")
                    BSW.WebBrowser1.Visible = False
                    BSW.SSYNC.Text = "PAUSED FOR 1 MIN"
                    BSW.ActionStatus.Text = "PAUSED"
                    BSW.PauseQoE()

                    BSW.WebBrowser1.Dock = DockStyle.None
                    BSW.WebBrowser1.Visible = False
                    BSWSyncFromServer.SYNC()
                    BSWVars.TestRunning = False
                    Exit Sub
                ' Like DISABLED, this leaves the position unchanged and only updates the status
                ' labels before pausing.
                Case "SCRIPT"
                    BSWVars.TestRunning = True
                    BSW.SSYNC.Text = "SCRIPT"
                    BSW.ActionStatus.Text = "SCRIPT"
                    BSW.PauseQoE()
                    BSWVars.TestRunning = False
                    Exit Sub
            End Select

            ' Data is posted on every step, including the step that finds the serial finished.
            BSWPostData.PostData()

            CurrentTestPosition += 1
            ' Example: Serial "3D0" runs indices 0, 1 and 2 on three calls; on the fourth,
            ' position 3 >= 3, so the cycle ends and the position goes back to -1 for the next
            ' call.
            If CurrentTestPosition >= BSWVars.Serial.Length Then               'Si se cumplieron todos los tests en la serie actual
                BSW.SSYNC.Text = BSWVars.Serial
                BSW.ActionStatus.Text = "WAIT NEXT CYCLE [" & CurrentTestPosition.ToString() & "]"
                Try
                    ' Url can be Nothing before any page has loaded; the empty Catch lets the
                    ' end-of-cycle reset go ahead anyway.
                    If Not BSW.WebBrowser1.Url.AbsoluteUri.ToLower().Contains("torvafen") Then
                        BSW.WebBrowser1.Dock = DockStyle.Fill
                        BSW.WebBrowser1.Navigate("www.google.cl")
                        BSW.WebBrowser1.Visible = False
                    End If
                Catch ex As Exception

                End Try

                CurrentTestPosition = -1
                BSWVars.TestRunning = False
                Exit Sub
            End If

            BSWVars.TestRunning = True

            BSW.httpstatus.Text = ""
            ' Each test code is exactly one character of the serial.
            BSWVars.CurrentTestID = BSWVars.Serial.Substring(CurrentTestPosition, 1)
            BSW.TestCode.Text = BSWVars.CurrentTestID
            If BSWVars.CurrentTestID = "P" Then
                ' Only code P sets the Network interval, to 60000 ms; other codes leave it as it
                ' was.
                BSW.Network.Interval = 60000
            End If

            ' Example: Serial "3D0" at position 1 displays as "3[D]0".
            BSW.SSYNC.Text = BSWVars.Serial.Substring(0, CurrentTestPosition) & "[" & BSWVars.CurrentTestID & "]" & BSWVars.Serial.Substring(CurrentTestPosition + 1)

            BSWError.WriteLog("ProcessSerial", BSW.SSYNC.Text)
            ' Pumps messages so the labels repaint before the blocking work that follows.
            Application.DoEvents()
            BSW.ActionStatus.Text = "RUN " & BSWVars.CurrentTestID

            BSW.WebBrowser1.Visible = True
            BSW.VideoNameTxt.Visible = False
            BSW.VideoNameTxt.Text = ""

            ' Browser and curl processes left by an earlier test are removed so they cannot
            ' disturb this one; curl is matched under both names, and a failed Kill, for example
            ' on a process that already exited, is ignored.
            BSWTools.KillIE()

            For Each p As Process In Process.GetProcessesByName("curl")
                Try
                    p.Kill()
                Catch ex As Exception

                End Try
            Next

            For Each p As Process In Process.GetProcessesByName("curl.exe")
                Try
                    p.Kill()
                Catch ex As Exception

                End Try
            Next

            ' Test.Start is called before the code-specific dispatch, so every test code is
            ' registered the same way first.
            BSWVars.Test.Start(BSWVars.CurrentTestID)

            ResetCounters()
            Select Case BSWVars.CurrentTestID
                Case "D"
                    BSWError.WriteLog("ProcessSerial", "File Download")
                    BSWVars.INI.counterAdd("TEST_DOWNLOAD")
                    BSWcurl.DownloadFile()
                Case "1"
                    BSWError.WriteLog("ProcessSerial", "VTR Speedtest NAC")
                    BSWVars.INI.counterAdd("TEST_VTRNAC")
                    BSW.VTRSpeedtestTimer.Start()
                Case "2"
                    BSWError.WriteLog("ProcessSerial", "VTR Speedtest INT")
                    BSWVars.INI.counterAdd("TEST_VTRINT")
                    BSW.VTRSpeedtestTimer.Start()
                Case "3"
                    BSWError.WriteLog("ProcessSerial", "Ping")
                    BSWVars.INI.counterAdd("TEST_PING")
                    BSWPing.DoPing()

                Case "4"
                    BSWError.WriteLog("ProcessSerial", "HTTP")
                    BSWVars.INI.counterAdd("TEST_HTTP")
                    BSW.HTTPTimer.Start()
                Case "6"
                    BSWVars.INI.counterAdd("TEST_FTP")
                    BSWError.WriteLog("ProcessSerial", "FTP")
                    BSWFTP.FtpTest()
                Case "7"
                    BSWVars.Test.Action = ""
                    BSWVars.Test.ActionIndex = 1
                    BSWError.WriteLog("ProcessSerial", "Youtube")
                    BSWVars.INI.counterAdd("TEST_YOUTUBE")
                    BSWYouTube.InitVideo()
                Case "V"
                    BSWError.WriteLog("ProcessSerial", "Video TRY 1")
                    BSWVars.INI.counterAdd("TEST_STREAMING")
                    BSWVars.VideoType = "VIDEO"
                    BSWYouTube.InitVideo()
                Case "E"
                    BSWError.WriteLog("ProcessSerial", "VTR Speedtest NAC")
                    BSWVars.INI.counterAdd("TEST_VTRNACE")
                    BSW.VTRSpeedtestTimer.Start()
                Case "F"
                    BSWError.WriteLog("ProcessSerial", "VTR Speedtest INT")
                    BSWVars.INI.counterAdd("TEST_VTRINT")
                    BSW.VTRSpeedtestTimer.Start()
                Case "K"
                    BSWError.WriteLog("ProcessSerial", "Ookla")
                    BSWVars.INI.counterAdd("TEST_OOKLA")
                    BSWOokla.Start()
                Case "M"
                    BSWError.WriteLog("ProcessSerial", "Mail")
                    BSWVars.INI.counterAdd("TEST_MAIL")


                    BSWMail.Start()
                Case "S"

                    Try
                        ' An empty or non-numeric TCT_COUNT throws here and the outer Catch skips
                        ' every trace. Items are read from 1 to size, entries with an empty URL
                        ' are passed over, and one failing item does not stop the rest.
                        Dim size As Integer = Integer.Parse(BSWVars.INI.GetString("TCT", "TCT_COUNT", ""))

                        For ss As Integer = 1 To size

                            Try
                                Dim url As String = BSWFillData.getItemString("TCT", ss, "URL", "")
                                Dim n_hop As String = BSWFillData.getItemString("TCT", ss, "NHOP", "")
                                Dim time_out As String = BSWFillData.getItemString("TCT", ss, "TOUT", "")

                                If (Not url.Equals(String.Empty)) Then
                                    BSWTracerout.Start(url, True, CStr(ss), n_hop, time_out)

                                End If
                            Catch ex As Exception

                            End Try
                        Next
                    Catch ex As Exception

                    End Try

                    ' Code S is treated as finished within this call, so the next call moves on to
                    ' the next code.
                    BSWVars.TestRunning = False
                Case "0"
                    Try
                        ' Code 0 closes the cycle: show the browser, wait for the cycle window to
                        ' end, post data, then terminate.
                        BSWScript.RunScript("navigate 2 www.google.cl;webshow 5 dock")
                    Catch ex As Exception
                        BSWError.WriteError("BSWMain 0:runScript", ex.Message)
                    End Try
                    Try
                        ' CYCLE is in minutes and BSWVars.U is in seconds since 1970 UTC, so the
                        ' deadline is U + cycle*60. Example: U=1000 and cycle=10 give a deadline
                        ' of 1600; at 1300 the label shows 5 min. A CYCLE of 0 or 1 skips the
                        ' wait.
                        Dim cycle As Integer = BSWVars.INI.GetInteger("MAIN", "CYCLE", 0)
                        If cycle > 1 Then
                            BSWError.WriteLog("End Cycle: next", Math.Round(((BSWVars.U + cycle * 60) - (Now.ToUniversalTime() - New DateTime(1970, 1, 1)).TotalSeconds) / 60, 2).ToString & " min")
                            Do While BSWVars.U + cycle * 60 > (Now.ToUniversalTime() - New DateTime(1970, 1, 1)).TotalSeconds
                                BSW.DNST.Text = Math.Round(((BSWVars.U + cycle * 60) - (Now.ToUniversalTime() - New DateTime(1970, 1, 1)).TotalSeconds) / 60, 2).ToString & " min"
                                ' The remaining time is rounded to whole minutes, so the 30-second
                                ' waits run only while it rounds to at least one minute; after
                                ' that the loop spins on DoEvents until the deadline.
                                If Math.Round(((BSWVars.U + cycle * 60) - (Now.ToUniversalTime() - New DateTime(1970, 1, 1)).TotalSeconds) / 60) > 0.6 Then 'Update Time Every 30 Seconds
                                    BSWTimer.StartTimer(30)
                                    BSWSyncFromServer.WaitPing(30, "WAITTOEND")
                                    BSWTimer.StopTimer()
                                End If
                                Application.DoEvents()
                                Continue Do
                            Loop
                        End If
                        BSWError.WriteLog("ProcessSerial", "Restart")
                        BSWVars.INI.counterAdd("TEST_RESTART")
                    Catch ex As Exception
                        BSWError.WriteError("BSWMain 0:cycle", ex.Message)
                    End Try

                    'Submit Data
                    Try
                        ' Posting errors are swallowed so that the restart below always goes
                        ' ahead.
                        BSWPostData.PostData()
                    Catch ex As Exception

                    End Try

                    ' Names are lower-cased before comparison, and every process whose name
                    ' matches one of the listed names is killed.
                    For Each p As Process In Process.GetProcesses
                        Application.DoEvents()
                        ' A process that exits meanwhile has no name to read: it is passed over.
                        Try
                            If p.ProcessName.ToLower = "dw20" Or p.ProcessName.ToLower = "dw20.exe" Then
                                Try
                                    p.Kill()
                                Catch ex As Exception

                                End Try
                            End If
                            If p.ProcessName.ToLower = "werfault" Or p.ProcessName.ToLower = "werfault.exe" Then
                                Try
                                    p.Kill()
                                Catch ex As Exception

                                End Try
                            End If
                            If p.ProcessName.ToLower = "cmd" Or p.ProcessName.ToLower = "cmd.exe" Then
                                Try
                                    p.Kill()
                                Catch ex As Exception

                                End Try
                            End If
                        Catch ex As Exception

                        End Try
                        Application.DoEvents()
                    Next

                    ' End stops the whole application at once, so nothing after this point in the
                    ' method runs for code 0.
                    Try

                        End 'quit current process

                    Catch ex As Exception
                        BSWError.WriteError("BSWMain 0:restart", ex.Message)
                    End Try

                Case "T"

                    BSWError.WriteLog("ProcessSerial", "Torrent")
                    BSW.WebBrowser1.Visible = True
                    ' A torrent test that is already running, with its timer enabled, is not
                    ' started again.
                    If Not BSW.TorrentTimer.Enabled Then
                        BSW.TorrentStart()
                    End If

                Case "C"
                    BSWVars.INI.counterAdd("TEST_MOVISTARCL")
                    BSWOoklaGeneric.InitOokla("C", "http://speedtest-netgauge.movistar.cl")
                Case "G"
                    BSWVars.INI.counterAdd("TEST_CABLEVISIONMX")
                    BSWOoklaGeneric.InitOokla("G", "http://www.cablevision.com.mx/portal/victoria/speedtest")
                Case "N"
                    BSWVars.INI.counterAdd("TEST_OOKLAN")
                    BSWOoklaGeneric.InitOokla("N", "")
                Case "I"
                    BSWVars.INI.counterAdd("TEST_OOKLAI")
                    BSWOoklaGeneric.InitOokla("I", "")
                Case "Q"
                    BSWError.WriteLog("ProcessSerial", "TEST_BANDWIDTHSTRESS")
                    BSWVars.INI.counterAdd("TEST_BANDWIDTHSTRESS")
                    BSWcurl.ThreadDownloadFile()

                Case "R"
                    BSWVars.INI.counterAdd("TEST_REVERSETRACEROUTE")
                    BSWReverseTraceroute.Start()

                ' Unknown codes clear the busy flag so the next call moves on to the following
                ' character.
                Case Else
                    BSWVars.TestRunning = False
            End Select
            BSWError.WriteLog("CurrentTestPosition", CStr(CurrentTestPosition))

            ' The Tag of CycleSerial is cleared after every dispatch that does not end the
            ' application.
            BSW.CycleSerial.Tag = ""
        Catch ex As Exception
            ' Any exception in the step is logged and the call returns without rethrowing.
            BSWError.WriteError("ProcessSerial", ex.Message)
        End Try


    End Sub


End Module
