Public Class BSW

    Private Sub BSW_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Initalize()
        CycleSerial.Start()
        Network.Start()
    End Sub

    Private Sub CycleSerial_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles CycleSerial.Tick
        ProcessSerial()
    End Sub

    ' A tick that comes while the graph is still being updated is skipped.
    Private Sub Network_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Network.Tick
        If CStr(Network.Tag) <> "RUN" Then BSWNetworkGraph.UpdateNetworkGraph(Network)
    End Sub

    Private Sub HTTPTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles HTTPTimer.Tick
        BSWHTTPTest.HTTPTest(WebBrowser1)
    End Sub

    ' Tests 1 and E measure NAC, tests 2 and F INT.
    Private Sub VTRSpeedtestTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles VTRSpeedtestTimer.Tick
        If BSWVars.Test.Test = "1" Or BSWVars.Test.Test = "E" Then
            BSWVTRSpeedtest.SpeedTestVTR(WebBrowser1, "NAC")
        Else
            BSWVTRSpeedtest.SpeedTestVTR(WebBrowser1, "INT")
        End If
    End Sub

    Private Sub YouTubeTimer2_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles YouTubeTimer2.Tick
        BSWYouTube.ProcessVideo()
    End Sub

    ''' <summary>
    ''' Ends the page-load timing: the first completed document stops WebPageLoadTimerFirst, the
    ''' page itself stops WebPageLoadTimer.
    ''' </summary>
    Private Sub WebBrowser1_DocumentCompleted(ByVal sender As Object, ByVal e As WebBrowserDocumentCompletedEventArgs) Handles WebBrowser1.DocumentCompleted
        BSWVars.WebPageLoadTimerFirst.Stop()
        If e.Url = WebBrowser1.Url Then
            BSWVars.WebPageLoadTimer.Stop()
            BSWVars.Test.HTTPLoadCompleted = True
            If BSWVars.Test.Action = "WAITFORLOAD" Then BSWVars.Test.Action = "WAITFORLOAD2"
        End If
    End Sub

    ''' <summary>
    ''' Holds the probe for one minute with the window responsive.
    ''' </summary>
    Public Sub PauseQoE()
        BSWScript.Sleep(60)
    End Sub

    ''' <summary>
    ''' Test T: opens the torrent page and measures the download until TOR1_TIMEOUT seconds pass.
    ''' </summary>
    Public Sub TorrentStart()
        WebBrowser1.Navigate(BSWVars.INI.GetString("TOR", "TOR1", ""))
        BSWVars.Test.InitBandwidth()
        BSWTools.StartAverageDownload()
        BSWTimer.StartTimer(BSWVars.INI.GetInteger("TOR", "TOR1_TIMEOUT", 300))
        TorrentTimer.Start()
    End Sub

    Private Sub TorrentTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TorrentTimer.Tick
        If BSWTimer.TimeOut() Then
            TorrentTimer.Stop()
            BSWFillData.fillHeader("TOR", 1)
            BSWFillData.fillRow("MAX", BSWVars.Test.BandwidthDown * 1000)
            BSWFillData.fillRow("AVG", BSWTools.CalculateAverageDownload() * 1000)
            BSWPostData.PostData()
            BSWVars.TestRunning = False
        End If
    End Sub
End Class
