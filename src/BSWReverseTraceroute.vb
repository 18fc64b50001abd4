''' <summary>
''' Runs the reverse traceroute tests listed under the RTR settings and records one row of results
''' for each test. Start reads the probe limit, then calls getPivoteTest to move
''' BSWVars.Test.ActionIndex to the next entry that has a URL. getPivoteTest loads the module fields
''' URL, MaxHops and PageTR for that entry, which getData then uses to build and download the result
''' text. PostTR turns the text into rows and BSWPostData.PostData sends them. CountProbe and
''' ActionIndex, both shared with getPivoteTest, decide when the run ends.
''' </summary>
Module BSWReverseTraceroute
    Dim TotalProbe As Integer = 0, CountProbe As Integer = 0
    Dim Host As String = ""
    Dim URL As String = ""
    Dim MaxHops As String = ""
    Dim PageTR As String = ""

    Sub Start()
        ' The host is read first, so the form shows this run's host.
        Host = BSWVars.INI.GetString("MAIN", "SERVER", "")
        BeginsForms()
        BSWError.WriteLog("TracerRoute", "Inicio")
        BSWVars.Test.ActionIndex = 0
        CountProbe = 0
        ' RTR_COUNT must hold an integer, because an empty or non-numeric value makes
        ' Convert.ToInt32 throw before any test runs.
        TotalProbe = Convert.ToInt32(BSWVars.INI.GetString("RTR", "RTR_COUNT", ""))
        ' Called before the loop so the first test runs at the first entry with its settings
        ' already loaded.
        getPivoteTest()
        ' getPivoteTest ends either on a usable entry or with ActionIndex above 100, so this
        ' condition also stops the run once the probe limit is reached.
        While BSWVars.Test.ActionIndex < 100
            Dim ArrayData As String()
            Try
                BSW.PingTestLabel.Text = "Reverse Traceroute." & _
                "  Web: " & URL & " ;  MaxHops: " & MaxHops

                Application.DoEvents()

                BSWError.WriteLog("TracerRoute", "Prueba en Ejecucion Test: " & BSWVars.Test.ActionIndex.ToString & " - Host: " & Host)
                ' The response is split on semicolons into name=value fields, which PostTR reads
                ' by position.
                ArrayData = getData.Split(";"c)

                PostTR(ArrayData)
                ' CountProbe only goes up after PostTR succeeds, so a failed download or parse
                ' does not count toward RTR_COUNT.
                CountProbe += 1
                BSW.ActionStatus.Text = "POSTING"
                BSWPostData.PostData()
            Catch ex As Exception
                BSWError.WriteLog("TracerRoute", "Error parsear Data")
            End Try


            getPivoteTest()
        End While
        BSWVars.TestRunning = False
        BSWError.WriteLog("TracerRoute", "END")
        EndForms()
    End Sub

    Private Sub BeginsForms()
        BSW.PingTestLabel.BringToFront()
        BSW.WebBrowser1.Visible = False
        BSW.PingTestLabel.Visible = True

        BSW.PingTestLabel.Text = "Reverse Traceroute."

        BSW.httpstatus.Text = Host
        BSW.ActionStatus.Text = "BEGINS TRACEROUTE"

        Application.DoEvents()
    End Sub

    Private Sub EndForms()

        BSW.WebBrowser1.Visible = True
        BSW.PingTestLabel.Visible = False

        BSW.PingTestLabel.Text = ""

        BSW.httpstatus.Text = ""
        BSW.ActionStatus.Text = "END TRACEROUTE"

        Application.DoEvents()
    End Sub

    Private Sub getPivoteTest()
        ' Each entry's URL, MAXHOPS and PAGE values are read from the INI file first, with
        ' BSWFillData as the fallback. Entries with no URL are skipped. Once CountProbe reaches
        ' TotalProbe, no entry can satisfy the exit test, so the index runs past 100.
        Do
            BSWVars.Test.ActionIndex += 1
            URL = BSWVars.INI.GetString("RTR", "URL" & BSWVars.Test.ActionIndex.ToString, "")
            MaxHops = BSWVars.INI.GetString("RTR", "MAXHOPS" & BSWVars.Test.ActionIndex.ToString, "")
            PageTR = BSWVars.INI.GetString("RTR", "PAGE" & BSWVars.Test.ActionIndex.ToString, "")

            If URL = "" Then
                URL = BSWFillData.getItemString("RTR", BSWVars.Test.ActionIndex, "URL", "")
            End If

            If MaxHops = "" Then
                MaxHops = BSWFillData.getItemString("RTR", BSWVars.Test.ActionIndex, "MAXHOPS", "")
            End If

            If PageTR = "" Then
                PageTR = BSWFillData.getItemString("RTR", BSWVars.Test.ActionIndex, "PAGE", "")
            End If

        Loop Until (URL <> "" And CountProbe < TotalProbe) Or BSWVars.Test.ActionIndex > 100
    End Sub

    Private Function getData() As String
        Dim client As System.Net.WebClient = New MyWebClient(10000)
        Dim defaultPage As String = ""

        Try

            defaultPage = PageTR

            defaultPage = defaultPage.Replace("\", "/")

            If URL.Chars(URL.Length - 1) = "/" Then
                URL = URL.Substring(0, URL.Length - 1)
            End If

            If defaultPage.Trim <> "" Then
                URL = URL & "/" & defaultPage.Trim
            Else
                URL = URL & "/false"
            End If

            If MaxHops.Trim <> "" Then
                URL = URL & "/" & MaxHops.Trim
            End If

            BSWError.WriteLog("TracerRoute", "URL: " & URL)

        Catch ex As Exception
            BSWError.WriteLog("TracerRoute", "ERROR Parseo: " & ex.ToString)
        End Try

        Try
            Return client.DownloadString(URL)
        Finally
            client.Dispose()
        End Try

    End Function

    Private Sub PostTR(ArrayData As String())
        BSWFillData.fillHeader("RTR", BSWVars.Test.ActionIndex)
        ' ArrayData needs at least ten fields, because fewer raise an index error that Start
        ' catches, so nothing is posted for that test.
        BSWFillData.fillRow("NUMHOPS", getValue(ArrayData(0)))
        BSWFillData.fillRow("NUMNULLS", getValue(ArrayData(1)))
        BSWFillData.fillRow("NUMLOOPS", getValue(ArrayData(2)))
        BSWFillData.fillRow("NUMIPDIFF", getValue(ArrayData(3)))
        BSWFillData.fillRow("TIMEMAX", getValue(ArrayData(4)))
        BSWFillData.fillRow("TIMEMIN", getValue(ArrayData(5)))
        BSWFillData.fillRow("AVGTIME", getValue(ArrayData(6)))
        BSWFillData.fillRow("VARIANCE", getValue(ArrayData(7)))
        BSWFillData.fillRow("STDDVT", getValue(ArrayData(8)))
        BSWFillData.fillRow("TIMEEXECUTION", getValue(ArrayData(9)))
    End Sub

    Private Function getValue(str As String)
        Dim ArrayData As String()
        Try
            ' For example, "NUMHOPS=12" returns "12". A field with no '=' fails at index 1, and
            ' the function then returns an empty string.
            ArrayData = str.Split("="c)
            Return ArrayData(1)
        Catch ex As Exception

        End Try

        Return ""
    End Function

End Module
