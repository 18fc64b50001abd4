' Runs download measurements through an external curl.exe and turns its timing output into result
' lines and report rows. DownloadFile walks DWL entries 1 to 100 one at a time. For each one it
' runs curl while pumping UI messages, then appends name=value lines to RET, fills rows and posts
' them. ThreadDownloadFile walks TDF entries and starts NumThread parallel ExcecuteCommandos
' workers for each one. The workers' results are summed into AVGSpeed, AVGTime and AVGSize through
' ProcesamientoSincronizado on the captured SynchronizationContext, and SendData then scales those
' sums and posts them. GetParameterTDF and the URLThread assignment must come before the workers
' start, because the workers read URLThread and TimeDownload from the shared fields.
Imports System.Text
Imports System.Linq
Imports System.IO
Imports System.Data

Module BSWcurl

    ''' <summary>
    ''' This is the context current on the thread that first touches the module. If that is the UI
    ''' thread, the worker results are summed there.
    ''' </summary>
    Private SyncContext As System.Threading.SynchronizationContext = System.Threading.SynchronizationContext.Current
    Private NameArchive As String = ""
    Private URLThread As String = ""
    ''' <summary>
    ''' Worker count for each TDF attempt, and also the divisor SendData uses for AVGTime and
    ''' AVGSize.
    ''' </summary>
    Private NumThread As Integer = 0
    ''' <summary>
    ''' These are sums over all workers of curl's speed_download, time_total and size_download. They
    ''' are reset before each attempt and rescaled in place by SendData.
    ''' </summary>
    Private AVGSpeed As Double = 0
    Private AVGTime As Double = 0
    Private AVGSize As Double = 0
    ''' <summary>
    ''' The wait loop aborts the workers after TimeoutTDF * 10000 ms, so the default of 120 gives
    ''' 1,200,000 ms.
    ''' </summary>
    Private TimeoutTDF As Integer = 0
    ''' <summary>
    ''' Passed to each worker's curl as -m, the maximum time for the transfer in seconds.
    ''' </summary>
    Private TimeDownload As Integer = 0
    Private Retry As Integer = 1
    ''' <summary>
    ''' Current TDF index. It is module-level and not reset in ThreadDownloadFile, so it keeps
    ''' counting across calls.
    ''' </summary>
    Private Contador As Integer = 0
    ''' <summary>
    ''' Counts the TDF entries whose results SendData wrote; ThreadDownloadFile stops once this
    ''' exceeds COUNT.
    ''' </summary>
    Private Pivote As Integer = 0

    Sub DownloadFile()

        BSW.PingTestLabel.Text = ""
        BSW.PingTestLabel.Visible = True

        Try

            Dim DWLFile As String = ""
            Dim x As Integer = 1
            Dim DWLDNS As String
            Dim timeoutdwl As Integer
            Dim FUSR As String
            Dim CMD As String

            Do
                BSW.ActionStatus.Text = "Working...."
                BSW.WebBrowser1.Visible = False
                BSW.Network.Interval = 1000
                BSW.DNST.Text = ""

                StartAverageDownload()

                Application.DoEvents()

                ' Settings are read first from the INI keys DWLn, DWLn_FILE and DWLn_TIMEOUT, with
                ' 180 seconds as the default timeout.
                DWLDNS = INI.GetString("DWL", "DWL" & x.ToString, "")

                DWLFile = INI.GetString("DWL", "DWL" & x.ToString & "_FILE", "")
                timeoutdwl = INI.GetInteger("DWL", "DWL" & x.ToString & "_TIMEOUT", 180)

                FUSR = ""

                ' With no DWLn_FILE key, URL, WAITTIME and FUSR/FPWD come from the item list. FUSR
                ' becomes "user:password@", and the URL itself becomes DWLDNS, the suffix of every
                ' result key below.
                If DWLFile = "" Then

                    DWLFile = getItemString("DWL", x, "URL", "")
                    timeoutdwl = getItemInteger("DWL", x, "WAITTIME", 180)
                    FUSR = getItemString("DWL", x, "FUSR", "")

                    If FUSR <> "" Then
                        FUSR = FUSR & ":" & getItemString("DWL", x, "FPWD", "") & "@"
                    End If

                    DWLDNS = DWLFile

                End If

                CMD = ""

                ' A timeout of 0 or less passes no -m, so curl has no limit of its own, but the
                ' timer is still started with the timeout plus 5.
                If timeoutdwl > 0 Then
                    CMD = "-m " & timeoutdwl.ToString
                End If

                BSWTimer.StartTimer(timeoutdwl + 5)

                BSW.httpstatus.Text = DWLDNS
                BSW.PingTestLabel.Text = DWLDNS

                ' An empty URL skips the run for this index, but the loop still continues to 100,
                ' so the numbering may have gaps.
                If DWLFile <> "" Then

                    If DWLFile.ToLower.Contains("http") = False And DWLFile.ToLower.Contains("ftp") = False Then
                        DWLFile = "http://" & DWLFile
                    End If

                    ' -s and -o NUL leave the -w line as curl's only output: speed in bytes per
                    ' second, then six timings and the effective URL, separated by semicolons.
                    ' Quotes in the URL become %22 so they cannot close the quoted argument.
                    Dim CMDstr As String = "-w""%{speed_download};%{time_total};%{size_download};%{time_namelookup};%{time_connect};%{time_pretransfer};%{time_starttransfer};%{url_effective}"" -s " & CMD & " -o NUL """ & (FUSR & DWLFile).Replace("""", "%22") & """"

                    ' The log masks the credentials by replacing the same %22-escaped
                    ' user:password@ text that went into the command.
                    If FUSR <> "" Then
                        WriteLog("CURL", CMDstr.Replace(FUSR.Replace("""", "%22"), "****:****@"))
                    Else
                        WriteLog("CURL", CMDstr)
                    End If

                    Dim RES As String

                    Application.DoEvents()

                    ' A negative dnstime means no DNS row is added in any of the branches below.
                    Dim dnstime As Integer = CalculateDNS(DWLFile, False)
                    Dim p As Process = New Process

                    Try
                        p.StartInfo.FileName = "c:\pridenor\bin\curl.exe"
                        p.StartInfo.Arguments = CMDstr
                        p.StartInfo.UseShellExecute = False
                        p.StartInfo.RedirectStandardOutput = True
                        p.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                        p.StartInfo.CreateNoWindow = True
                        ' The sniffer starts before curl and is stopped once curl exits, and the
                        ' counters ackdup, seqdup, tcpcount, udpcount, rst and rstack are read
                        ' only after that.
                        StartSniffer()
                        p.Start()

                        Dim myWatch As Stopwatch
                        myWatch = New Stopwatch
                        myWatch.Start()

                        ' Polling with DoEvents keeps the form updating its speed labels while
                        ' curl runs as a separate process.
                        While p.HasExited = False
                            BSW.SpeedNow.Text = CurrentDownload.ToString + "↓ Kbps"
                            Application.DoEvents()
                            BSW.Refresh()
                            Application.DoEvents()
                            BSW.AVGD.Text = CalculateAverageDownload.ToString + "~↓ Kbps"
                            Application.DoEvents()

                            ' Elapsed.Seconds is only the seconds part (0 to 59). The file is
                            ' therefore rewritten on every pass during seconds 0, 10, …, 50 of
                            ' each minute, many times within each such second, starting right
                            ' after launch.
                            If (myWatch.Elapsed.Seconds Mod 10 = 0) Then

                                Try
                                    Dim fps As New IO.StreamWriter("c:\pridenor\curl.txt", False, System.Text.Encoding.ASCII)
                                    fps.WriteLine(CurrentDownload.ToString)
                                    fps.Close()
                                    fps.Dispose()
                                    WriteStateLog()
                                    fps = Nothing
                                Catch ex As Exception

                                End Try

                            End If

                        End While

                        StopSniffer()
                        myWatch.Stop()
                        myWatch = Nothing
                        ' Output is read only after curl has exited, then WaitForExit confirms the
                        ' process has ended before the line is logged.
                        RES = p.StandardOutput.ReadToEnd
                        p.WaitForExit()
                        WriteLog("curl", RES.Replace(".", ","))

                        Dim speedup, timedl, sizedl, speed As Long
                        Dim rs() As String
                        speedup = 0

                        ' Dots become commas before splitting, so "125000.000;1.234;…" gives rs(0)
                        ' = "125000,000" and rs(1) = "1,234". The later conversions then depend on
                        ' the current culture.
                        rs = RES.Replace(".", ",").Split(";")
                        timedl = 0
                        sizedl = 0
                        speed = 0

                        ' Any conversion failure, including output too short to index, leaves the
                        ' later values at 0. speedup is in bits per second, so 125000 bytes/s
                        ' gives 1,000,000.
                        Try
                            speedup = CLng(rs(0)) * 8
                            timedl = rs(1)
                            sizedl = rs(2)
                            speed = Math.Round(sizedl / timedl, 0)
                        Catch ex As Exception

                        End Try

                        ' A speedup of 0 is reported as a timeout (TMO=1 plus the packet counters
                        ' only). Otherwise the full set is reported with TMO=0.
                        If speedup > 0 Then

                            ' Each RET line is "name=value". The name is looked up in INI section
                            ' DWL under DWL_xxx_<DWLDNS> and defaults to "-1", so unmapped results
                            ' still appear under -1.
                            RET &= INI.GetString("DWL", "DWL_SPE_" & DWLDNS, "-1") & "=" & speedup.ToString & vbCrLf
                            RET &= INI.GetString("DWL", "DWL_TIM_" & DWLDNS, "-1") & "=" & rs(1) & vbCrLf
                            RET &= INI.GetString("DWL", "DWL_SIZ_" & DWLDNS, "-1") & "=" & rs(2) & vbCrLf
                            RET &= INI.GetString("DWL", "DWL_TLO_" & DWLDNS, "-1") & "=" & rs(3) & vbCrLf
                            RET &= INI.GetString("DWL", "DWL_TCO_" & DWLDNS, "-1") & "=" & rs(4) & vbCrLf
                            RET &= INI.GetString("DWL", "DWL_TPR_" & DWLDNS, "-1") & "=" & rs(5) & vbCrLf
                            RET &= INI.GetString("DWL", "DWL_TST_" & DWLDNS, "-1") & "=" & rs(6) & vbCrLf

                            RET &= INI.GetString("DWL", "DWL_NMX_" & DWLDNS, "-1") & "=" & (Test.BandwidthDown * 1000).ToString & vbCrLf
                            RET &= INI.GetString("DWL", "DWL_NAV_" & DWLDNS, "-1") & "=" & (CalculateAverageDownload() * 1000).ToString & vbCrLf

                            ' This AVG line carries size divided by time, whereas the AVG row
                            ' below carries speedup.
                            RET &= INI.GetString("DWL", "DWL_AVG_" & DWLDNS, "-1") & "=" & speed.ToString & vbCrLf

                            RET &= INI.GetString("DWL", "DWL_SEQ_" & DWLDNS, "-1") & "=" & seqdup.ToString & vbCrLf
                            RET &= INI.GetString("DWL", "DWL_ACK_" & DWLDNS, "-1") & "=" & ackdup.ToString & vbCrLf
                            RET &= INI.GetString("DWL", "DWL_TCP_" & DWLDNS, "-1") & "=" & tcpcount.ToString & vbCrLf
                            RET &= INI.GetString("DWL", "DWL_UDP_" & DWLDNS, "-1") & "=" & udpcount.ToString & vbCrLf
                            RET &= INI.GetString("DWL", "DWL_RST_" & DWLDNS, "-1") & "=" & rst.ToString & vbCrLf
                            RET &= INI.GetString("DWL", "DWL_RSK_" & DWLDNS, "-1") & "=" & rstack.ToString & vbCrLf

                            RET &= INI.GetString("DWL", "DWL_TMO_" & DWLDNS, "-1") & "=0" & vbCrLf

                            ' The same measurements also go into rows under a DWL header for index
                            ' x.
                            fillHeader("DWL", x)
                            fillRow("TMO", 0.0)
                            fillRow("AVG", speedup)
                            fillRow("TIM", rs(1))
                            fillRow("SIZ", rs(2))
                            fillRow("TLO", rs(3))
                            fillRow("TCO", rs(4))
                            fillRow("TPR", rs(5))
                            fillRow("TST", rs(6))
                            fillRow("NMX", Test.BandwidthDown * 1000)
                            fillRow("NAV", CalculateAverageDownload() * 1000)
                            fillRow("ACK", ackdup)
                            fillRow("SEQ", seqdup)
                            fillRow("TCP", tcpcount)
                            fillRow("UDP", udpcount)
                            fillRow("RST", rst)
                            fillRow("RSK", rstack)

                            If dnstime >= 0 Then
                                fillRow("DNS", dnstime)
                            End If

                        Else

                            RET &= INI.GetString("DWL", "DWL_TMO_" & DWLDNS, "-1") & "=1" & vbCrLf

                            fillHeader("DWL", x)
                            fillRow("ACK", ackdup)
                            fillRow("SEQ", seqdup)
                            fillRow("TCP", tcpcount)
                            fillRow("UDP", udpcount)
                            fillRow("RST", rst)
                            fillRow("RSK", rstack)
                            fillRow("TMO", 1.0)

                            If dnstime >= 0 Then
                                fillRow("DNS", dnstime)
                            End If


                        End If

                        BSW.AVGD.Text = rs(0) & "~↓"

                    Catch ex As Exception

                        ' If curl cannot start or its output handling throws, the run is reported
                        ' as a timeout with the current counter values, and any failure while
                        ' reporting is ignored.
                        WriteError("curl", ex.Message)
                        StopSniffer()

                        Try

                            RET &= INI.GetString("DWL", "DWL_TMO_" & DWLDNS, "-1") & "=1" & vbCrLf

                            fillHeader("DWL", x)
                            fillRow("ACK", ackdup)
                            fillRow("SEQ", seqdup)
                            fillRow("TCP", tcpcount)
                            fillRow("UDP", udpcount)
                            fillRow("RST", rst)
                            fillRow("RSK", rstack)
                            fillRow("TMO", 1.0)

                            If dnstime >= 0 Then
                                fillRow("DNS", dnstime)
                            End If

                        Catch ex1 As Exception

                        End Try

                    End Try


                    ' Disposing, stopping the timer and PostData happen for every non-empty URL,
                    ' whether curl succeeded or failed.
                    Try
                        p.Dispose()
                    Catch ex As Exception

                    End Try
                    p = Nothing
                    StopTimer()

                    PostData()

                End If

                x = x + 1

            Loop While x <= 100

        Catch ex As Exception

            ' An exception outside the per-run handling skips all remaining indexes.
            WriteError("curl", ex.Message)

        End Try

        BSW.PingTestLabel.Text = ""
        BSW.PingTestLabel.Visible = False
        TestRunning = False
        BSW.Show()
    End Sub

    Sub ThreadDownloadFile()
        Dim x As Integer = 0
        Dim NroTDF As Integer = 1
        Dim SigueTDF As Boolean = True
        Dim myWatch As Stopwatch = New Stopwatch
        Dim Count As Integer
        ' This conversion is outside the Try, so a non-numeric COUNT throws to the caller and
        ' TestRunning stays unchanged.
        Count = Convert.ToInt32(INI.GetString("TDF", "COUNT", "0"))
        Dim URL As String = ""

        Try
            ' The loop ends when Pivote exceeds COUNT or Contador reaches 100, so with COUNT 0 it
            ' stops after the first entry written. Indexes without a URL are skipped without
            ' raising Pivote.
            While (Count >= Pivote And Contador < 100)
                Contador = Contador + 1
                URL = INI.GetString("TDF", "URL" & Contador.ToString, "")
                If URL = "" Then
                    URL = getItemString("TDF", Contador, "URL", "")
                End If


                If URL <> "" Then

                    ' Runs once when the first attempt yields speed and time. After a zero result
                    ' SigueTDF is False, and attempts repeat until one yields both or NroTDF
                    ' exceeds Retry. Each index starts with its own count of attempts.
                    NroTDF = 1
                    Do
                        AVGSpeed = 0
                        AVGTime = 0
                        AVGSize = 0
                        SigueTDF = True

                        GetParameterTDF()
                        ' The workers fetch the URL found above, the INI key before the item list.
                        URLThread = URL

                        BSW.PingTestLabel.Visible = True
                        BSW.VIDEOPAUSE.Visible = False
                        BSW.AVGD.Visible = False
                        BSW.MAXDownBar.Visible = True
                        BSW.MAXUpBar.Visible = True
                        BSW.httpstatus.Text = URLThread
                        BSW.PingTestLabel.Text = "Test BandWidthStress, Number Thread: " & NumThread.ToString

                        myWatch.Restart()

                        ' T has NumThread + 1 slots, of which only 0 to NumThread - 1 are filled.
                        Dim T(NumThread) As Threading.Thread
                        x = 0
                        While x < NumThread

                            T(x) = New Threading.Thread(AddressOf ExcecuteCommandos)
                            T(x).Name = "Thread" & x.ToString
                            T(x).Start()
                            x += 1

                        End While

                        ' The scan restarts at 0 whenever it meets a live worker, so it exits only
                        ' after a full pass finds all workers finished, or on timeout. DoEvents
                        ' here lets the workers' Send calls run on the UI thread; without it they
                        ' would wait in Send.
                        x = 0
                        While x < NumThread

                            Application.DoEvents()

                            If T(x).IsAlive Then
                                x = 0
                            Else
                                x = x + 1
                            End If

                            If myWatch.ElapsedMilliseconds > (TimeoutTDF * 10000) Then

                                ' On timeout every worker still alive is aborted, and setting x to
                                ' NumThread ends the wait loop.
                                For x1 As Integer = 0 To NumThread - 1
                                    Application.DoEvents()

                                    Try

                                        If (T(x1).IsAlive) Then
                                            T(x1).Abort()
                                        End If

                                    Catch ex As Exception
                                        WriteLog("TDF", "Error Abort Thread")
                                    End Try

                                Next

                                x = NumThread

                            End If

                        End While

                        myWatch.Stop()
                        NroTDF += 1

                        ' The attempt counts as failed if either sum is still zero, meaning no
                        ' worker added a speed or a time.
                        If AVGSpeed = 0 Or AVGTime = 0 Then
                            SigueTDF = False
                        End If

                    Loop Until (NroTDF > Retry Or SigueTDF = True)

                    ' SendData runs once per URL after the last attempt, even when every attempt
                    ' gave zeros.
                    SendData()

                End If

            End While

        Catch ex As Exception

            WriteError("TDF", "Exception: " + ex.Message)

        End Try


        BSW.Show()
        TestRunning = False
    End Sub

    ''' <summary>
    ''' Reads the item-list settings for index Contador, with defaults. A non-numeric value makes
    ''' Convert.ToInt32 throw, and ThreadDownloadFile's catch then ends its loop.
    ''' </summary>
    Private Sub GetParameterTDF()

        URLThread = getItemString("TDF", Contador, "URL", "http://downloads.example/install/")
        NumThread = Convert.ToInt32(getItemString("TDF", Contador, "NUMTHREAD", "6"))
        Retry = Convert.ToInt32(getItemString("TDF", Contador, "RETRY", "5"))
        TimeoutTDF = Convert.ToInt32(getItemString("TDF", Contador, "TIMEOUT", "120"))
        TimeDownload = Convert.ToInt32(getItemString("TDF", Contador, "TIMEDOWNLOAD", "20"))

    End Sub

    ''' <summary>
    ''' Runs on each worker thread: one curl run against URLThread limited by TimeDownload, after
    ''' which the split output is handed to ProcesamientoSincronizado.
    ''' </summary>
    Private Sub ExcecuteCommandos()
        Dim Pivote As Integer = 0

        Dim p As Process = New Process
        ' The -w text begins with ";", so the output splits into nine parts with an empty first
        ' part. Counting from the end, Length-8 is speed, Length-7 is time and Length-6 is size.
        Dim CMD As String = " -m " & TimeDownload.ToString & " -w"";%{speed_download};%{time_total};%{size_download};%{time_namelookup};%{time_connect};%{time_pretransfer};%{time_starttransfer};%{url_effective}"" -s -o NUL """ + URLThread.Replace("""", "%22") + """"

        Try
            p.StartInfo.FileName = "c:\pridenor\bin\curl.exe"
            p.StartInfo.Arguments = CMD
            p.StartInfo.UseShellExecute = False
            p.StartInfo.RedirectStandardOutput = True
            p.StartInfo.WindowStyle = ProcessWindowStyle.Normal
            p.StartInfo.CreateNoWindow = True
            p.Start()

            Dim myWatch As Stopwatch
            myWatch = New Stopwatch
            myWatch.Start()

            Dim RES As String = ""

            While p.HasExited = False

                Application.DoEvents()

                ' After 30 seconds the output is read. ReadToEnd waits until curl closes its
                ' output, so this call returns only when curl is done.
                If myWatch.ElapsedMilliseconds > 30000 Then

                    RES = p.StandardOutput.ReadToEnd

                End If

            End While

            myWatch.Stop()
            p.WaitForExit()

            ' If curl ended within 30 seconds nothing has been read yet, so the output is read
            ' here instead.
            If RES = "" Then
                RES = p.StandardOutput.ReadToEnd
            End If

            ' Send blocks this worker until the sums have been updated on the captured context.
            ' Each worker hands its own split output, so workers that end together do not mix.
            SyncContext.Send(New System.Threading.SendOrPostCallback(AddressOf ProcesamientoSincronizado), RES.Split(";"))

        Catch ex As Exception

            WriteError("curl", ex.Message)

        Finally
            ' A worker aborted on timeout ends its curl too.
            Try
                If Not p.HasExited Then p.Kill()
            Catch ex As Exception
            End Try
            p.Dispose()
        End Try

    End Sub

    Private Sub SendData()
        Try
            ' The values are rescaled in place. Speed is the total of all workers times 8 over
            ' 1048576: two workers at 1,048,576 B/s each give 16. Time is the sum over NumThread,
            ' then over 1000: 10 and 20 with two workers give 0.015. Size is the sum over
            ' NumThread over 1024.
            AVGSpeed = Math.Round((AVGSpeed * 8) / 1048576, 2)
            AVGTime = Math.Round(AVGTime / NumThread, 2) / 1000
            AVGSize = Math.Round(AVGSize / NumThread / 1024, 2)

            WriteLog("BandwidthStress:", "AVGSpeed:" & AVGSpeed.ToString & "; AVGTime:" & AVGTime.ToString & "; AVGSize:" & AVGSize.ToString & ";")

            BSW.PingTestLabel.Text = ""
            BSW.PingTestLabel.Visible = True
            BSW.WebBrowser1.Visible = False

            BSW.httpstatus.Text = "AVGSpeed:" & AVGSpeed.ToString & "; AVGTime:" & AVGTime.ToString & "; AVGSize:" & AVGSize.ToString & ";"
            Application.DoEvents()


            Dim URL As String = ""

            ' The URL is looked up in the same order as in ThreadDownloadFile, and only when one
            ' is found are results written and Pivote raised.
            URL = INI.GetString("TDF", "URL" & Contador.ToString, "")

            If (URL = "") Then
                URL = getItemString("TDF", Contador, "URL", "")
            End If

            If URL <> "" Then

                ' The integer default -1 is converted to text, and the names are looked up under
                ' TDF_xxx_<index>.
                RET &= INI.GetString("TDF", "TDF_AVGSPEED_" & Contador.ToString, -1) & "=" & AVGSpeed.ToString & vbCrLf
                RET &= INI.GetString("TDF", "TDF_AVGTIME_" & Contador.ToString, -1) & "=" & AVGTime.ToString & vbCrLf
                RET &= INI.GetString("TDF", "TDF_AVGSIZE_" & Contador.ToString, -1) & "=" & AVGSize.ToString & vbCrLf
                RET &= INI.GetString("TDF", "TDF_NUMTHREAD_" & Contador.ToString, -1) & "=" & NumThread.ToString & vbCrLf

                fillHeader("TDF", Contador)
                fillRow("AVGSPEED", AVGSpeed)
                fillRow("AVGTIME", AVGTime)
                fillRow("AVGSIZE", AVGSize)
                fillRow("NUMTHREAD", NumThread)
                Pivote += 1

            End If

            ' PostData is called even when no URL was found for this index.
            PostData()

            BSW.PingTestLabel.Visible = False
            BSW.VIDEOPAUSE.Visible = True
            BSW.AVGD.Visible = False
            BSW.MAXDownBar.Visible = True
            BSW.MAXUpBar.Visible = True
            BSW.httpstatus.Text = ""

            WriteLog("TDF", "END")
        Catch ex As Exception
            ' Errors are logged and not rethrown, so the UI reset above may be skipped.
            WriteLog("TDF Post Error", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the speed, time and size of one curl run, whose split output is state. The text is
    ''' not rewritten as it is in DownloadFile, so conversion uses the current culture. Output that
    ''' is too short throws and logs sp(0).
    ''' </summary>
    Private Sub ProcesamientoSincronizado(ByVal state As Object)
        Dim sp() As String = state

        Try
            AVGSpeed += sp(sp.Length - 8)
            AVGTime += sp(sp.Length - 7)
            AVGSize += sp(sp.Length - 6)
        Catch ex As Exception
            WriteLog("TDF", "Error Tamano Array: " & sp(0))
        End Try

    End Sub

End Module
