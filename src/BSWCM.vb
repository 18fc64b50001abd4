' Reads signal statistics from a cable modem's built-in web pages and hands them on as one record.
' ReadDataCM loads pages into the module's single WebBrowser through NavigateWeb and picks a
' vendor from the page text. It then fetches that vendor's status page, flattens its HTML to one
' cell per line, and pulls values out with Find at fixed line offsets from label lines. Convert
' scales each value before it is copied into a BSWCSNMP object and passed to its Write. Because
' the browser and vendor field are shared, calls run one after another on the thread that owns the
' browser.
Imports System
Imports System.Math
Imports System.Threading
Imports System.Net.Sockets
Imports Microsoft.VisualBasic
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing

Module BSWCM
    ''' <summary>
    ''' Reused for every page, so each NavigateWeb replaces the document loaded by the previous one.
    ''' </summary>
    Private w As New WebBrowser
    ''' <summary>
    ''' Set by ReadDataCM to CISCO, MOTOROLA, ARRIS, SA or empty, and selects which extraction block
    ''' runs.
    ''' </summary>
    Private CMVendor As String = ""
    Private CMType As String = ""

    ''' <summary>
    ''' Returns the line idx positions after the first line containing ff, or an empty string if ff
    ''' is never found. With a non-empty head, ff is searched only from the line after the first
    ''' line containing head; with an empty head every line is checked. For example, lines
    ''' {"Downstream 1", "a", "b", "-3.2 dBmV"} with ff "Downstream 1" and idx 3 give "-3.2 dBmV".
    ''' An offset past the last line throws to the caller.
    ''' </summary>
    Private Function Find(ByRef data As String(), ByVal head As String, ByVal ff As String, ByVal idx As Integer) As String
        Dim res As String = ""
        Dim headPos As Integer = -1

        For i As Integer = 0 To data.Length - 1
            Dim k As String = data(i).Replace(vbLf, "")
            If head <> "" And headPos = -1 Then
                headPos = k.IndexOf(head)
            Else
                Dim pos As Integer = k.IndexOf(ff)
                If pos <> -1 Then
                    res = data(i + idx)
                    Exit For
                End If
            End If
        Next
        Return res
    End Function
    ''' <summary>
    ''' Returns the loaded page's HTML, or an empty string if navigation throws.
    ''' Application.DoEvents keeps the message loop running so the browser can make progress while
    ''' this loop waits on ReadyState.
    ''' </summary>
    Private Function NavigateWeb(ByVal http As String) As String
        Dim res As String = ""
        Dim sw As New Stopwatch
        sw.Start()
        Try
            w.Navigate(http)
            While w.IsBusy Or Not w.ReadyState = Windows.Forms.WebBrowserReadyState.Complete
                Application.DoEvents()
                ' The wait ends once the stopwatch's Seconds component exceeds 15, and whatever
                ' text is loaded by then is returned.
                If sw.Elapsed.Seconds > 15 Then Exit While
            End While
            res = w.DocumentText
        Catch ex As Exception
        End Try
        sw = Nothing
        Return res
    End Function

    ''' <summary>
    ''' Commas are dropped as thousands separators and the dot becomes a comma for a culture that
    ''' parses commas as decimals, so "38.5" becomes "38,5", then 38.5 × 1000 gives "38500".
    ''' Unparseable input, including an empty string, yields "0".
    ''' </summary>
    Private Function Convert(ByVal v As String) As String
        v = v.Replace(",", "")
        v = v.Replace(".", ",")
        Dim dd As Double = 0
        Try
            dd = CType(v, Double) * 1000
        Catch ex As Exception
        End Try
        Return dd.ToString
    End Function

    ''' <summary>
    ''' Any exception, including one from Find, is logged under CM and no record is written; an
    ''' unrecognised modem also returns before writing.
    ''' </summary>
    Public Sub ReadDataCM()
        Try
            CMVendor = ""
            WriteLog("CM", "Read CM")
            Dim s As String = ""
            Dim http As String = "http://192.168.100.1/system.asp"
            s = NavigateWeb(http)
            If s.Contains("Scientific-Atlanta Cable Modem") Then
                CMVendor = "CISCO"
            Else
                s = ""
                w.Invalidate()
                http = "http://192.168.100.1/"
                s = NavigateWeb(http)
            End If
            ' Later matches overwrite earlier ones, so a page mentioning MOTOROLA and ARRIS is
            ' treated as ARRIS, and WEBSTAR wins over both. CISCO has no extraction block below,
            ' so such a modem is written with every value as 0.
            If s.ToUpper.Contains("MOTOROLA") Then CMVendor = "MOTOROLA"
            If s.ToUpper.Contains("ARRIS") Then CMVendor = "ARRIS"
            If s.ToUpper.Contains("WEBSTAR") Then CMVendor = "SA"
            If CMVendor = "SA" Then s = NavigateWeb(http + "signal.asp")
            If CMVendor = "" Then Exit Sub
            WriteLog("CM", CMVendor)
            Dim bTest1 As Boolean = False

            ' *****************************************************************************************************************
            ' ARRIS
            ' *****************************************************************************************************************
            If CMVendor = "ARRIS" Then
                ' status_cgi is kept when it has a Downstream 1 label; otherwise phy.htm replaces
                ' it, and the TM402 markers below decide whether anything is read.
                s = NavigateWeb(http + "cgi-bin/status_cgi")
                If s.Contains("Downstream 1") Then bTest1 = True Else s = NavigateWeb(http + "phy.htm")
            End If

            ' *****************************************************************************************************************
            ' MOTOROLA
            ' *****************************************************************************************************************
            If CMVendor = "MOTOROLA" Then
                s = NavigateWeb(http + "RgSignal.asp")
                If s.Contains("snapshot") Then
                Else
                    s = NavigateWeb(http + "phy.htm")
                End If
            End If

            ' Each tag becomes a line break so every table cell lands on its own line, which is
            ' what Find's offsets count. For example, "<td>Downstream 1</td><td>-3.2 dBmV</td>"
            ' leaves the two cell texts separated by empty lines that the collapse below removes.
            ' A "<" with no later ">" stops the loop, and the rest stays as is.
            While s.Contains("<")
                Dim P1 As Integer = s.IndexOf("<")
                Dim P2 As Integer = s.IndexOf(">", P1) + 1
                If P2 = 0 Then Exit While
                s = s.Substring(0, P1) & vbNewLine & s.Substring(P2)
            End While

            ' &nbsp; is replaced only after the first collapse, so cells holding just &nbsp; turn
            ' into blank lines again. The collapse therefore runs a second time below.
            s = s.Replace(" " & vbNewLine, vbNewLine)
            While s.Contains(vbNewLine & vbNewLine) : s = s.Replace(vbNewLine & vbNewLine, vbNewLine) : End While
            s = s.Replace("&nbsp;", " ")
            While s.Contains("  ") : s = s.Replace("  ", " ") : End While
            s = s.Replace(vbNewLine + " ", vbNewLine)
            s = s.Replace(" " + vbNewLine, vbNewLine)
            While s.Contains(vbNewLine + vbNewLine) : s = s.Replace(vbNewLine + vbNewLine, vbNewLine) : End While
            ' Removing every LF leaves CR as the only line-break character before the split.
            s = s.Replace(vbLf, "")
            Dim data() As String = s.Split(vbCrLf)

            ' d1 to d8 hold channel power and d9 to d16 channel SNR, in channel order; cerr and
            ' unerr hold per-channel corrected and uncorrected error counts. Any slot left empty
            ' is written as 0 by Convert.
            Dim d1 As String = ""
            Dim d2 As String = ""
            Dim d3 As String = ""
            Dim d4 As String = ""
            Dim d5 As String = ""
            Dim d6 As String = ""
            Dim d7 As String = ""
            Dim d8 As String = ""
            Dim d9 As String = ""
            Dim d10 As String = ""
            Dim d11 As String = ""
            Dim d12 As String = ""
            Dim d13 As String = ""
            Dim d14 As String = ""
            Dim d15 As String = ""
            Dim d16 As String = ""
            Dim u1 As String = ""
            Dim u2 As String = ""
            Dim u3 As String = ""
            Dim u4 As String = ""
            Dim cerr1 As String = ""
            Dim cerr2 As String = ""
            Dim cerr3 As String = ""
            Dim cerr4 As String = ""
            Dim cerr5 As String = ""
            Dim cerr6 As String = ""
            Dim cerr7 As String = ""
            Dim cerr8 As String = ""
            Dim unerr1 As String = ""
            Dim unerr2 As String = ""
            Dim unerr3 As String = ""
            Dim unerr4 As String = ""
            Dim unerr5 As String = ""
            Dim unerr6 As String = ""
            Dim unerr7 As String = ""
            Dim unerr8 As String = ""


            ' *****************************************************************************************************************
            ' ARRIS
            ' *****************************************************************************************************************

            If CMVendor = "ARRIS" Then


                ' *****************************************************************************************************************
                ' Arris TYPE=TC4220
                ' *****************************************************************************************************************

                If s.Contains("Downstream 1") Then
                    ' In this layout each channel's values sit at fixed offsets below its label
                    ' line: power 3, SNR 4, corrected errors 7 and uncorrected errors 8.
                    d1 = Find(data, "", "Downstream 1", 3).Replace(" dBmV", "")
                    d2 = Find(data, "", "Downstream 2", 3).Replace(" dBmV", "")
                    d3 = Find(data, "", "Downstream 3", 3).Replace(" dBmV", "")
                    d4 = Find(data, "", "Downstream 4", 3).Replace(" dBmV", "")
                    d5 = Find(data, "", "Downstream 5", 3).Replace(" dBmV", "")
                    d6 = Find(data, "", "Downstream 6", 3).Replace(" dBmV", "")
                    d7 = Find(data, "", "Downstream 7", 3).Replace(" dBmV", "")
                    d8 = Find(data, "", "Downstream 8", 3).Replace(" dBmV", "")

                    d9 = Find(data, "", "Downstream 1", 4).Replace(" dB", "")
                    d10 = Find(data, "", "Downstream 2", 4).Replace(" dB", "")
                    d11 = Find(data, "", "Downstream 3", 4).Replace(" dB", "")
                    d12 = Find(data, "", "Downstream 4", 4).Replace(" dB", "")
                    d13 = Find(data, "", "Downstream 5", 4).Replace(" dB", "")
                    d14 = Find(data, "", "Downstream 6", 4).Replace(" dB", "")
                    d15 = Find(data, "", "Downstream 7", 4).Replace(" dB", "")
                    d16 = Find(data, "", "Downstream 8", 4).Replace(" dB", "")

                    u1 = Find(data, "", "Upstream 1", 3).Replace(" dBmV", "")
                    u2 = Find(data, "", "Upstream 2", 3).Replace(" dBmV", "")
                    u3 = Find(data, "", "Upstream 3", 3).Replace(" dBmV", "")
                    u4 = Find(data, "", "Upstream 4", 3).Replace(" dBmV", "")

                    cerr1 = Find(data, "", "Downstream 1", 7)
                    cerr2 = Find(data, "", "Downstream 2", 7)
                    cerr3 = Find(data, "", "Downstream 3", 7)
                    cerr4 = Find(data, "", "Downstream 4", 7)
                    cerr5 = Find(data, "", "Downstream 5", 7)
                    cerr6 = Find(data, "", "Downstream 6", 7)
                    cerr7 = Find(data, "", "Downstream 7", 7)
                    cerr8 = Find(data, "", "Downstream 8", 7)

                    unerr1 = Find(data, "", "Downstream 1", 8)
                    unerr2 = Find(data, "", "Downstream 2", 8)
                    unerr3 = Find(data, "", "Downstream 3", 8)
                    unerr4 = Find(data, "", "Downstream 4", 8)
                    unerr5 = Find(data, "", "Downstream 5", 8)
                    unerr6 = Find(data, "", "Downstream 6", 8)
                    unerr7 = Find(data, "", "Downstream 7", 8)
                    unerr8 = Find(data, "", "Downstream 8", 8)
                End If


                ' *****************************************************************************************************************
                ' Arris TYPE=TM402
                ' *****************************************************************************************************************

                If s.Contains("Freq/Power:") And s.Contains("WAN Isolation:") Then
                    ' Power and SNR labels repeat in the Downstream and Upstream sections, so head
                    ' makes each search start after that section's heading, and only the first
                    ' channel is read. If both Arris layouts match, these overwrite d1, d9 and u1.
                    d1 = Find(data, "Downstream", "Freq/Power:", 4).Replace(" dBmV", "")
                    d9 = Find(data, "Downstream", "Signal to Noise Ratio:", 1).Replace(" dB", "")
                    u1 = Find(data, "Upstream", "Freq/Power:", 2).Replace(" dBmV", "")
                End If

            End If

            ' *****************************************************************************************************************
            ' MOTOROLA
            ' *****************************************************************************************************************
            If CMVendor = "MOTOROLA" Then
                If s.Contains("Signal To Noise Ratio") Then
                    ' Values sit on the line right after their labels, and only the first
                    ' channel's power and SNR are read.
                    d1 = Find(data, "", "Power Level", 1).Replace(" dBmV", "")
                    d9 = Find(data, "", "Signal To Noise Ratio", 1).Replace(" dB", "")
                End If
            End If

            ' *****************************************************************************************************************
            ' CISCO?
            ' *****************************************************************************************************************
            If CMVendor = "SA" Then
                If s.Contains("Signal to Noise Ratio") Then
                    ' Values here sit two lines after their labels.
                    d1 = Find(data, "", "Power Level", 2).Replace(" dBmV", "")
                    d9 = Find(data, "", "Signal to Noise Ratio", 2).Replace(" dBmV", "")
                End If
            End If


            ' *****************************************************************************************************************
            ' WRITE
            ' *****************************************************************************************************************

            Dim r As New BSWCSNMP
            ' A power of "-3.2" is stored as "-3200" through Convert's scaling.
            r.DPower1 = Convert(d1)
            r.DPower2 = Convert(d2)
            r.DPower3 = Convert(d3)
            r.DPower4 = Convert(d4)
            r.DPower5 = Convert(d5)
            r.DPower6 = Convert(d6)
            r.DPower7 = Convert(d7)
            r.DPower8 = Convert(d8)
            r.UPower1 = Convert(u1)
            r.UPower2 = Convert(u2)
            r.UPower3 = Convert(u3)
            r.UPower4 = Convert(u4)

            r.DSNR1 = Convert(d9)
            r.DSNR2 = Convert(d10)
            r.DSNR3 = Convert(d11)
            r.DSNR4 = Convert(d12)
            r.DSNR5 = Convert(d13)
            r.DSNR6 = Convert(d14)
            r.DSNR7 = Convert(d15)
            r.DSNR8 = Convert(d16)

            r.CorrectedErrors1 = Convert(cerr1)
            r.CorrectedErrors2 = Convert(cerr2)
            r.CorrectedErrors3 = Convert(cerr3)
            r.CorrectedErrors4 = Convert(cerr4)
            r.CorrectedErrors5 = Convert(cerr5)
            r.CorrectedErrors6 = Convert(cerr6)
            r.CorrectedErrors7 = Convert(cerr7)
            r.CorrectedErrors8 = Convert(cerr8)

            r.UncorrectedErrors1 = Convert(unerr1)
            r.UncorrectedErrors2 = Convert(unerr2)
            r.UncorrectedErrors3 = Convert(unerr3)
            r.UncorrectedErrors4 = Convert(unerr4)
            r.UncorrectedErrors5 = Convert(unerr5)
            r.UncorrectedErrors6 = Convert(unerr6)
            r.UncorrectedErrors7 = Convert(unerr7)
            r.UncorrectedErrors8 = Convert(unerr8)
            r.Status = "Completed"
            r.TimeOut = 0
            r.Write("SIGNAL-NOISE", 2000)
            r = Nothing
            w.Invalidate()

        Catch ex As Exception
            WriteLog("CM", ex.Message)
        End Try
    End Sub

End Module
