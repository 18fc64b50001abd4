' Rules the cycle's tests rest on: result lines, the shared countdown, the average download.
Public Class RulesTests
    ''' <summary>
    ''' fillRow (after fillHeader) and fillItem add "name=value" for ID_n_RESULT_param, nothing
    ''' for a missing key, with comma decimals written as dots.
    ''' </summary>
    <Fact>
    Public Sub FillRowAndItem()
        Probe.Run(Sub()
                      Probe.Configure("[X]" & vbCrLf & "X_1_RESULT_AVG=XAVG" & vbCrLf & "X_2_RESULT_MAX=XMAX" & vbCrLf)
                      BSWFillData.fillHeader("X", 1)
                      BSWFillData.fillRow("AVG", 1.5)
                      BSWFillData.fillRow("MAX", 2.0)
                      BSWFillData.fillRow("AVG", "3,25")
                      BSWFillData.fillItem("X", 2, "MAX", 0.25)
                      BSWFillData.fillItem("X", 2, "AVG", 1.0)
                      Assert.Equal("XAVG=1.5" & vbCrLf & "XAVG=3.25" & vbCrLf & "XMAX=0.25" & vbCrLf, BSWVars.RET)
                      BSWVars.RET = ""
                  End Sub)
    End Sub

    ''' <summary>
    ''' The countdown is out only once its seconds have passed, and not after StopTimer or a new
    ''' StartTimer.
    ''' </summary>
    <Fact>
    Public Sub Countdown()
        BSWTimer.StartTimer(0.3)
        Assert.False(BSWTimer.TimeOut())
        Threading.Thread.Sleep(400)
        Assert.True(BSWTimer.TimeOut())
        BSWTimer.StopTimer()
        Assert.False(BSWTimer.TimeOut())
        BSWTimer.StartTimer(0.3)
        Threading.Thread.Sleep(400)
        BSWTimer.StartTimer(0.3)
        Assert.False(BSWTimer.TimeOut())
        BSWTimer.StopTimer()
    End Sub

    ''' <summary>
    ''' The average download is 0 before the first graph sample after StartAverageDownload, then
    ''' the mean of the samples taken since (older ones left out).
    ''' </summary>
    <Fact>
    Public Sub AverageDownloadOfSamplesSinceStart()
        ' One graph tick as UpdateNetworkGraph takes it: shift left, newest at 200, count it.
        Dim sample As Action(Of Long) = Sub(v)
                                            For i As Integer = 1 To 199
                                                BSWVars.DataNet(0, i) = BSWVars.DataNet(0, i + 1)
                                            Next
                                            BSWVars.DataNet(0, 200) = v
                                            BSWTools.AVGC += 1
                                        End Sub
        sample(1000)
        sample(1000)
        BSWTools.StartAverageDownload()
        Assert.Equal(0.0, BSWTools.CalculateAverageDownload())
        sample(10)
        Assert.Equal(10.0, BSWTools.CalculateAverageDownload())
        sample(20)
        sample(60)
        Assert.Equal(30.0, BSWTools.CalculateAverageDownload())
    End Sub

    ''' <summary>
    ''' Calculate reads every slot of the hour: with a serial of two codes there are 60, and 45
    ''' zeros and 15 ones give SUM 15, ZERO 75 and ONE 25.
    ''' </summary>
    <Fact>
    Public Sub SnmpCalculatesEverySlotOfTheHour()
        Probe.Run(Sub()
                      BSWVars.Serial = "3D"
                      File.WriteAllText("c:\pridenor\60MIN.ini", "[K]" & vbCrLf & String.Concat(Enumerable.Range(0, 60).Select(Function(i) "V" & i & "=" & If(i < 45, 0, 1) & vbCrLf)))
                      Dim r As New BSWCSNMP
                      r.Calculate("K", ";")
                      Assert.Equal({15, 75, 25}, {"SUM", "ZERO", "ONE"}.Select(Function(k) BSWVars.INI.GetIntegerFrom("c:\pridenor\60MIN.ini", "K", k, -1)))
                  End Sub)
    End Sub
End Class
