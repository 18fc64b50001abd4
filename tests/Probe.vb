' Test support: runs each test's body on one UI thread in the run folder, as the program runs
' its modules, writes the configuration that a test needs and reads what reached the QoE stand-in.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Probe
    Private ui As Control
    Private ReadOnly Lock As New Object
    Public ReadOnly Server As String = "http://127.0.0.1:8880"

    ''' <summary>
    ''' Runs body on the UI thread and rethrows its failure here.
    ''' </summary>
    Public Sub Run(ByVal body As Action)
        SyncLock Lock
            If ui Is Nothing Then
                IO.Directory.SetCurrentDirectory(Environment.GetEnvironmentVariable("PRIDENOR_RUN"))
                Dim ready As New Threading.ManualResetEvent(False)
                Dim t As New Threading.Thread(Sub()
                                                  ui = New Control()
                                                  ui.CreateControl()
                                                  ready.Set()
                                                  Application.Run()
                                              End Sub)
                t.IsBackground = True
                t.SetApartmentState(Threading.ApartmentState.STA)
                t.Start()
                ready.WaitOne()
            End If
        End SyncLock
        Dim failure As Exception = Nothing
        ui.Invoke(New MethodInvoker(Sub()
                                         Try
                                             body()
                                         Catch ex As Exception
                                             failure = ex
                                         End Try
                                     End Sub))
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    ''' <summary>
    ''' Shows the window with its timers stopped, writes c:\pridenor\pridenor.ini and QOE.ini and
    ''' points the probe at the stand-in under a new monitor id, which is returned.
    ''' </summary>
    Public Function Configure(ByVal ini As String) As String
        ' The window's first Show runs its start-up (Initalize, which syncs and starts the
        ' CycleSerial and Network timers): the tests drive the window themselves.
        If Not Window.Visible Then Window.Show()
        Window.CycleSerial.Stop()
        Window.Network.Stop()
        Dim id As String = "T" & Guid.NewGuid.ToString("N").Substring(0, 10)
        File.WriteAllText("c:\pridenor\pridenor.ini", ini)
        File.WriteAllText("c:\pridenor\QOE.ini", "[QOE]" & vbCrLf & "SERVER=" & Server & vbCrLf & "GUID=TESTS" & vbCrLf)
        BSWVars.ServerSEC = Server
        BSWVars.BMONITORID = id
        BSWVars.RET = ""
        BSWVars.TestRunning = False
        Return id
    End Function

    ''' <summary>
    ''' The bodies the stand-in kept for the monitor id, oldest first.
    ''' </summary>
    Public Function Posts(ByVal id As String) As List(Of String)
        Dim dir As String = Path.Combine(Environment.GetEnvironmentVariable("QOE_DATA"), "posts", id)
        If Not Directory.Exists(dir) Then Return New List(Of String)
        Return Directory.GetFiles(dir).OrderBy(Function(f) f).Select(Function(f) File.ReadAllText(f)).ToList()
    End Function

    ''' <summary>
    ''' The value of a posted line "KEY value" in a body, or Nothing.
    ''' </summary>
    Public Function Posted(ByVal body As String, ByVal key As String) As String
        Dim data As String = body.Substring(body.IndexOf("data=") + 5)
        For Each line As String In data.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            If line.StartsWith(key & " ") Then Return line.Substring(key.Length + 1)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Pumps the window messages until the condition holds or the seconds pass.
    ''' </summary>
    Public Function WaitUntil(ByVal condition As Func(Of Boolean), ByVal seconds As Double) As Boolean
        Dim w As Stopwatch = Stopwatch.StartNew()
        Do Until condition()
            If w.Elapsed.TotalSeconds > seconds Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Return True
    End Function

    Public ReadOnly Property Window As BSW
        Get
            Return Global.Pridenor.My.MyProject.Forms.BSW
        End Get
    End Property
End Module
