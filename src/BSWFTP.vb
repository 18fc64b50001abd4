' Times an FTP download for each configured entry from 1 to 100 and records whether it failed and
' how long it took. FtpTest starts runftp on a BackgroundWorker for one entry, pumps the UI
' message loop until the completion handler sets a flag, then writes the rows through BSWFillData.
' Entries run one after another, and the results are posted once at the end. runftp reads its
' settings either from the FTPn and PARn keys or from the per-item FTP_n_PARAM_ keys, downloads
' the file and discards the bytes. It reports failure by setting Cancel on its event args.
Imports System
Imports System.Diagnostics
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Module BSWFTP

    ''' <summary>
    ''' Test 6: runs runftp for each FTP entry in a BackgroundWorker and reports TMO, 1 when the
    ''' transfer failed, and TIM, the seconds it took.
    ''' </summary>
    Sub FtpTest()
        For i As Integer = 1 To 100
            ' An entry is skipped only when both its FTPn key and its per-item URL are empty.
            If INI.GetString("FTP", "FTP" & i.ToString, "") = "" And getItemString("FTP", i, "URL", "") = "" Then Continue For
            Dim done As Boolean = False
            Dim cancelled As Boolean = False
            Dim worker As New BackgroundWorker
            AddHandler worker.DoWork, AddressOf runftp
            ' The handler captures done and cancelled so the wait loop below can see them;
            ' Cancelled is True when runftp set e.Cancel.
            AddHandler worker.RunWorkerCompleted, Sub(s As Object, e As RunWorkerCompletedEventArgs)
                                                      cancelled = e.Cancelled
                                                      done = True
                                                  End Sub
            Dim w As Stopwatch = Stopwatch.StartNew()
            worker.RunWorkerAsync(i)
            ' DoEvents keeps the window responsive while the download runs; the wait has no limit
            ' of its own, so a stalled worker holds up the whole test.
            Do While Not done
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            Loop
            ' fillHeader must come first, because fillRow builds its keys from the section and
            ' index stored here.
            BSWFillData.fillHeader("FTP", i)
            BSWFillData.fillRow("TMO", If(cancelled, 1, 0))
            ' The time runs from just before RunWorkerAsync until the flag is seen, so it includes
            ' up to one 10 ms polling step.
            BSWFillData.fillRow("TIM", w.Elapsed.TotalSeconds)
        Next
        BSWPostData.PostData()
        TestRunning = False
    End Sub

    Sub runftp(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Try
            Dim w As New Stopwatch
            w.Start()
            ' The argument is the entry index passed to RunWorkerAsync.
            Dim idx As Integer = e.Argument
            Dim url As String = INI.GetString("FTP", "FTP" & idx.ToString, "")
            Dim par As String = INI.GetString("FTP", "PAR" & idx.ToString, "")
            ' USR, PWD, FILE and TIMEOUT are all read from the single PARn string.
            Dim user As String = GetParameter(par, "USR", "")
            Dim pass As String = GetParameter(par, "PWD", "")
            Dim rem_file As String = GetParameter(par, "FILE", "")
            Dim buffer As Integer = INI.GetInteger("FTP", "BUFFER", 12047)

            ' -1 remains when TIMEOUT is missing or not a number, because CInt throws and the
            ' catch ignores it.
            Dim ttimeout As Integer = -1
            Try
                ttimeout = CInt(GetParameter(par, "TIMEOUT", ""))
            Catch ex As Exception

            End Try
            ' An empty user switches to the per-item keys for URL, credentials, buffer and timeout
            ' (WAITTIME, default 30); rem_file keeps the value from PARn.
            If user = "" Then
                url = getItemString("FTP", idx, "URL", "")
                user = getItemString("FTP", idx, "USR", "")
                pass = getItemString("FTP", idx, "PWD", "")
                buffer = getItemInteger("FTP", idx, "BUFFER", 12047)
                ttimeout = getItemInteger("FTP", idx, "WAITTIME", 30)
            End If

            ' The bound is the top index, so the default 12047 gives a 12048-byte buffer.
            Dim buf(buffer) As Byte

            If url <> "" Then

                ' A url shorter than four characters throws here; the outer catch reports the
                ' entry as failed.
                If (url.Substring(0, 4).ToUpper <> "FTP:") Then
                    url = "ftp://" & url
                End If

                ' A malformed address throws here, and the outer catch marks the entry as failed.
                Dim u As New Uri(url)
                Try
                    ' The file name is appended after a slash, so an empty FILE requests the URL
                    ' with a trailing slash.
                    Dim req As FtpWebRequest = CType(WebRequest.Create(url & "/" & rem_file), FtpWebRequest)
                    Dim rcp As New System.Net.Cache.RequestCachePolicy(Cache.RequestCacheLevel.BypassCache)
                    req.CachePolicy = rcp
                    req.Credentials = New NetworkCredential(user, pass)
                    req.Method = WebRequestMethods.Ftp.DownloadFile
                    ' ReadWriteTimeout is in milliseconds; the configured timeout is in seconds,
                    ' and without one a read waits as long as it takes.
                    req.ReadWriteTimeout = If(ttimeout > 0, ttimeout * 1000, Threading.Timeout.Infinite)
                    ' Makes one attempt; a failure sets Cancel and the loop ends without retrying.
                    For i As Integer = 1 To (1)
                        Try
                            req.UsePassive = True
                            req.UseBinary = True
                            Dim total As Long = 0
                            Using resp As FtpWebResponse = CType(req.GetResponse(), FtpWebResponse)
                                Using s As Stream = resp.GetResponseStream()
                                    Dim c As Integer = 0
                                    ' Reading stops when Read returns 0 at end of stream, when a
                                    ' read throws, or when w.Elapsed.Seconds passes 30.
                                    Do
                                        Try

                                            c = s.Read(buf, 0, buf.Length)
                                            total += c
                                        Catch
                                            ' A failed read marks the entry as failed but still
                                            ' leaves both Using blocks normally.
                                            e.Cancel = True
                                            Exit Do
                                        End Try

                                    Loop While ((w.Elapsed.Seconds <= 30) AndAlso c <> 0)

                                    ' Errors on close are ignored; the Using block disposes the
                                    ' stream anyway.
                                    Try
                                        s.Close()
                                    Catch

                                    End Try
                                End Using
                            End Using
                            req = Nothing
                            Exit For
                        Catch ex As Exception
                            e.Cancel = True
                        End Try
                    Next

                Catch ex As Exception
                    e.Cancel = True
                End Try
            End If
            w.Stop()
            w = Nothing
        Catch ex As Exception
            ' Any other exception, including one from a URL shorter than four characters, counts
            ' as a failed transfer.
            e.Cancel = True
        End Try
    End Sub


End Module
