Module BSWVars
    ''' <summary>
    ''' The program's shared state. TestRunning is the re-entrancy guard of ProcessSerial.
    ''' </summary>
    Public TestRunning As Boolean = False
    Public Test As New BSWCTest
    Public INI As New BSWCINI
    ' key=value lines of the running cycle, sent and cleared by PostData.
    Public RET As String = ""

    Public Serial As String = ""
    Public CurrentTestID As String = ""
    Public ServerSEC As String = ""
    Public SERVER1 As String = ""
    Public SERVER2 As String = ""
    Public APPGUID As String = ""
    Public BMONITORID As String = ""
    Public SERIE As String = ""
    Public TimeOutDescription As String = ""
    Public VideoType As String = ""

    ' Seconds since 1970; 0 until PostData sets them.
    Public U As Double = 0
    Public UTC As Double = 0

    Public SWTimer As New Stopwatch
    Public WebPageLoadTimer As New Stopwatch
    Public WebPageLoadTimerFirst As New Stopwatch
    Public SW As New Stopwatch

    ' kbit/s of the last network sample.
    Public CurrentDownload As Double = 0
    Public CurrentUpload As Double = 0
    ' Byte totals of the last network sample, the baseline of the next one.
    Public BytesIn As Double = 0
    Public BytesOut As Double = 0
    ' 200-sample graph window: DataNet(0, i) download, DataNet(1, i) upload, newest at 200.
    Public DataNet(1, 200) As Long
    Public LabelsNet(200) As String

    Public CycleID As Long = 0
    Public CycleDateTime As Date = Now
    Public DevEnv As Boolean = False
    Public ScreenCapture(2) As CaptureScreen
    Public CapturedImage As Bitmap
End Module
