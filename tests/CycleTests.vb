' The probe's cycle: start, configuration sync, posting, the walk over the serial and its end.
Public Class CycleTests
    Private Shared ReadOnly Data As String = Environment.GetEnvironmentVariable("QOE_DATA")
    Private Const Q As String = "c:\pridenor\QOE.ini"
    ' Listings and deletes of the real folders (under MONO_IOMAP, File.Delete does not map, and
    ' Initalize leaves a literal folder "c:\pridenor\POST" that shadows that name in listings).
    Private Const PostDir As String = "c:/pridenor/POST"

    ''' <summary>
    ''' Start with no QOE.ini: a new GUID is made and kept, the first command-line argument (under
    ''' the runner, whatever it is) becomes the server. Once SERVER names the stand-in, the next
    ''' start keeps GUID and server and syncs this GUID's configuration, reading its serial.
    ''' </summary>
    <Fact>
    Public Sub StartMakesGuidKeepsServerAndSyncs()
        Probe.Run(Sub()
                      Dim w As BSW = Probe.Window
                      Dim g As String = ""
                      Try
                          File.Delete("c:/pridenor/QOE.ini")
                          BSWInitialize.Initalize()
                          g = BSWVars.APPGUID
                          Dim first As String = Environment.GetCommandLineArgs()(1).ToUpper
                          Assert.True(Guid.TryParse(g, Nothing) AndAlso g = g.ToUpper, g)
                          Assert.Equal(g, BSWVars.INI.GetStringFrom("QOE", "QOE", "GUID", ""))
                          Assert.Equal(first, BSWVars.INI.GetStringFrom("QOE", "QOE", "SERVER", ""))
                          Assert.Equal("install", BSWVars.INI.GetStringFrom("QOE", "QOE", "Install", ""))
                          Assert.Equal("http://" & first, BSWVars.ServerSEC)

                          BSWVars.INI.WriteStringTo("QOE", "QOE", "SERVER", Probe.Server)
                          Dim id As String = "T" & Guid.NewGuid.ToString("N").Substring(0, 10)
                          Dim ini As String = "[MAIN]" & vbCrLf & "SERIAL=XY" & vbCrLf & "BMONITORID=" & id & vbCrLf & "SERIE=S" & id & vbCrLf
                          File.WriteAllText(Path.Combine(Data, g & ".ini"), ini)
                          BSWInitialize.Initalize()
                          Assert.Equal(g, BSWVars.APPGUID)
                          Assert.Equal(g, BSWVars.INI.GetStringFrom("QOE", "QOE", "GUID", ""))
                          Assert.Equal(Probe.Server, BSWVars.ServerSEC)
                          Assert.Equal("http://" & first, BSWVars.SERVER1)
                          Assert.Equal(ini, File.ReadAllText("c:\pridenor\pridenor.ini"))
                          Assert.Equal({"XY", id, "S" & id, "XY"}, {BSWVars.Serial, BSWVars.BMONITORID, BSWVars.SERIE, w.SSYNC.Text})
                          Assert.True(w.Visible)
                      Finally
                          ' Showing the window the first time starts its timers (BSW_Load); a shown window
                          ' left to the finalizers breaks the runner's domain unload under Mono, so the
                          ' next test gets a new default instance.
                          w.CycleSerial.Stop()
                          w.Network.Stop()
                          w.Dispose()
                          File.Delete(Path.Combine(Data, g & ".ini"))
                      End Try
                  End Sub)
    End Sub

    ''' <summary>
    ''' SYNC with the server down keeps the last configuration, reads the serial from it and
    ''' leaves the saved posts alone (they are retried only after a fetch).
    ''' </summary>
    <Fact>
    Public Sub SyncWithServerDownKeepsLastConfiguration()
        Probe.Run(Sub()
                      Dim ini As String = "[MAIN]" & vbCrLf & "SERIAL=3D" & vbCrLf & "BMONITORID=LAST" & vbCrLf & "SERIE=LAST-1" & vbCrLf
                      Probe.Configure(ini)
                      Dim pending As String = PostDir & "/pending.dat"
                      File.WriteAllText(pending, "no data")
                      Try
                          BSWVars.ServerSEC = "http://127.0.0.1:1"
                          BSWVars.Serial = ""
                          BSWSyncFromServer.SYNC()
                          Assert.Equal(ini, File.ReadAllText("c:\pridenor\pridenor.ini"))
                          Assert.Equal({"3D", "LAST", "LAST-1", "3D"}, {BSWVars.Serial, BSWVars.BMONITORID, BSWVars.SERIE, Probe.Window.SSYNC.Text})
                          Assert.Contains("SYNC=", File.ReadAllLines("c:\pridenor\error.log").Last)
                          Assert.Equal(1, Directory.GetFiles(PostDir).Count(Function(f) f.EndsWith("pending.dat")))
                      Finally
                          File.Delete(pending)
                      End Try
                  End Sub)
    End Sub

    ''' <summary>
    ''' PostData sends u, UTC (= u + offset), offset, GUID, HOST, SERIALNUMBER and the RET lines as
    ''' "KEY value" with dot decimals, dropping -1 keys; with the server down each body is kept in
    ''' its own file in c:\pridenor\POST, and RetryPost sends them as they are and deletes them.
    ''' </summary>
    <Fact>
    Public Sub PostDataSendsOrKeepsForRetry()
        Probe.Run(Sub()
                      Dim id As String = Probe.Configure("[MAIN]" & vbCrLf)
                      For Each f As String In Directory.GetFiles(PostDir)
                          File.Delete(f)
                      Next
                      BSWVars.APPGUID = "G" & id
                      BSWVars.SERIE = "S" & id
                      BSWVars.RET = "A=1,5" & vbCrLf & "-1=7" & vbCrLf & "B=x" & vbCrLf
                      Assert.True(BSWPostData.PostData())
                      Assert.Equal("", BSWVars.RET)
                      Dim body As String = Probe.Posts(id).Single
                      Dim head As Dictionary(Of String, String) = body.Substring(0, body.IndexOf("&data=")).Split("&"c).ToDictionary(Function(p) p.Split("="c)(0), Function(p) p.Split("="c)(1))
                      Assert.Equal({"u", "UTC", "offset", "GUID", "HOST", "SERIALNUMBER"}, head.Keys)
                      Assert.Equal({"G" & id, System.Net.Dns.GetHostName, "S" & id}, {head("GUID"), head("HOST"), head("SERIALNUMBER")})
                      Assert.Equal(CLng(TimeZone.CurrentTimeZone.GetUtcOffset(Now).TotalSeconds), CLng(head("offset")))
                      Assert.InRange(CLng(head("UTC")) - CLng(head("u")) - CLng(head("offset")), -1, 1)
                      Assert.Equal({"1.5", "x", Nothing}, {Probe.Posted(body, "A"), Probe.Posted(body, "B"), Probe.Posted(body, "-1")})

                      File.WriteAllText(Q, "[QOE]" & vbCrLf & "SERVER=http://127.0.0.1:1" & vbCrLf)
                      BSWVars.RET = "C=2" & vbCrLf
                      Assert.False(BSWPostData.PostData())
                      Assert.Equal("", BSWVars.RET)
                      BSWVars.RET = "D=3" & vbCrLf
                      Assert.False(BSWPostData.PostData())
                      Dim kept As List(Of String) = Directory.GetFiles(PostDir).Select(Function(f) File.ReadAllText(f)).ToList()
                      Assert.Equal({"2", "3"}, kept.Select(Function(k) If(Probe.Posted(k, "C"), Probe.Posted(k, "D"))).OrderBy(Function(v) v))

                      File.WriteAllText(Q, "[QOE]" & vbCrLf & "SERVER=" & Probe.Server & vbCrLf)
                      BSWVars.ServerSEC = Probe.Server
                      BSWPostData.RetryPost()
                      Dim posts As List(Of String) = Probe.Posts(id)
                      Assert.Equal(body, posts(0))
                      Assert.Equal(kept.OrderBy(Function(k) k), posts.Skip(1).OrderBy(Function(k) k))
                      Assert.Empty(Directory.GetFiles(PostDir))
                  End Sub)
    End Sub

    ''' <summary>
    ''' ProcessSerial posts what the last test gathered, runs one code a call (an unknown code
    ''' only moves on), waits a call at the end of the serial and starts over; while a test runs
    ''' it does nothing.
    ''' </summary>
    <Fact>
    Public Sub ProcessSerialWalksTheSerial()
        Probe.Run(Sub()
                      Dim w As BSW = Probe.Window
                      Dim id As String = Probe.Configure("[MAIN]" & vbCrLf & "STATUS=ACTIVE" & vbCrLf)
                      BSWVars.Serial = "XY"
                      BSWMain.CurrentTestPosition = -1
                      BSWVars.RET = "W=1" & vbCrLf
                      Dim seen As New List(Of String)
                      For i As Integer = 1 To 4
                          BSWMain.ProcessSerial()
                          seen.Add(w.SSYNC.Text & " " & w.ActionStatus.Text & " " & BSWVars.TestRunning)
                      Next
                      Assert.Equal({"[X]Y RUN X False", "X[Y] RUN Y False", "XY WAIT NEXT CYCLE [2] False", "[X]Y RUN X False"}, seen)
                      Assert.Equal("1", Probe.Posted(Probe.Posts(id).Single, "W"))

                      BSWVars.TestRunning = True
                      BSWMain.ProcessSerial()
                      BSWVars.TestRunning = False
                      Assert.Equal("[X]Y", w.SSYNC.Text)
                      Assert.Equal(0, BSWMain.CurrentTestPosition)
                  End Sub)
    End Sub

    ''' <summary>
    ''' STATUS SCRIPT and DISABLED hold the probe for a minute, PAUSED for five (one countdown of
    ''' 300 s, waits of 60 s): the serial does not move and nothing is posted. Each hold is watched
    ''' from a timer and ended by throwing once the countdown has gone from 60 to 59.
    ''' </summary>
    <Fact>
    Public Sub StatusesHoldTheProbe()
        Probe.Run(Sub()
                      Assert.Equal({"60", "SCRIPT", "SCRIPT", "True", "0"}, Hold("SCRIPT"))
                      Assert.Equal({"60", "PAUSED", "PAUSED FOR 1 MIN", "True", "0"}, Hold("DISABLED"))
                      Assert.Equal({"60", "PAUSED", "", "True", "300"}, Hold("PAUSED"))
                  End Sub)
    End Sub

    ' Runs ProcessSerial under the status and returns what was seen at 59 s: first countdown value,
    ' ActionStatus, SSYNC, TestRunning and the seconds of BSWTimer's countdown (0 when not started).
    Private Shared Function Hold(ByVal status As String) As String()
        Dim w As BSW = Probe.Window
        Dim id As String = Probe.Configure("[MAIN]" & vbCrLf & "STATUS=" & status & vbCrLf)
        BSWVars.Serial = "XY"
        BSWMain.CurrentTestPosition = -1
        BSWVars.RET = "H=1" & vbCrLf
        BSWTimer.StartTimer(0)
        BSWTimer.StopTimer()
        w.SSYNC.Text = ""
        w.DSLEEP.Text = ""
        Dim first As String = Nothing
        Dim seen As String() = Nothing
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               Dim d As String = w.DSLEEP.Text.Trim
                               If first Is Nothing AndAlso IsNumeric(d) Then first = d
                               If d = "59" OrElse clock.Elapsed.TotalSeconds > 5 Then
                                   t.Stop()
                                   Dim secs As Object = GetType(BSWTimer).GetField("seconds", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
                                   seen = {first, w.ActionStatus.Text, w.SSYNC.Text, BSWVars.TestRunning.ToString, CStr(secs)}
                                   Throw New TimeoutException("end of hold")
                               End If
                           End Sub
        t.Start()
        BSWMain.ProcessSerial()
        t.Dispose()
        BSWVars.TestRunning = False
        BSWTimer.StopTimer()
        Assert.Equal(-1, BSWMain.CurrentTestPosition)
        Assert.Equal("H=1" & vbCrLf, BSWVars.RET)
        Assert.Empty(Probe.Posts(id))
        Return seen
    End Function

    ''' <summary>
    ''' Test 0 ends the cycle: the program, started with the stand-in as argument and a served
    ''' configuration whose serial is "0", runs it, counts a restart and quits by itself. RET is
    ''' empty at that point, so nothing is posted. The exit code is not checked: under Mono, End
    ''' often exits with 255 (WinForms finalizers fail once the display is closed).
    ''' </summary>
    <Fact>
    Public Sub ZeroEndsTheCycleAndQuits()
        Probe.Run(Sub()
                      Dim id As String = Probe.Configure("")
                      Dim g As String = Guid.NewGuid.ToString.ToUpper
                      File.WriteAllText(Q, "[QOE]" & vbCrLf & "SERVER=" & Probe.Server & vbCrLf & "GUID=" & g & vbCrLf)
                      Dim cfg As String = Path.Combine(Data, g & ".ini")
                      File.WriteAllText(cfg, "[MAIN]" & vbCrLf & "STATUS=ACTIVE" & vbCrLf & "CYCLE=0" & vbCrLf & "BMONITORID=" & id & vbCrLf & "SERIAL=0" & vbCrLf)
                      For Each f As String In Directory.GetFiles(PostDir)
                          File.Delete(f)
                      Next
                      Dim restarts As Integer = BSWVars.INI.GetIntegerFrom("counter", "COUNTER", "TEST_RESTART", 0)
                      Dim log As String = "c:\pridenor\LogPridenor\log." & Now.ToString("yyyyMMdd") & ".log"
                      Dim before As Integer = 0
                      Try
                          before = File.ReadAllLines(log).Length
                      Catch ex As IOException
                      End Try
                      Dim psi As New ProcessStartInfo("mono", """" & GetType(BSW).Assembly.Location & """ " & Probe.Server) With {.UseShellExecute = False, .WorkingDirectory = Environment.GetEnvironmentVariable("PRIDENOR_RUN")}
                      Try
                          Using p As Process = Process.Start(psi)
                              If Not p.WaitForExit(60000) Then
                                  p.Kill()
                                  Assert.True(False, "Pridenor did not quit within 60 s")
                              End If
                          End Using
                      Finally
                          File.Delete(cfg)
                      End Try
                      Dim lines As String() = File.ReadAllLines(log).Skip(before).Select(Function(l) l.Substring(l.LastIndexOf(":") + 1)).ToArray()
                      Assert.Equal({"SYNC=0", "ProcessSerial=[0]", "ProcessSerial=Restart"}, lines.Where(Function(l) l = "SYNC=0" OrElse l.StartsWith("ProcessSerial=")).ToArray())
                      Assert.Equal(restarts + 1, BSWVars.INI.GetIntegerFrom("counter", "COUNTER", "TEST_RESTART", 0))
                      Assert.Empty(Probe.Posts(id))
                  End Sub)
    End Sub
End Class
