''' <summary>
''' Runs a series of video playback measurements in the form's web browser, one per numbered YOU
''' entry. InitVideo advances the shared VideoCounter, reads that entry, opens a player page on
''' BSWVars.ServerSEC and starts the timers and sniffer. ProcessVideo is then polled to read the
''' player's state and byte counts from elements of that page. A fully loaded video or a timeout
''' hands off to VideoDone or VideoTimeOut, which append results to BSWVars.RET and the fill data,
''' stop the timers and sniffer, and call InitVideo for the next entry. The run ends when
''' VideoCounter reaches 100 or when an error resets it.
''' </summary>
Module BSWYouTube

    ''' <summary>
    ''' Returns a boxed Boolean that is True only when the OS major version number is 5; InitVideo
    ''' uses it to turn HTML5 off.
    ''' </summary>
    Function isWindowsXP()

        Dim OSmajorV As String = System.Environment.OSVersion.Version.Major.ToString
        Dim resp = Nothing

        If OSmajorV = "5" Then
            resp = True
        Else
            resp = False
        End If

        Return resp

    End Function

    ''' <summary>
    ''' Returns a boxed Boolean; InitVideo uses it to force HTML5 on, but only when isWindowsXP is
    ''' False.
    ''' </summary>
    Function isWin64()

        Dim platform As String
        Dim resp = Nothing

        ' A 64-bit system, or any platform name other than "Win32NT", makes this return True.
        platform = My.Computer.Info.OSPlatform
        If platform = "Win32NT" And Not Environment.Is64BitOperatingSystem Then
            resp = False
        Else
            resp = True
        End If

        Return resp

    End Function

    ''' <summary>
    ''' Untyped and module-level, so the count survives between runs. It is reset at 100 and
    ''' when a start fails.
    ''' </summary>
    Private VideoCounter = 0

    ''' <summary>
    ''' Starts the next entry or ends the run. Each call advances VideoCounter by one. An entry with
    ''' no link, in either the INI or the fill data, makes it call itself to skip ahead. For
    ''' example, with YOU1 and YOU2 set and nothing after them, the call that follows YOU2 recurses
    ''' through 3 up to 100 and stops there.
    ''' </summary>
    Public Sub InitVideo()
        Try
            Dim WebLink As String
            Dim AuxHTML5 As String
            Dim strQuality As String
            Dim strHTML5 As String
            Dim intTimeout As Integer


            BSW.WebBrowser1.Dock = DockStyle.None

            VideoCounter = VideoCounter + 1

            BSW.VideoData.Visible = True
            BSW.VideoData.Text = ""

            ' Settings come from the INI keys YOU<n>, YOU<n>_QUALITY, YOU<n>_HTML5 and
            ' YOU<n>_TIMEOUT, with a timeout of 30 by default.
            WebLink = BSWVars.INI.GetString("YOU", "YOU" & VideoCounter.ToString(), "")
            strQuality = BSWVars.INI.GetString("YOU", "YOU" & VideoCounter.ToString() & "_QUALITY", "default")
            strHTML5 = BSWVars.INI.GetString("YOU", "YOU" & VideoCounter.ToString() & "_HTML5", "false").ToLower()
            intTimeout = BSWVars.INI.GetInteger("YOU", "YOU" & VideoCounter.ToString() & "_TIMEOUT", 30)

            ' Only when the INI has no link for this number are all four values taken from the
            ' fill data instead, with PLAYTIME as the timeout. The INI values read above are then
            ' replaced.
            If WebLink = "" Then
                WebLink = BSWFillData.getItemString("YOU", VideoCounter, "ID", "")
                strQuality = BSWFillData.getItemString("YOU", VideoCounter, "QUALITY", "default")
                strHTML5 = BSWFillData.getItemString("YOU", VideoCounter, "HTML5", "")
                intTimeout = BSWFillData.getItemInteger("YOU", VideoCounter, "PLAYTIME", 30)
            End If

            ' This check comes after the reads, so entry 100 is never played. The counter resets
            ' to 0, TestRunning goes False and the quality label is hidden.
            If VideoCounter >= 100 Then
                VideoCounter = 0
                BSWVars.TestRunning = False
                BSW.VideoData.Visible = False
                BSW.VideoData.Text = ""
                Exit Sub
            End If

            AuxHTML5 = strHTML5

            ' XP forces HTML5 off and a 64-bit or non-Win32NT system forces it on. strHTML5 is a
            ' String, so these cases put "False" or "True" in the URL, while a configured value is
            ' lower-cased.
            If isWindowsXP() Then
                strHTML5 = False
            Else
                If isWin64() Then
                    strHTML5 = True
                Else
                    strHTML5 = AuxHTML5
                End If
            End If

            If WebLink <> "" Then

                BSWVars.Test.VideoHash = WebLink

                ' Drops a two-character suffix that starts with a dot, e.g. "abc.1" becomes "abc".
                ' A one-character link throws here, and the Catch then ends the run and logs it.
                If BSWVars.Test.VideoHash.Substring(BSWVars.Test.VideoHash.Length - 2, 1) = "." Then
                    BSWVars.Test.VideoHash = BSWVars.Test.VideoHash.Substring(0, BSWVars.Test.VideoHash.Length - 2)
                End If


                BSW.VideoData.Text = strQuality
                BSWVars.Test.DNS = BSWDns.CalculateDNS("http://www.youtube.com", True)
                ' The path carries the hash, the quality and the HTML5 flag. For example, hash
                ' abc, quality hd720 and a 64-bit system give the segments abc, hd720 and True
                ' after ServerSEC.
                Dim strFullURL As String = BSWVars.ServerSEC + "/web/youtube/" + BSWVars.Test.VideoHash + "/" + strQuality + "/" + strHTML5

                BSWError.WriteLog("YouTube", strFullURL)
                BSW.WebBrowser1.Navigate(strFullURL)


                BSW.WebBrowser1.Visible = True
                BSW.WebBrowser1.Left = -5
                BSW.WebBrowser1.Top = -5
                BSW.WebBrowser1.Width = 670
                BSW.WebBrowser1.Height = 440


                ' The timeout starts here; ProcessVideo checks BSWTimer.TimeOut to choose between
                ' VideoTimeOut and VideoDone.
                BSWTimer.StartTimer(intTimeout)
                BSW.AVGD.Text = "0~↓"
                BSW.AVGD.Visible = True


                BSWVars.Test.VideoDropCounter = -1

                ' These are per-video counters for the playback score. playing starts at 1, so
                ' playing / (playing + buffering) never divides by zero, and a video with no
                ' buffering polls scores 100.
                loading = 0
                playing = 1
                buffering = 0
                BSWVars.TimeOutDescription = ""
                BSW.httpstatus.Text = "Status: 0"

                Call BSWVars.Test.InitBandwidth()

                BSWVars.Test.VideoDropCounter = 0

                BSWTools.StartAverageDownload()

                BSW.YouTubeTimer2.Start()
                Call Sniffer.StartSniffer()

            Else
                InitVideo()
            End If
        Catch ex As Exception
            ' On any failure the timers and sniffer stop and the run is marked not running.
            ' VideoCounter starts over, so the next run begins again at YOU1.
            BSWError.WriteError("YouTube", ex.Message)
            VideoCounter = 0
            BSW.YouTubeTimer2.Stop()
            BSWTimer.StopTimer()
            BSWVars.SWTimer.Stop()
            BSWVars.TestRunning = False
            StopSniffer()
        End Try
    End Sub

    ''' <summary>
    ''' Handles one poll of the playing video. It reads the average download rate, then the
    ''' playerState, videoCurrentTime, bytesTotal and bytesLoaded elements of the player page,
    ''' updates the counters and writes a status line. Any failure is swallowed and simply ends the
    ''' poll early; this includes a missing element or non-numeric text assigned to the Long fields.
    ''' The timeout check below still runs.
    ''' </summary>
    Public Sub ProcessVideo()
        Dim totaltime As Long = 0
        Dim loadtime As Long = 0
        Dim streamlog As String
        streamlog = ""
        Try

            BSWVars.Test.BandwidthDownAverage = BSWTools.CalculateAverageDownload 'guarda en
            BSW.AVGD.Text = BSWVars.Test.BandwidthDownAverage.ToString & "~↓"

            Dim str = BSW.WebBrowser1.Document.Body.InnerHtml.ToString
            Dim playerStatus = ""
            Dim stateText = ""
            playerStatus = BSW.WebBrowser1.Document.GetElementById("playerState").OuterText


            ' The codes follow the YouTube player states. Unstarted polls add to loading and
            ' playing polls add to playing. Buffering (3) adds to both buffering and
            ' VideoDropCounter but is shown as paused. Other codes only set the text.
            Select Case playerStatus
                Case "-1"
                    stateText = "unstarted"
                    loading = loading + 1
                Case "0"
                    stateText = "ended"
                Case "1"
                    stateText = "playing"
                    playing = playing + 1
                Case "2"
                    stateText = "paused"
                Case "3"
                    stateText = "buffering"
                    stateText = "paused"
                    BSWVars.Test.VideoDropCounter = BSWVars.Test.VideoDropCounter + 1
                    buffering = buffering + 1
                Case "5"
                    stateText = "video cued"
                Case Else
                    stateText = "unstarted"
            End Select

            Dim timeStr = BSW.WebBrowser1.Document.GetElementById("videoCurrentTime").OuterText
            ' While the reported position is 0, VideoDropCounter is cleared, but the buffering
            ' count, and with it the score, is not.
            If timeStr = "0" Then
                BSWVars.Test.VideoDropCounter = 0
            End If
            Dim durationStr = BSW.WebBrowser1.Document.GetElementById("videoDuration").OuterText
            totaltime = BSW.WebBrowser1.Document.GetElementById("bytesTotal").OuterText
            loadtime = BSW.WebBrowser1.Document.GetElementById("bytesLoaded").OuterText
            ' mos is the rounded share of playing polls: playing 9 and buffering 3 give 9 / 12 *
            ' 100 = 75.
            streamlog = "YOU" & VideoCounter.ToString & " status:" & stateText & " buffering:" & buffering.ToString & " drops:" & BSWVars.Test.VideoDropCounter.ToString & " mos:" & (System.Math.Round((playing / (playing + buffering)) * 100, 0)).ToString
            ' A video counts as done only when at least 1000 bytes are expected and all of them
            ' have loaded, e.g. 52000 of 52000. Smaller totals never end the video this way and
            ' have to wait for the timeout.
            If (totaltime >= 1000) And (loadtime = totaltime) Then
                Call VideoDone()
            End If
            BSW.VIDEOPAUSE.Text = streamlog

        Catch ex As Exception

        End Try

        ' On timeout, loadtime is 0 either when nothing loaded or when the poll failed before
        ' reading bytesLoaded. Both cases count as a timed-out video, while any loaded bytes
        ' report it as done.
        If BSWTimer.TimeOut Then
            BSWError.WriteLog("YouTube", streamlog)
            If loadtime = 0 Then
                BSWError.WriteLog("Youtube Bytes Loaded", loadtime.ToString)
                Call VideoTimeOut()
            Else
                Call VideoDone()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Records a timed-out entry. Result names are found indirectly, through the link stored at
    ''' YOU&lt;n&gt;: YOU3=abc and YOU_OUT_abc=X3 append X3=1, and the default -1 is used when no
    ''' such key exists. Pause and experience are written as 0.
    ''' </summary>
    Private Sub VideoTimeOut()
        BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("YOU", "YOU_OUT_" & BSWVars.INI.GetString("YOU", "YOU" & VideoCounter.ToString, ""), -1) & "=1" & vbCrLf
        BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("YOU", "YOU_PAU_" & BSWVars.INI.GetString("YOU", "YOU" & VideoCounter.ToString, ""), -1) & "=0" & vbCrLf
        BSWVars.RET = BSWVars.RET & BSWVars.INI.GetString("YOU", "YOU_EXP_" & BSWVars.INI.GetString("YOU", "YOU" & VideoCounter.ToString, ""), -1) & "=0" & vbCrLf

        ' The fill data gets TMO 1, EXP 0 and the sniffer counters. DNS is added only when
        ' CalculateDNS gave a non-negative value.
        BSWFillData.fillHeader("YOU", VideoCounter)
        BSWFillData.fillRow("TMO", 1)
        BSWFillData.fillRow("EXP", 0)

        BSWFillData.fillRow("ACK", Sniffer.ackdup)
        BSWFillData.fillRow("SEQ", Sniffer.seqdup)
        BSWFillData.fillRow("TCP", Sniffer.tcpcount)
        BSWFillData.fillRow("UDP", Sniffer.udpcount)
        BSWFillData.fillRow("RST", Sniffer.rst)
        BSWFillData.fillRow("RSK", Sniffer.rstack)
        BSWFillData.fillRow("PLY", 1)
        If BSWVars.Test.DNS >= 0 Then BSWFillData.fillRow("DNS", BSWVars.Test.DNS)

        ' Everything for this entry stops before InitVideo, which starts BSWTimer, the poll timer
        ' and the sniffer again for the next one.
        BSWTimer.StopTimer()
        BSWVars.SWTimer.Stop()
        BSW.YouTubeTimer2.Stop()
        Sniffer.StopSniffer()

        ' Leaves the player page for a fixed page before the next entry loads.
        BSW.WebBrowser1.Navigate("www.google.cl")
        BSW.VideoData.Visible = False
        BSW.WebBrowser1.Visible = False
        BSWVars.CapturedImage = Nothing
        BSW.VideoNameTxt.Visible = False
        InitVideo()

    End Sub

    Private dns As Integer
    ''' <summary>
    ''' These count polls per state for the current video; InitVideo resets them, and ProcessVideo
    ''' and VideoDone turn them into the percentage score.
    ''' </summary>
    Private loading As Integer
    Private playing As Integer
    Private buffering As Integer

    ''' <summary>
    ''' Records a completed entry, stopping the timeout, stopwatch and poll timer first. It then
    ''' calls InitVideo for the next entry whether or not the recording failed.
    ''' </summary>
    Private Sub VideoDone()

        BSWTimer.StopTimer()
        BSWVars.SWTimer.Stop()
        BSW.YouTubeTimer2.Stop()

        Dim CSNMP As BSWCSNMP
        Try
            BSW.WebBrowser1.Visible = False
            BSWVars.CapturedImage = Nothing
            BSW.VideoNameTxt.Visible = False

            ' When no average was measured, the peak BandwidthDown is reported as the average.
            If BSWVars.Test.BandwidthDownAverage = 0 Then BSWVars.Test.BandwidthDownAverage = BSWVars.Test.BandwidthDown

            CSNMP = New BSWCSNMP


            CSNMP.URL = BSWVars.Test.VideoHash
            CSNMP.HTMLSize = -1
            CSNMP.DNS = BSWVars.Test.DNS
            CSNMP.TimeToLoadPage = -1
            CSNMP.Status = "Completed"
            CSNMP.TimeOut = 0
            CSNMP.Description = BSWVars.Test.VideoHash
            CSNMP.MaxDown = BSWVars.Test.BandwidthDown
            CSNMP.MaxUp = BSWVars.Test.BandwidthUp
            CSNMP.AvgDown = BSWVars.Test.BandwidthDownAverage

            ' Rates are written times 1000, so an average of 1.5 becomes 1500. Names come from the
            ' YOU_<kind>_<link> keys, as in VideoTimeOut.
            BSWVars.RET = BSWVars.RET & _
                        BSWVars.INI.GetString("YOU", "YOU_AVG_" & BSWVars.INI.GetString("YOU", "YOU" & _
                        VideoCounter.ToString, ""), -1) & _
                        "=" & _
                        (BSWVars.Test.BandwidthDownAverage * 1000).ToString & vbCrLf
            BSWVars.RET = BSWVars.RET & _
                        BSWVars.INI.GetString("YOU", "YOU_MAX_" & BSWVars.INI.GetString("YOU", "YOU" & _
                        VideoCounter.ToString, ""), -1) & _
                        "=" & _
                        (BSWVars.Test.BandwidthDown * 1000).ToString & vbCrLf
            ' PAU and EXP both get the same rounded playing share. Math.Round rounds halves to
            ' even, so 12.5 gives 12.
            BSWVars.RET = BSWVars.RET & _
                        BSWVars.INI.GetString("YOU", "YOU_PAU_" & BSWVars.INI.GetString("YOU", "YOU" & _
                        VideoCounter.ToString, ""), -1) & "=" & _
                        (System.Math.Round((playing / (playing + buffering)) * 100, 0)).ToString & vbCrLf
            BSWVars.RET = BSWVars.RET & _
                        BSWVars.INI.GetString("YOU", "YOU_EXP_" & BSWVars.INI.GetString("YOU", "YOU" & _
                        VideoCounter.ToString, ""), -1) & "=" & _
                        (System.Math.Round((playing / (playing + buffering)) * 100, 0)).ToString & vbCrLf
            ' OUT is 0 here, against 1 in VideoTimeOut.
            BSWVars.RET = BSWVars.RET & _
                        BSWVars.INI.GetString("YOU", "YOU_OUT_" & BSWVars.INI.GetString("YOU", "YOU" & _
                        VideoCounter.ToString, ""), -1) & "=0" & vbCrLf
            BSWVars.RET = BSWVars.RET & _
                        BSWVars.INI.GetString("YOU", "YOU_ACK_" & BSWVars.INI.GetString("YOU", "YOU" & _
                        VideoCounter.ToString, ""), -1) & "=" & _
                        Sniffer.ackdup.ToString & vbCrLf
            BSWVars.RET = BSWVars.RET & _
                        BSWVars.INI.GetString("YOU", "YOU_SEQ_" & BSWVars.INI.GetString("YOU", "YOU" & _
                        VideoCounter.ToString, ""), -1) & "=" & _
                        Sniffer.seqdup.ToString & vbCrLf
            BSWVars.RET = BSWVars.RET & _
                        BSWVars.INI.GetString("YOU", "YOU_TCP_" & BSWVars.INI.GetString("YOU", "YOU" & _
                        VideoCounter.ToString, ""), -1) & "=" & _
                        Sniffer.tcpcount.ToString & vbCrLf
            BSWVars.RET = BSWVars.RET & _
                        BSWVars.INI.GetString("YOU", "YOU_UDP_" & BSWVars.INI.GetString("YOU", "YOU" & _
                        VideoCounter.ToString, ""), -1) & "=" & _
                        Sniffer.udpcount.ToString & vbCrLf
            BSWVars.RET = BSWVars.RET & _
                        BSWVars.INI.GetString("YOU", "YOU_RST_" & BSWVars.INI.GetString("YOU", "YOU" & _
                        VideoCounter.ToString, ""), -1) & "=" & _
                        Sniffer.rst.ToString & vbCrLf
            BSWVars.RET = BSWVars.RET & _
                        BSWVars.INI.GetString("YOU", "YOU_RSK_" & BSWVars.INI.GetString("YOU", "YOU" & _
                        VideoCounter.ToString, ""), -1) & "=" & _
                        Sniffer.rstack.ToString & vbCrLf

            ' The fill data mirrors RET, with TMO 0 and the measured EXP, AVG and MAX.
            BSWFillData.fillHeader("YOU", VideoCounter)
            BSWFillData.fillRow("TMO", 0)
            BSWFillData.fillRow("EXP", System.Math.Round((playing / (playing + buffering)) * 100, 0))

            BSWFillData.fillRow("AVG", (BSWVars.Test.BandwidthDownAverage * 1000))
            BSWFillData.fillRow("MAX", (BSWVars.Test.BandwidthDown * 1000))
            BSWFillData.fillRow("ACK", Sniffer.ackdup)
            BSWFillData.fillRow("SEQ", Sniffer.seqdup)
            BSWFillData.fillRow("TCP", Sniffer.tcpcount)
            BSWFillData.fillRow("UDP", Sniffer.udpcount)
            BSWFillData.fillRow("RST", Sniffer.rst)
            BSWFillData.fillRow("RSK", Sniffer.rstack)
            BSWFillData.fillRow("PLY", 1)
            If BSWVars.Test.DNS >= 0 Then BSWFillData.fillRow("DNS", BSWVars.Test.DNS)
            BSWError.WriteLog("Youtube", "Youtube DONE")
            BSW.WebBrowser1.Navigate("www.google.cl")
            StopSniffer()
        Catch ex As Exception
            ' On failure only the stack trace is logged; the browser still leaves the page and the
            ' sniffer still stops.
            BSWError.WriteError("YouTube", ex.StackTrace)
            BSW.WebBrowser1.Navigate("www.google.cl")
            StopSniffer()
        End Try

        ' This line is reached on both paths, so the run moves on to the next entry even after an
        ' error here.
        Call InitVideo()

    End Sub

End Module
