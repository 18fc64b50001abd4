''' <summary>
''' Measures how long the DNS lookup of a page's host takes by running dig.exe and reading its
''' "Query time:" line. CalculateDNS turns the page into a URI and waits for dig to exit while
''' pumping UI messages. It returns the time in milliseconds, -1 when no time could be read, or 0
''' when the outer catch runs. When save is set, it appends result lines to RET using key names from
''' the DNS section. It also logs the host and the time and shows the value on the BSW form.
''' </summary>
Module BSWDns

    Function CalculateDNS(ByVal ppage As String, Optional ByVal save As Boolean = True) As Double
        Try
            BSWError.WriteLog("CalculateDNS", ppage)
            If ppage.Substring(0, 5).ToUpper <> "HTTP:" And ppage.Substring(0, 4).ToUpper <> "FTP:" And Not ppage.ToUpper.StartsWith("HTTPS:") Then ppage = "http://" & ppage
            Dim u As New Uri(ppage)
            Dim tms As Long = -1
            Dim proc As New System.Diagnostics.Process()
            Try
                proc.StartInfo.FileName = "c:\pridenor\bin\dig.exe"
                proc.StartInfo.Arguments = u.Host
                proc.StartInfo.UseShellExecute = False
                proc.StartInfo.RedirectStandardOutput = True
                proc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                proc.StartInfo.CreateNoWindow = True
                proc.Start()
                Do While Not proc.HasExited
                    System.Windows.Forms.Application.DoEvents()
                Loop
                Dim output As String = proc.StandardOutput.ReadToEnd()
                proc.WaitForExit()
                Dim pos As Integer = output.IndexOf("Query time:")
                Dim fromQueryTime As String
                Dim queryLines As String()
                If pos > 0 Then
                    fromQueryTime = output.Substring(pos)
                    ' The text is cut at the next carriage return, so ";; Query time: 23 msec"
                    ' leaves "23" and tms becomes 23; text that won't parse leaves tms at -1.
                    queryLines = fromQueryTime.Split(vbCr)
                    Try
                        Dim txtms As String = queryLines(0).Replace("Query time:", "").Replace("msec", "").Trim
                        tms = CLng(txtms)
                    Catch ex As Exception

                    End Try


                End If
                If save Then
                    ' A measured time writes both the time line and an outcome of 1; otherwise
                    ' only the outcome line is written, with 0.
                    If tms >= 0 Then
                        RET &= INI.GetString("DNS", "DNS_TMO_" & u.Host, -1) & "=" & tms.ToString & vbCrLf
                        RET &= INI.GetString("DNS", "DNS_OUT_" & u.Host, -1) & "=1" & vbCrLf
                    Else
                        RET &= INI.GetString("DNS", "DNS_OUT_" & u.Host, -1) & "=0" & vbCrLf
                    End If
                End If
                WriteLog("Dig: " & u.Host, tms.ToString)
                ' The label shows the time followed by "~↓", and shows -1 when no time was read.
                BSW.AVGD.Text = tms.ToString & "~↓"
            Catch ex As Exception
                WriteError("dig", ex.Message)
            End Try
            ' Dispose runs even when dig failed, and its errors are ignored.
            Try
                proc.Dispose()
            Catch ex As Exception

            End Try
            proc = Nothing
            CalculateDNS = tms
        Catch ex As Exception
            WriteError("CalculateDNS", ex.Message)
            Return 0
        End Try
        ' This is reached only when nothing escapes to the outer catch, whose Return 0 skips it;
        ' the function returns the value assigned to CalculateDNS.
        BSW.Show()
    End Function

End Module
