''' <summary>
''' Pings each configured target in turn and reports the results. DoPing reads up to 100 target
''' slots from the INI file, then from fill data. A "DG" target becomes the gateway found by MyDG,
''' after a NAT check by myIP, which may call MyExternalIp. RunIt runs the external ping tool, and
''' NoDot cleans the output tokens. DoPing then appends key=value lines to the shared BSWVars.RET
''' and fills report rows, and BSWPostData.PostData sends everything once after the loop.
''' BSWVars.TestRunning is set for the whole run.
''' </summary>
Module BSWPing
    ''' <summary>
    ''' Downloads a web page whose text is taken as the public address; any failure returns Nothing,
    ''' so a comparison against it simply fails to match.
    ''' </summary>
    Private Function MyExternalIp() As String
        Try
            Dim client As New System.Net.WebClient
            Return client.DownloadString("http://myip.example/pcfix/myip.php")
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    Private Function myIP() As String
        Dim sIP As String = ""
        myIP = ""
        Dim strByAddress As System.Net.IPAddress
        Dim aryLocalAddress As Net.IPAddress() = System.Net.Dns.GetHostAddresses("")
        If aryLocalAddress.Count > 0 Then
            For Each strByAddress In aryLocalAddress
                sIP = strByAddress.ToString
                If sIP.Contains(".") And sIP <> "0.0.0.0" Then

                    If sIP.StartsWith("192.") Or sIP.StartsWith("10.") Then
                        'NAT
                        myIP = "NAT"
                        Return myIP
                    ElseIf MyExternalIp() = sIP Then
                        'Bridge
                        myIP = "Bridge"
                        Return myIP
                    End If
                End If
            Next
        End If

    End Function
    Public Function MyDG() As String
        Dim adapters() As Net.NetworkInformation.NetworkInterface
        adapters = Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
        Dim gAddress As Net.NetworkInformation.GatewayIPAddressInformationCollection = Nothing
        Dim addrip As System.Net.NetworkInformation.GatewayIPAddressInformation
        Dim nic As System.Net.NetworkInformation.NetworkInterface
        Dim strReturn As String = ""
        'get right nic
        For Each nic In adapters
            gAddress = nic.GetIPProperties.GatewayAddresses
            For Each addrip In gAddress
                If addrip.Address.ToString <> "0.0.0.0" And Not addrip.Address.ToString.Contains(":") Then
                    strReturn = addrip.Address.ToString  'its the right NIC
                End If
            Next
        Next
        Return strReturn

    End Function
    ''' <summary>
    ''' Standard output is read to the end before WaitForExit, so a full output buffer cannot leave
    ''' both processes waiting. The output is returned split into lines; on any exception it is
    ''' logged and Nothing is returned, which DoPing treats as no result for that target. The cursor
    ''' is restored and BSW shown in every case.
    ''' </summary>
    Private Function RunIt(ByVal Cmd As String, ByVal Parameter As String) As String()
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Dim Proc As New Process
        Dim MyReader As String
        Try
            With Proc.StartInfo
                .FileName = Cmd
                .Arguments = Parameter
                .UseShellExecute = False
                .RedirectStandardOutput = True
                .WindowStyle = ProcessWindowStyle.Hidden
                .CreateNoWindow = True
            End With
            Proc.Start()
            MyReader = Proc.StandardOutput.ReadToEnd()
            Proc.WaitForExit()
            Application.DoEvents()
            Proc.Dispose()
            RunIt = MyReader.Split(vbCrLf)
        Catch ex As Exception
            BSWError.WriteError("RunIt", ex.Message)
            RunIt = Nothing
        End Try
        Proc = Nothing
        System.Windows.Forms.Cursor.Current = Cursors.Default
        BSW.Show()
    End Function
    ''' <summary>
    ''' Cuts at the first dot, then separately at the first comma of the original string, so a comma
    ''' cut wins when both are present. For example, "10," gives "10", "1.5" gives "1", and "1.5,"
    ''' gives "1.5"; the result is trimmed.
    ''' </summary>
    Private Function NoDot(s As String) As String
        Dim ret As String
        ret = s

        Try

            If s.Contains(".") Then
                ret = s.Substring(0, s.IndexOf("."))
            End If

            If s.Contains(",") Then
                ret = s.Substring(0, s.IndexOf(","))
            End If

        Catch ex As Exception
        End Try
        Return ret.Trim
    End Function
    Public Sub DoPing()
        ' The flag is cleared at the end of the Sub even when an exception is caught inside.
        BSWVars.TestRunning = True
        Try

            BSWError.WriteLog("Ping", "Start")

            Dim Total, r As Integer
            BSW.WebBrowser1.Visible = False

            BSW.PingTestLabel.Text = ""
            BSW.PingTestLabel.Visible = True
            BSW.VIDEOPAUSE.Visible = False
            BSW.AVGD.Visible = False
            BSW.MAXDownBar.Visible = False
            BSW.MAXUpBar.Visible = False

            BSW.httpstatus.Text = "min:? max:? avg:? j:?"

            BSW.pbar.ProgressBar.Refresh()
            ' INI keys and fill-data URLs are counted separately, so a slot defined in both counts
            ' twice. The bar starts full and drops by one per pinged target; with 3 INI and 2 URL
            ' entries it starts at 6 of 6.
            Total = 0
            For r = 1 To 100
                If BSWVars.INI.GetString("PNG", "PNG" & r.ToString, "") <> "" Then
                    Total += 1
                End If
            Next
            For r = 1 To 100
                If BSWFillData.getItemString("PNG", r, "URL", "") <> "" Then
                    Total += 1
                End If
            Next

            BSW.pbar.Maximum = Total + 1
            BSW.pbar.Value = Total + 1
            Dim REGISTERNAT As String
            Dim PINGTO As String
            Dim CNT, i As Integer
            Dim SND, REC, LOS, MAX, MIN, AVG, JIT As String
            For i = 1 To 100

                ' An INI entry PNGi takes precedence over the fill-data URL for the same slot; an
                ' empty result skips the slot without touching the progress bar.
                PINGTO = BSWVars.INI.GetString("PNG", "PNG" & i.ToString, "")
                If PINGTO = "" Then
                    PINGTO = BSWFillData.getItemString("PNG", i, "URL", "")
                End If

                If PINGTO = "" Then
                    GoTo NEXTPING
                End If

                ' The INI key here is the bare slot number, unlike PNGi above.
                REGISTERNAT = BSWVars.INI.GetString("PNG", i.ToString, "")
                If REGISTERNAT = "" Then
                    REGISTERNAT = BSWFillData.getItemString("PNG", i, "REGISTERNAT", "")
                End If
                BSWError.WriteLog("REGISTERNAT", REGISTERNAT)

                ' Falls back to 10 echoes when the slot has no COUNT.
                CNT = BSWFillData.getItemInteger("PNG", i, "COUNT", 10)

                'DG support
                If PINGTO.ToUpper = "DG" Then
                    ' A "DG" target is replaced by the MyDG gateway. Under NAT with REGISTERNAT
                    ' "NO", the target is "NOT FOR NAT" and it is skipped.
                    If myIP.ToUpper = "NAT" Then
                        If REGISTERNAT = "NO" Then
                            PINGTO = "NOT FOR NAT"
                            GoTo NEXTPING

                        Else
                            PINGTO = MyDG()
                        End If

                    Else
                        PINGTO = MyDG()
                    End If
                End If

                BSWError.WriteLog("PING TO", PINGTO)

                ' Reset for every target so values parsed for the previous target never appear in
                ' this one's report.
                JIT = "0"
                MAX = "0"
                MIN = "0"
                AVG = "0"
                SND = "0"
                REC = "0"
                LOS = "0"

                ' Total is reused here. Nothing changes it after this reset, so PNG_OUT carries 0
                ' for a target that answered; a timeout sends 1.
                Total = 0

                BSW.ActionStatus.Text = PINGTO
                BSW.PingTestLabel.Text = PINGTO & " [" & CNT.ToString & "] test"

                BSW.pbar.ProgressBar.Refresh()
                Application.DoEvents()

                '==============================================================
                BSWVars.Test.InitBandwidth()
                ' The DNS lookup time for the target is stored here; only values of zero or more
                ' are reported below.
                BSWVars.Test.DNS = CInt(BSWDns.CalculateDNS(PINGTO, False))
                '==============================================================

                Dim lines() As String
                ' Embedded quotes are stripped before the target is wrapped in quotes, so it stays
                ' a single argument.
                lines = RunIt("c:\pridenor\\bin\fping.exe", """" & PINGTO.Replace("""", "") & """ -t 10 -n " & CNT.ToString & " -i -j -w 1000")
                If Not lines Is Nothing Then
                    Dim s(), t() As String
                    Dim line As String
                    Dim summaryFound As Boolean = False
                    ' Parsing relies on fixed token positions after splitting on spaces. For a
                    ' reply token such as "jitter=3", Substring(7) drops "jitter=" and leaves "3";
                    ' the last reply line wins. "Packets: Sent = 10, Received = 10, Lost = 0 (0%
                    ' loss)," yields tokens 3, 6 and 9, which are "10,", "10," and "0", giving SND
                    ' 10, REC 10 and LOS 0.
                    For Each line In lines
                        'REC | "Reply[4]: bytes=32 time=1ms TTL=53, jitter=0"
                        If line.Contains("Reply[") Then
                            t = line.Split(" ")
                            JIT = NoDot(t(7).Substring(7))
                        End If

                        'SEND | "Packets: Sent = 10, Received = 10, Lost = 0 (0% loss),"
                        If line.Contains("Packets:") Then
                            s = line.Split(" ")
                            SND = NoDot(s(3))
                            REC = NoDot(s(6))
                            LOS = NoDot(s(9))
                        End If

                        ' | "Approximate round trip times in milli-seconds:" - "min=6ms, max=8ms, avg=6ms"
                        If line.Contains("Minimum") Then
                            s = line.Split(" ")
                            MIN = NoDot(s(2))
                            MAX = NoDot(s(6))
                            AVG = NoDot(s(10))
                            summaryFound = True
                        End If
                    Next
                    '========

                    If summaryFound Then
                        BSWError.WriteLog("Ping", PINGTO & ": min:" & MIN & ";max:" & MAX & ";avg:" & AVG & ";jit:" & JIT & ";rec:" & REC & ";snd:" & SND)
                        BSW.httpstatus.Text = "min:" & MIN & " max:" & MAX & " avg:" & AVG & " j:" & JIT
                        Application.DoEvents()
                        ' Each line is named by the INI value for a PNG_XXX_target key. A missing
                        ' key yields the default -1, giving a line starting "-1=", which PostData
                        ' drops.
                        BSWVars.RET &= BSWVars.INI.GetString("PNG", "PNG_AVG_" & PINGTO, -1) & "=" & AVG & vbCrLf
                        BSWVars.RET &= BSWVars.INI.GetString("PNG", "PNG_JIT_" & PINGTO, -1) & "=" & JIT & vbCrLf
                        BSWVars.RET &= BSWVars.INI.GetString("PNG", "PNG_MIN_" & PINGTO, -1) & "=" & MIN & vbCrLf
                        BSWVars.RET &= BSWVars.INI.GetString("PNG", "PNG_MAX_" & PINGTO, -1) & "=" & MAX & vbCrLf
                        BSWVars.RET &= BSWVars.INI.GetString("PNG", "PNG_SND_" & PINGTO, -1) & "=" & SND & vbCrLf
                        BSWVars.RET &= BSWVars.INI.GetString("PNG", "PNG_REC_" & PINGTO, -1) & "=" & REC & vbCrLf
                        BSWVars.RET &= BSWVars.INI.GetString("PNG", "PNG_OUT_" & PINGTO, -1) & "=" & Total.ToString & vbCrLf
                        BSWVars.RET &= BSWVars.INI.GetString("PNG", "PNG_LOS_" & PINGTO, -1) & "=" & LOS & vbCrLf
                        BSWFillData.fillHeader("PNG", i)
                        BSWFillData.fillRow("AVG", AVG)
                        BSWFillData.fillRow("JIT", JIT)
                        BSWFillData.fillRow("MIN", MIN)
                        BSWFillData.fillRow("MAX", MAX)
                        BSWFillData.fillRow("SND", SND)
                        BSWFillData.fillRow("REC", REC)
                        BSWFillData.fillRow("TMO", 0)
                        BSWFillData.fillRow("LOS", LOS)
                        ' myIP is evaluated again here, so its address checks and possible web
                        ' request repeat for every target.
                        If myIP.ToUpper = "NAT" Then
                            BSWFillData.fillRow("NAT", 1)
                        Else
                            BSWFillData.fillRow("NAT", 0)
                        End If
                        If BSWVars.Test.DNS >= 0 Then
                            BSWFillData.fillRow("DNS", BSWVars.Test.DNS)
                        End If
                    Else
                        BSW.httpstatus.Text = "Ping Timeout"
                        Application.DoEvents()
                        ' A timeout sends only the PNG_OUT line, set to 1, plus TMO 1.
                        BSWVars.RET &= BSWVars.INI.GetString("PNG", "PNG_OUT_" & PINGTO, -1) & "=1" & vbCrLf
                        BSWFillData.fillHeader("PNG", i)

                        If BSWVars.Test.DNS >= 0 Then
                            BSWFillData.fillRow("DNS", BSWVars.Test.DNS)
                        End If
                        BSWFillData.fillRow("TMO", 1)

                    End If

                End If

                ' Slots skipped by GoTo NEXTPING bypass this decrement.
                BSW.pbar.Value -= 1
NEXTPING:
            Next

            ' A single post covers all targets; PostData returns at once when RET is still empty.
            BSWPostData.PostData()
            BSW.PingTestLabel.Visible = False
            BSW.VIDEOPAUSE.Visible = True
            BSW.AVGD.Visible = False
            BSW.MAXDownBar.Visible = True
            BSW.MAXUpBar.Visible = True
            BSW.httpstatus.Text = ""


            BSWError.WriteLog("Ping", "END")
        Catch ex As Exception
            BSWError.WriteError("Ping", ex.Message)
        End Try
        ' Runs after both normal completion and a caught exception, so the test flag is always
        ' cleared.
        BSW.WebBrowser1.Visible = False
        BSWVars.TestRunning = False

    End Sub
End Module
