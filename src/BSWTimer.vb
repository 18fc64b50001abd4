Module BSWTimer
    ''' <summary>
    ''' The one countdown that the tests share.
    ''' </summary>
    Private watch As New Stopwatch
    Private seconds As Double = 0

    Sub StartTimer(ByVal s As Double)
        seconds = s
        watch.Restart()
    End Sub

    Sub StopTimer()
        watch.Reset()
    End Sub

    ''' <summary>
    ''' True once the seconds of the last StartTimer have passed, until the next StartTimer or
    ''' StopTimer.
    ''' </summary>
    Function TimeOut() As Boolean
        Return watch.IsRunning AndAlso watch.Elapsed.TotalSeconds >= seconds
    End Function
End Module
