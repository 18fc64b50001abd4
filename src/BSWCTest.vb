Public Class BSWCTest
    ''' <summary>
    ''' The running test: its code, the step of its state machine and what it measured.
    ''' </summary>
    Public Test As String = ""
    Public Action As String = ""
    Public VideoHash As String = ""
    Public ActionIndex As Integer = 0
    Public DNS As Integer = 0
    Public VideoDropCounter As Long = 0
    Public TryAgain As Boolean = False
    Public HTTPLoadCompleted As Boolean = False
    Public BandwidthDown As Double = 0
    Public BandwidthUp As Double = 0
    Public BandwidthDownAverage As Double = 0
    Public SpeedTestDown As Double = 0
    Public SpeedtestUp As Double = 0
    Public SpeedTestPing As Double = 0

    ''' <summary>
    ''' Records the test code; the state machines start from INIT.
    ''' </summary>
    Public Sub Start(ByVal id As String)
        Test = id
        Action = "INIT"
    End Sub

    ''' <summary>
    ''' Sets the bandwidth peaks back to 0.
    ''' </summary>
    Public Sub InitBandwidth()
        BandwidthDown = 0
        BandwidthUp = 0
    End Sub
End Class
