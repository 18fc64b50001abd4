''' <summary>
''' Runs a browser-based speed test as a state machine keyed on BSWVars.Test.Action, and each call
''' of SpeedTestVTR handles only the current stage for the given SpeedType ("NAC" or "INT"). The
''' stages time DNS, load the page, click the start control, and watch two 20x20 screen regions for
''' change. They then read the download and upload figures off the screen by matching digit template
''' images. Results, or a failure carrying TimeOutDescription, go to an appended log file, a
''' BSWCSNMP write, key=value lines in BSWVars.RET and BSWFillData rows. State carried between calls
''' lives in BSWVars (Test, ScreenCapture slots, timers) and the Sniffer counters, and success,
''' timeout and error all lead to DONE.
''' </summary>
Module BSWVTRSpeedtest

    ''' <summary>
    ''' Per-SpeedType values passed to BSWFillData.fillHeader when a result or timeout is reported;
    ''' each is set back to 0 after that report and also when the outer handler catches an error for
    ''' its SpeedType.
    ''' </summary>
    Public VTRNAC, VTRINT As Integer

    ''' <summary>
    ''' Each stage that does real work first sets Action to "PROCESSING", which no Case matches, so
    ''' a call that re-enters during Application.DoEvents does nothing. Each stage then stores the
    ''' next Action for the following call. SpeedType decides which INI click point, log SITE tag,
    ''' SNMP name and report keys are used; any other value skips those branches.
    ''' </summary>
    Public Sub SpeedTestVTR(ByVal WebBrowser1 As WebBrowser, ByVal SpeedType As String)
        Dim capturedown As CaptureScreen
        Dim speeddown As String
        Dim file As String
        Dim myStreamWriter As System.IO.StreamWriter
        Dim captureup As CaptureScreen
        Dim speedup As String
        Dim snmp As BSWCSNMP
        Try
            ' Polling stages (LOADWAIT, INITCAPTURE, WAITFORFLASHUP, WAITFORFLASHEND) leave Action
            ' unchanged until their condition holds, so they repeat on every call until it does.
            Select Case BSWVars.Test.Action
                Case "INIT"
                    BSWVars.Test.Action = "PROCESSING"
                    BSWError.WriteLog("Speedtest", "Speedtest START")
                    BSWVars.TestRunning = True
                    ' SWTimer is restarted here so that it measures from the start of this run.
                    BSWVars.SWTimer.Reset()
                    BSWVars.SWTimer.Start()
                    ' Browser geometry and the network interval come from the "VTR" INI section,
                    ' falling back to a 700x500 window at 0,0 and 3000 when keys are missing. The
                    ' fixed screen coordinates used later for capture and clicking assume this
                    ' placement.
                    WebBrowser1.Left = BSWVars.INI.GetInteger("VTR", "WebBrowser1.Left", 0)
                    WebBrowser1.Top = BSWVars.INI.GetInteger("VTR", "WebBrowser1.Top", 0)
                    WebBrowser1.Height = BSWVars.INI.GetInteger("VTR", "WebBrowser1.Height", 500)
                    WebBrowser1.Width = BSWVars.INI.GetInteger("VTR", "WebBrowser1.Width", 700)
                    BSW.Network.Interval = BSWVars.INI.GetInteger("VTR", "NetworkInterval", 3000)
                    WebBrowser1.Visible = True
                    ' Navigating to an empty string clears whatever page was shown before the test
                    ' loads the real one.
                    WebBrowser1.Navigate("")
                    If BSWVars.DevEnv = True Then
                        ' Only in the development environment are the four picture boxes shown;
                        ' they display the reference and current captures of the two watched
                        ' regions.
                        BSW.PictureBox1.Visible = True
                        BSW.PictureBox2.Visible = True
                        BSW.PictureBox3.Visible = True
                        BSW.PictureBox4.Visible = True
                    End If
                    BSWVars.Test.InitBandwidth()
                    ' An empty TimeOutDescription is the "no error yet" signal that LOAD tests
                    ' after navigating, so it must be cleared at the start of every run.
                    BSWVars.TimeOutDescription = ""
                    BSW.VTRSpeedtestTimer.Interval = 5000
                    BSW.DNST.Visible = True
                    BSWVars.Test.Action = "START"
                Case "START"
                    BSWVars.Test.Action = "PROCESSING"
                    ' The DNS result is converted with CInt before it is stored; it is later
                    ' copied into the SNMP record on both success and timeout.
                    BSWVars.Test.DNS = CInt(BSWDns.CalculateDNS("http://speedtestvtr.vtr.net", True))
                    BSWVars.Test.Action = "LOAD"
                Case "LOAD"
                    BSWVars.Test.Action = "PROCESSING"
                    BSWError.WriteLog("Speedtest", "Speedtest LOAD")
                    ' A Navigate exception is not fatal. Its message is stored as
                    ' TimeOutDescription, which sends the machine to TIMEOUT just below, and that
                    ' message becomes the SNMP error description.
                    Try
                        WebBrowser1.Navigate("http://speedtestvtr.vtr.net")
                    Catch ex As Exception
                        BSWVars.TimeOutDescription = ex.Message
                    End Try

                    If BSWVars.TimeOutDescription = "" Then
                        ' Starts the shared timeout using the INI "TimeOutLoadPage" value, default
                        ' 30. Both WebPageLoadTimer stopwatches are restarted so that LOADWAIT can
                        ' tell when loading has finished.
                        BSWTimer.StartTimer(BSWVars.INI.GetString("VTR", "TimeOutLoadPage", 30))
                        BSWVars.WebPageLoadTimer.Reset()
                        BSWVars.WebPageLoadTimer.Start()
                        BSWVars.WebPageLoadTimerFirst.Reset()
                        BSWVars.WebPageLoadTimerFirst.Start()
                        BSWVars.Test.Action = "LOADWAIT"
                    Else
                        BSWVars.Test.Action = "TIMEOUT"
                    End If
                Case "LOADWAIT"
                    ' The stopped-timer check comes second, so if WebPageLoadTimer has stopped in
                    ' the same call that saw a timeout, CLICK wins over TIMEOUT.
                    If BSWTimer.TimeOut = True Then
                        BSWVars.Test.Action = "TIMEOUT"
                        BSWVars.TimeOutDescription = "Timeout on load webpage"
                    End If
                    ' This method only ever starts WebPageLoadTimer, so LOADWAIT waits for it to
                    ' be stopped by page-load handling outside this method.
                    If BSWVars.WebPageLoadTimer.IsRunning = False Then
                        BSWVars.Test.Action = "CLICK"
                    End If
                Case "CLICK"
                    BSWVars.Test.Action = "PROCESSING"
                    BSWError.WriteLog("Speedtest", "Speedtest CLICK " & SpeedType)
                    ' Lets pending UI messages run before the cursor moves, so the clicks land on
                    ' the page as it is currently drawn.
                    Application.DoEvents()
                    Select Case SpeedType
                        Case "NAC"
                            ' Click coordinates come from INI per SpeedType, with defaults of
                            ' (300,173) for NAC and (300,240) for INT. With any other SpeedType
                            ' the cursor is not moved before clicking.
                            BSWMouse.SetCursor(BSWVars.INI.GetInteger("VTR", "NAC.Click.Left", 300), BSWVars.INI.GetInteger("VTR", "NAC.Click.Top", 173))
                        Case "INT"
                            BSWMouse.SetCursor(BSWVars.INI.GetInteger("VTR", "INT.Click.Left", 300), BSWVars.INI.GetInteger("VTR", "INT.Click.Top", 240))
                    End Select
                    ' InitBandwidth runs again here, after page load and immediately before the
                    ' clicks.
                    BSWVars.Test.InitBandwidth()
                    BSWMouse.LeftClick()
                    BSWMouse.LeftClick()
                    BSWMouse.LeftClick()

                    BSWVars.Test.Action = "INITCAPTURE"
                    ' The cursor is parked at 0,0 so it does not cover the screen regions captured
                    ' next. A new timeout from "TimeOutTest" (default 210) then replaces the
                    ' page-load one for the rest of the test.
                    BSWMouse.SetCursor(0, 0)
                    BSWTimer.StartTimer(BSWVars.INI.GetString("VTR", "TimeOutTest", 210))

                Case "INITCAPTURE"
                    If BSWTimer.TimeOut = True Then
                        BSWVars.Test.Action = "TIMEOUT"
                    End If
                    ' Unlike LOADWAIT, this check runs after the timeout check, so a stopped
                    ' WebPageLoadTimer overrides a TIMEOUT set in the same call.
                    If BSWVars.WebPageLoadTimer.IsRunning = False Then
                        BSWVars.Test.Action = "WAITFORFLASHUP"
                        ' Slot 1 keeps a 20x20 reference capture at (438,175) in BMP1.
                        ' WAITFORFLASHUP recaptures that same rectangle into BMP2 and compares the
                        ' two.
                        BSWVars.ScreenCapture(1) = New CaptureScreen
                        BSWVars.ScreenCapture(1).CaptureSource(438, 175, 20, 20)
                        BSW.PictureBox1.Image = BSWVars.ScreenCapture(1).BMP1.Clone
                        BSWVars.ScreenCapture(2) = New CaptureScreen
                        ' Slot 2 starts with the VTRSpeedtest picture box image as BMP1.
                        ' OCRDOWNLOAD later replaces it with a fresh screen capture before
                        ' WAITFORFLASHEND compares against it.
                        BSWVars.ScreenCapture(2).BMP1 = BSW.VTRSpeedtest.Image.Clone
                        BSW.PictureBox3.Image = BSWVars.ScreenCapture(2).BMP1.Clone
                        ' The sniffer starts only now, after the click. Its tcpcount at this
                        ' moment is kept as a baseline in VideoDropCounter for the stall check in
                        ' the next stages.
                        Sniffer.StartSniffer()
                        BSWVars.Test.VideoDropCounter = Sniffer.tcpcount

                    End If


                Case "WAITFORFLASHUP"

                    ' If tcpcount has not changed since the previous call, the sniffer is reset
                    ' and the status label shows "Reset". The baseline is then refreshed every
                    ' call. For example, counts of 40 and then 40 trigger a reset, while 40 and
                    ' then 52 do not.
                    If BSWVars.Test.VideoDropCounter = Sniffer.tcpcount Then
                        Sniffer.ResetSniffer()
                        BSW.StatusTCP.Text = "Reset"
                    End If
                    BSWVars.Test.VideoDropCounter = Sniffer.tcpcount

                    BSWVars.ScreenCapture(1).CaptureDestination(438, 175, 20, 20)
                    BSW.PictureBox2.Image = BSWVars.ScreenCapture(1).BMP2.Clone

                    ' When Compare(0) returns False for the reference and current captures of the
                    ' watched region, the download reading begins and BandwidthUp is zeroed.
                    If BSWVars.ScreenCapture(1).Compare(0) = False Then
                        BSWVars.Test.Action = "OCRDOWNLOAD"
                        BSWVars.Test.BandwidthUp = 0
                    End If

                    ' This check runs last, so a timeout seen in the same call overrides the move
                    ' to OCRDOWNLOAD.
                    If BSWTimer.TimeOut = True Then
                        BSWVars.Test.Action = "TIMEOUT"
                        BSWVars.TimeOutDescription = "Timeout waiting upload speedtest"
                    End If

                Case "OCRDOWNLOAD"
                    BSWVars.Test.Action = "PROCESSING"
                    Try

                        BSWError.WriteLog("Speedtest", "Speedtest OCRDOWNLOAD")
                        ' Later polling runs at 3000 instead of the 5000 set in INIT, through the
                        ' timer interval.
                        BSW.VTRSpeedtestTimer.Interval = 3000
                        capturedown = New CaptureScreen
                        ' Reads up to six digit positions, 12 pixels apart at y=160, from x=62
                        ' (86-24) to x=122 (86+36). At each position the templates N0..N9 are
                        ' tried in order and the first one Compare2(1) accepts is appended; a
                        ' position with no match adds nothing. The leading "0" keeps the string
                        ' numeric, so matches 1, 2 and 5 give "0125".
                        speeddown = "0"
                        For x As Integer = -2 To 3
                            For i As Integer = 0 To 9
                                capturedown.BMP1 = Nothing
                                Select Case i
                                    Case 0
                                        capturedown.BMP1 = BSW.N0.Image.Clone
                                    Case 1
                                        capturedown.BMP1 = BSW.N1.Image.Clone
                                    Case 2
                                        capturedown.BMP1 = BSW.N2.Image.Clone
                                    Case 3
                                        capturedown.BMP1 = BSW.N3.Image.Clone
                                    Case 4
                                        capturedown.BMP1 = BSW.N4.Image.Clone
                                    Case 5
                                        capturedown.BMP1 = BSW.N5.Image.Clone
                                    Case 6
                                        capturedown.BMP1 = BSW.N6.Image.Clone
                                    Case 7
                                        capturedown.BMP1 = BSW.N7.Image.Clone
                                    Case 8
                                        capturedown.BMP1 = BSW.N8.Image.Clone
                                    Case 9
                                        capturedown.BMP1 = BSW.N9.Image.Clone
                                End Select
                                ' The compared rectangle takes its width and height from the
                                ' current template, so digit images of different sizes are each
                                ' matched at their own size.
                                capturedown.CaptureDestination(86 + (12 * x), 160, capturedown.BMP1.Width, capturedown.BMP1.Height)
                                If capturedown.Compare2(1) = True Then
                                    speeddown &= i.ToString
                                    ' VIDEOPAUSE shows the partial reading with "/?" while the
                                    ' upload figure is still unknown.
                                    BSW.VIDEOPAUSE.Text = speeddown & "/?"
                                    Exit For
                                End If
                                ' DoEvents between template checks keeps the UI responsive during
                                ' up to 60 comparisons, and it is why re-entry is guarded by
                                ' "PROCESSING".
                                Application.DoEvents()

                            Next
                        Next
                        capturedown = Nothing
                        BSWVars.Test.SpeedTestDown = 0

                        Try
                            BSW.VIDEOPAUSE.Text = speeddown & "/"
                            ' The string is compared with a number, so VB converts it numerically;
                            ' "0125" becomes 125. Values of 800000 or more leave SpeedTestDown at
                            ' 0. Text that fails to convert is logged together with the string,
                            ' and the speed stays 0.
                            If speeddown < 800000 Then
                                BSWVars.Test.SpeedTestDown = speeddown
                            End If
                        Catch ex As Exception
                            BSWError.WriteLog("SpeedtestVTRDown", ex.Message & ":" & speeddown)
                            speeddown = "0"
                        End Try


                        ' Slot 2 now takes a fresh 20x20 reference at (510,300), and
                        ' WAITFORFLASHEND compares the same spot against it. An error anywhere in
                        ' this stage is only logged, and the machine still moves on to
                        ' WAITFORFLASHEND.
                        BSWVars.ScreenCapture(2).CaptureSource(510, 300, 20, 20)
                        BSW.PictureBox3.Image = BSWVars.ScreenCapture(2).BMP1.Clone

                    Catch ex As Exception
                        BSWError.WriteLog("SpeedtestVTR", ex.Message)
                    End Try
                    BSWVars.Test.Action = "WAITFORFLASHEND"

                Case "WAITFORFLASHEND"
                    Try
                        ' Same tcpcount stall check as in WAITFORFLASHUP, so the sniffer is reset
                        ' whenever no new TCP packets were counted between two calls of this
                        ' stage.
                        If BSWVars.Test.VideoDropCounter = Sniffer.tcpcount Then
                            Sniffer.ResetSniffer()
                            BSW.StatusTCP.Text = "Reset"
                        End If
                        BSWVars.Test.VideoDropCounter = Sniffer.tcpcount


                        ' Action is set to "PROCESSING" only while the capture runs, then
                        ' restored, so a call re-entering during the capture does nothing.
                        BSWVars.Test.Action = "PROCESSING"
                        BSWVars.ScreenCapture(2).CaptureDestination(510, 300, 20, 20)
                        BSW.PictureBox4.Image = BSWVars.ScreenCapture(2).BMP2.Clone
                        BSWVars.Test.Action = "WAITFORFLASHEND"

                        If BSWTimer.TimeOut = True Then
                            BSWVars.Test.Action = "TIMEOUT"
                            BSWVars.TimeOutDescription = "Timeout waiting flash test end"
                        End If

                        ' Checked after the timeout, so if the region has changed (Compare(0) is
                        ' False) the result is kept as FINISHED even when the timeout fired in the
                        ' same call. If an exception occurs here, the machine goes straight to
                        ' DONE with no report.
                        If BSWVars.ScreenCapture(2).Compare(0) = False Then
                            BSWVars.Test.Action = "FINISHED"
                        End If
                    Catch ex As Exception
                        BSWError.WriteLog("SpeedtestVTR", ex.Message)
                        BSWVars.Test.Action = "DONE"
                    End Try

                Case "FINISHED"
                    BSWVars.Test.Action = "PROCESSING"
                    Try
                        BSWError.WriteLog("Speedtest", "Speedtest FINISHED")
                        ' The test timeout is stopped first so that the long upload reading below
                        ' cannot be turned into TIMEOUT.
                        BSWTimer.StopTimer()

                        captureup = New CaptureScreen
                        ' Same template matching as the download reading, but over eight positions
                        ' from x=455 (503-48) to x=539 (503+36) at y=160, again building a string
                        ' that starts with "0".
                        speedup = "0"
                        For x As Integer = -4 To 3
                            For i As Integer = 0 To 9
                                captureup.BMP1 = Nothing
                                Select Case i
                                    Case 0
                                        captureup.BMP1 = BSW.N0.Image.Clone
                                    Case 1
                                        captureup.BMP1 = BSW.N1.Image.Clone
                                    Case 2
                                        captureup.BMP1 = BSW.N2.Image.Clone
                                    Case 3
                                        captureup.BMP1 = BSW.N3.Image.Clone
                                    Case 4
                                        captureup.BMP1 = BSW.N4.Image.Clone
                                    Case 5
                                        captureup.BMP1 = BSW.N5.Image.Clone
                                    Case 6
                                        captureup.BMP1 = BSW.N6.Image.Clone
                                    Case 7
                                        captureup.BMP1 = BSW.N7.Image.Clone
                                    Case 8
                                        captureup.BMP1 = BSW.N8.Image.Clone
                                    Case 9
                                        captureup.BMP1 = BSW.N9.Image.Clone
                                End Select
                                captureup.CaptureDestination(503 + (12 * x), 160, captureup.BMP1.Width, captureup.BMP1.Height)
                                If captureup.Compare2(1) = True Then
                                    speedup &= i.ToString
                                    Exit For
                                End If
                                Application.DoEvents()
                            Next
                        Next
                        captureup = Nothing
                        BSWVars.Test.SpeedtestUp = 0

                        Try
                            ' The upload value is appended after the "/" left in VIDEOPAUSE by
                            ' OCRDOWNLOAD, giving for example "125/40". If CInt fails, it throws
                            ' before the range check, so SpeedtestUp stays 0 and the string is
                            ' logged.
                            BSW.VIDEOPAUSE.Text &= CInt(speedup).ToString
                            If speedup < 800000 Then
                                BSWVars.Test.SpeedtestUp = speedup
                            End If
                        Catch ex As Exception
                            BSWError.WriteLog("SpeedtestVTRUp", ex.Message & ":" & speedup)
                            speedup = "0"
                        End Try


                        ' One semicolon-separated line is appended per run to "<host
                        ' name>.VTR.txt" in the fixed log folder. The line holds the time, cycle
                        ' time, cycle ID, SITE tag, and BandwidthDown/BandwidthUp as
                        ' MAXDOWN/MAXUP.
                        file = "c:\pridenor\Log\" & System.Net.Dns.GetHostName & ".VTR.txt"
                        myStreamWriter = New System.IO.StreamWriter(file, True)
                        Select Case SpeedType
                            Case "NAC"
                                myStreamWriter.WriteLine(DateTime.Now.ToString & ";CYCLE=" & BSWVars.CycleDateTime.ToString & ";ID=" & BSWVars.CycleID.ToString & ";SITE=VTR-NAC;MAXDOWN=" & BSWVars.Test.BandwidthDown.ToString & ";MAXUP=" & BSWVars.Test.BandwidthUp.ToString)
                            Case "INT"
                                myStreamWriter.WriteLine(DateTime.Now.ToString & ";CYCLE=" & BSWVars.CycleDateTime.ToString & ";ID=" & BSWVars.CycleID.ToString & ";SITE=VTR-INT;MAXDOWN=" & BSWVars.Test.BandwidthDown.ToString & ";MAXUP=" & BSWVars.Test.BandwidthUp.ToString)
                        End Select
                        myStreamWriter.Close()

                        ' The URL is taken from INI key "VTR/URL" for test codes "E"/"F" or
                        ' "1"/"2", each with its own default; for any other Test code it is not
                        ' assigned here.
                        snmp = New BSWCSNMP
                        If BSWVars.Test.Test = "E" Or BSWVars.Test.Test = "F" Then
                            snmp.URL = BSWVars.INI.GetString("VTR", "URL", "http://speedtestvtrint.vtr.net")
                        End If
                        If BSWVars.Test.Test = "1" Or BSWVars.Test.Test = "2" Then
                            snmp.URL = BSWVars.INI.GetString("VTR", "URL", "http://speedtestvtr.vtr.net")
                        End If

                        ' TimeOut 0 with Status "Completed" marks success. The averages come from
                        ' the bandwidth figures, and the maximums from the values read off the
                        ' screen.
                        snmp.TimeOut = 0
                        snmp.AvgDown = BSWVars.Test.BandwidthDown
                        snmp.AvgUp = BSWVars.Test.BandwidthUp
                        snmp.DNS = BSWVars.Test.DNS
                        snmp.MaxDown = BSWVars.Test.SpeedTestDown
                        snmp.MaxUp = BSWVars.Test.SpeedtestUp
                        snmp.Status = "Completed"
                        Select Case SpeedType
                            Case "NAC"
                                ' The SNMP write uses the SNMPIDNAC INI id. Each RET line is
                                ' "name=value", where the name is looked up in INI section SND or
                                ' SNU under a key built from a prefix and that section's SND1/SNU1
                                ' value, falling back to -1. For example, SND1 = "2" selects key
                                ' "SND_AVG_2".
                                snmp.Write("VTRNAC", BSWVars.INI.GetString("VTR", "SNMPIDNAC", ""))
                                '//SND FOR SPEED TEST CONNECTION
                                BSWVars.RET &= BSWVars.INI.GetString("SND", "SND_AVG_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & (BSWVars.Test.SpeedTestDown * 1000).ToString & vbNewLine
                                ' Speeds are multiplied by 1000 before being written to RET, and
                                ' the OUT entries are always "0" on success.
                                BSWVars.RET &= BSWVars.INI.GetString("SND", "SND_AVN_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & (BSWVars.Test.BandwidthDown * 1000).ToString & vbNewLine
                                BSWVars.RET &= BSWVars.INI.GetString("SND", "SND_OUT_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & "0" & vbNewLine
                                BSWVars.RET &= BSWVars.INI.GetString("SND", "SND_PNG_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & BSWVars.Test.SpeedTestPing.ToString & vbNewLine
                                BSWVars.RET &= BSWVars.INI.GetString("SNU", "SNU_AVG_" & BSWVars.INI.GetString("SNU", "SNU1", ""), -1) & "=" & (BSWVars.Test.SpeedtestUp * 1000).ToString & vbNewLine
                                BSWVars.RET &= BSWVars.INI.GetString("SNU", "SNU_AVN_" & BSWVars.INI.GetString("SNU", "SNU1", ""), -1) & "=" & (BSWVars.Test.BandwidthUp * 1000).ToString & vbNewLine
                                BSWVars.RET &= BSWVars.INI.GetString("SNU", "SNU_OUT_" & BSWVars.INI.GetString("SNU", "SNU1", ""), -1) & "=" & "0" & vbNewLine
                                BSWVars.RET &= BSWVars.INI.GetString("SND", "SND_ACK_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & Sniffer.ackdup.ToString & vbNewLine
                                BSWVars.RET &= BSWVars.INI.GetString("SND", "SND_SEQ_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & Sniffer.seqdup.ToString & vbNewLine
                                BSWVars.RET &= BSWVars.INI.GetString("SND", "SND_TCP_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & Sniffer.tcpcount.ToString & vbNewLine
                                BSWVars.RET &= BSWVars.INI.GetString("SND", "SND_UDP_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & Sniffer.udpcount.ToString & vbNewLine

                                ' The BSWFillData header uses VTRNAC. Rows follow in a fixed
                                ' order: TMO (always 1), the Sniffer counters, then the two
                                ' screen-read speeds scaled by 1000 and rounded to whole numbers.
                                BSWFillData.fillHeader("LSP", VTRNAC)
                                BSWFillData.fillRow("TMO", 1)
                                BSWFillData.fillRow("ACK", Sniffer.ackdup)
                                BSWFillData.fillRow("SEQ", Sniffer.seqdup)
                                BSWFillData.fillRow("TCP", Sniffer.tcpcount)
                                BSWFillData.fillRow("UDP", Sniffer.udpcount)
                                BSWFillData.fillRow("RST", Sniffer.rst)
                                BSWFillData.fillRow("RSK", Sniffer.rstack)
                                BSWFillData.fillRow("AVGD", Math.Round(BSWVars.Test.SpeedTestDown * 1000, 0))
                                BSWFillData.fillRow("AVGU", Math.Round(BSWVars.Test.SpeedtestUp * 1000, 0))
                                VTRNAC = 0


                            Case "INT"
                                ' Mirrors the NAC branch, using the SNMPIDINT id, the SID/SIU INI
                                ' sections with their SID1/SIU1 indices, and VTRINT for the
                                ' header.
                                snmp.Write("VTRINT", BSWVars.INI.GetString("VTR", "SNMPIDINT", ""))
                                '//SND FOR SPEED TEST CONNECTION
                                BSWVars.RET &= BSWVars.INI.GetString("SID", "SID_AVG_" & BSWVars.INI.GetString("SID", "SID1", ""), -1) & "=" & (BSWVars.Test.SpeedTestDown * 1000).ToString & vbNewLine
                                BSWVars.RET &= BSWVars.INI.GetString("SID", "SID_AVN_" & BSWVars.INI.GetString("SID", "SID1", ""), -1) & "=" & (BSWVars.Test.BandwidthDown * 1000).ToString & vbNewLine
                                BSWVars.RET &= BSWVars.INI.GetString("SID", "SID_OUT_" & BSWVars.INI.GetString("SID", "SID1", ""), -1) & "=" & "0" & vbNewLine
                                BSWVars.RET &= BSWVars.INI.GetString("SID", "SID_PNG_" & BSWVars.INI.GetString("SID", "SID1", ""), -1) & "=" & BSWVars.Test.SpeedTestPing.ToString & vbNewLine
                                BSWVars.RET &= BSWVars.INI.GetString("SIU", "SIU_AVG_" & BSWVars.INI.GetString("SIU", "SIU1", ""), -1) & "=" & (BSWVars.Test.SpeedtestUp * 1000).ToString & vbNewLine
                                BSWVars.RET &= BSWVars.INI.GetString("SIU", "SIU_AVN_" & BSWVars.INI.GetString("SIU", "SIU1", ""), -1) & "=" & (BSWVars.Test.BandwidthUp * 1000).ToString & vbNewLine
                                BSWVars.RET &= BSWVars.INI.GetString("SIU", "SIU_OUT_" & BSWVars.INI.GetString("SIU", "SIU1", ""), -1) & "=" & "0" & vbNewLine
                                BSWVars.RET &= BSWVars.INI.GetString("SID", "SID_ACK_" & BSWVars.INI.GetString("SID", "SID1", ""), -1) & "=" & Sniffer.ackdup.ToString & vbNewLine
                                BSWVars.RET &= BSWVars.INI.GetString("SID", "SID_SEQ_" & BSWVars.INI.GetString("SID", "SID1", ""), -1) & "=" & Sniffer.seqdup.ToString & vbNewLine
                                BSWVars.RET &= BSWVars.INI.GetString("SID", "SID_TCP_" & BSWVars.INI.GetString("SID", "SID1", ""), -1) & "=" & Sniffer.tcpcount.ToString & vbNewLine
                                BSWVars.RET &= BSWVars.INI.GetString("SID", "SID_UDP_" & BSWVars.INI.GetString("SID", "SID1", ""), -1) & "=" & Sniffer.udpcount.ToString & vbNewLine

                                BSWFillData.fillHeader("LSP", VTRINT)
                                BSWFillData.fillRow("TMO", 1)
                                BSWFillData.fillRow("ACK", Sniffer.ackdup)
                                BSWFillData.fillRow("SEQ", Sniffer.seqdup)
                                BSWFillData.fillRow("TCP", Sniffer.tcpcount)
                                BSWFillData.fillRow("UDP", Sniffer.udpcount)
                                BSWFillData.fillRow("RST", Sniffer.rst)
                                BSWFillData.fillRow("RSK", Sniffer.rstack)
                                BSWFillData.fillRow("AVGD", Math.Round(BSWVars.Test.SpeedTestDown * 1000, 0))
                                BSWFillData.fillRow("AVGU", Math.Round(BSWVars.Test.SpeedtestUp * 1000, 0))
                                VTRINT = 0
                        End Select


                        snmp = Nothing

                    Catch ex As Exception
                        BSWError.WriteLog("SpeedtestVTR", ex.Message)
                    End Try
                    ' Set after the Try, so an exception while building the report still leads to
                    ' DONE on the next call.
                    BSWVars.Test.Action = "DONE"
                Case "TIMEOUT"
                    Try
                        BSWVars.Test.Action = "PROCESSING"
                        BSWError.WriteLog("Speedtest", "Speedtest TIMEOUT")

                        BSWTimer.StopTimer()

                        ' A timeout writes the same log line format as success, but with MAXDOWN
                        ' and MAXUP both -1.
                        file = "c:\pridenor\Log\" & System.Net.Dns.GetHostName & ".VTR.txt"
                        myStreamWriter = New System.IO.StreamWriter(file, True)
                        Select Case SpeedType
                            Case "NAC"
                                myStreamWriter.WriteLine(DateTime.Now.ToString & ";CYCLE=" & BSWVars.CycleDateTime.ToString & ";ID=" & BSWVars.CycleID.ToString & ";SITE=VTR-NAC;MAXDOWN=-1;MAXUP=-1")
                            Case "INT"
                                myStreamWriter.WriteLine(DateTime.Now.ToString & ";CYCLE=" & BSWVars.CycleDateTime.ToString & ";ID=" & BSWVars.CycleID.ToString & ";SITE=VTR-INT;MAXDOWN=-1;MAXUP=-1")
                        End Select

                        myStreamWriter.Close()

                        snmp = New BSWCSNMP
                        If BSWVars.Test.Test = "E" Or BSWVars.Test.Test = "F" Then
                            snmp.URL = BSWVars.INI.GetString("VTR", "URL", "http://speedtestvtrint.vtr.net")
                        End If
                        If BSWVars.Test.Test = "1" Or BSWVars.Test.Test = "2" Then
                            snmp.URL = BSWVars.INI.GetString("VTR", "URL", "http://speedtestvtr.vtr.net")
                        End If

                        ' TimeOut 1 with Status "Fail" marks failure, and TimeOutDescription (from
                        ' a Navigate error or a timeout stage) is sent as ErrorDescription. No
                        ' speed or average values are assigned here.
                        snmp.TimeOut = 1
                        snmp.DNS = BSWVars.Test.DNS
                        snmp.Status = "Fail"
                        snmp.ErrorDescription = BSWVars.TimeOutDescription
                        Select Case SpeedType
                            Case "NAC"
                                snmp.Write("VTRNAC", BSWVars.INI.GetString("VTR", "SNMPIDNAC", ""))
                                '//SND FOR SPEED TEST CONNECTION
                                BSWVars.RET &= BSWVars.INI.GetString("SND", "SND_OUT_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & "0" & vbNewLine
                                BSWVars.RET &= BSWVars.INI.GetString("SNU", "SNU_OUT_" & BSWVars.INI.GetString("SNU", "SNU1", ""), -1) & "=" & "0" & vbNewLine
                                BSWVars.RET &= BSWVars.INI.GetString("SND", "SND_ACK_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & Sniffer.ackdup.ToString & vbNewLine
                                BSWVars.RET &= BSWVars.INI.GetString("SND", "SND_SEQ_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & Sniffer.seqdup.ToString & vbNewLine
                                BSWVars.RET &= BSWVars.INI.GetString("SND", "SND_TCP_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & Sniffer.tcpcount.ToString & vbNewLine
                                BSWVars.RET &= BSWVars.INI.GetString("SND", "SND_UDP_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & Sniffer.udpcount.ToString & vbNewLine
                                BSWVars.RET &= BSWVars.INI.GetString("SND", "SND_RST_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & Sniffer.rst.ToString & vbNewLine
                                BSWVars.RET &= BSWVars.INI.GetString("SND", "SND_RSK_" & BSWVars.INI.GetString("SND", "SND1", ""), -1) & "=" & Sniffer.rstack.ToString & vbNewLine
                                ' The fill rows match the success path minus AVGD/AVGU, and the
                                ' counter is reset to 0 afterwards.
                                BSWFillData.fillHeader("LSP", VTRNAC)
                                BSWFillData.fillRow("TMO", 1)
                                BSWFillData.fillRow("ACK", Sniffer.ackdup)
                                BSWFillData.fillRow("SEQ", Sniffer.seqdup)
                                BSWFillData.fillRow("TCP", Sniffer.tcpcount)
                                BSWFillData.fillRow("UDP", Sniffer.udpcount)
                                BSWFillData.fillRow("RST", Sniffer.rst)
                                BSWFillData.fillRow("RSK", Sniffer.rstack)
                                VTRNAC = 0
                            Case "INT"
                                ' Mirrors the NAC timeout branch, using the SNMPIDINT id, the
                                ' SID/SIU sections and VTRINT.
                                snmp.Write("VTRINT", BSWVars.INI.GetString("VTR", "SNMPIDINT", ""))
                                '//SND FOR SPEED TEST CONNECTION
                                BSWVars.RET &= BSWVars.INI.GetString("SID", "SID_OUT_" & BSWVars.INI.GetString("SID", "SID1", ""), -1) & "=" & "0" & vbNewLine
                                BSWVars.RET &= BSWVars.INI.GetString("SIU", "SIU_OUT_" & BSWVars.INI.GetString("SIU", "SIU1", ""), -1) & "=" & "0" & vbNewLine
                                BSWVars.RET &= BSWVars.INI.GetString("SID", "SID_ACK_" & BSWVars.INI.GetString("SID", "SID1", ""), -1) & "=" & Sniffer.ackdup.ToString & vbNewLine
                                BSWVars.RET &= BSWVars.INI.GetString("SID", "SID_SEQ_" & BSWVars.INI.GetString("SID", "SID1", ""), -1) & "=" & Sniffer.seqdup.ToString & vbNewLine
                                BSWVars.RET &= BSWVars.INI.GetString("SID", "SID_TCP_" & BSWVars.INI.GetString("SID", "SID1", ""), -1) & "=" & Sniffer.tcpcount.ToString & vbNewLine
                                BSWVars.RET &= BSWVars.INI.GetString("SID", "SID_UDP_" & BSWVars.INI.GetString("SID", "SID1", ""), -1) & "=" & Sniffer.udpcount.ToString & vbNewLine
                                BSWVars.RET &= BSWVars.INI.GetString("SID", "SID_RST_" & BSWVars.INI.GetString("SID", "SID1", ""), -1) & "=" & Sniffer.rst.ToString & vbNewLine
                                BSWVars.RET &= BSWVars.INI.GetString("SID", "SID_RSK_" & BSWVars.INI.GetString("SID", "SID1", ""), -1) & "=" & Sniffer.rstack.ToString & vbNewLine
                                BSWFillData.fillHeader("LSP", VTRINT)
                                BSWFillData.fillRow("TMO", 1)
                                BSWFillData.fillRow("ACK", Sniffer.ackdup)
                                BSWFillData.fillRow("SEQ", Sniffer.seqdup)
                                BSWFillData.fillRow("TCP", Sniffer.tcpcount)
                                BSWFillData.fillRow("UDP", Sniffer.udpcount)
                                BSWFillData.fillRow("RST", Sniffer.rst)
                                BSWFillData.fillRow("RSK", Sniffer.rstack)
                                VTRINT = 0
                        End Select


                        snmp = Nothing
                    Catch ex As Exception
                        BSWError.WriteLog("SpeedtestVTR", ex.Message)
                    End Try

                    ' Reached after both a handled and an unhandled report error, so cleanup
                    ' always follows a timeout.
                    BSWVars.Test.Action = "DONE"
                Case "DONE"
                    ' Cleanup releases both capture slots, stops the polling timer and test
                    ' timeout, blanks and hides the browser, posts the collected data and stops
                    ' the sniffer. Action stays "DONE", so any further call repeats this cleanup.
                    BSWVars.ScreenCapture(1) = Nothing
                    BSWVars.ScreenCapture(2) = Nothing
                    BSW.VTRSpeedtestTimer.Stop()
                    WebBrowser1.Navigate("")
                    BSWTimer.StopTimer()
                    BSWMouse.SetCursor(0, 0)
                    WebBrowser1.Visible = False
                    BSWPostData.PostData()
                    Sniffer.StopSniffer()
                    BSWVars.TestRunning = False
                    BSWError.WriteLog("Speedtest", "Speedtest DONE")
            End Select
            ' Shows the Action left by this call, which is "PROCESSING" only if a stage was
            ' interrupted before storing its next state.
            BSW.ActionStatus.Text = BSWVars.Test.Action
        Catch ex As Exception
            ' Any exception not caught inside a stage is logged and written as an error under the
            ' SpeedType tag. It resets that type's counter and forces DONE, so the next call runs
            ' the normal cleanup; the sniffer is stopped immediately as well.
            BSWError.WriteLog("VTRSpeedTest", "Error")
            Select Case SpeedType
                Case "NAC"
                    BSWError.WriteError("VTRSpeedTest-NAC", ex.Message)
                    BSWError.WriteLog("VTRSpeedTest-NAC", ex.Message)
                    VTRNAC = 0
                Case "INT"
                    BSWError.WriteError("VTRSpeedTest-INT", ex.Message)
                    BSWError.WriteLog("VTRSpeedTest-INT", ex.Message)
                    VTRINT = 0
            End Select
            BSWVars.Test.Action = "DONE"
            Sniffer.StopSniffer()
            BSWError.WriteError("VTR", ex.StackTrace)
        End Try
    End Sub

End Module
