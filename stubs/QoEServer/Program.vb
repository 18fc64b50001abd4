' QoEServer: the stand-in for the QoE server, the web service that Pridenor takes its test
' configuration from and sends its results to. It answers:
'   GET  /api/getData/<guid>       <data>/<guid>.ini, else <data>/default.ini (text)
'   POST /api/setData/<id>/post    keeps the body as it came in <data>/posts/<id>/, answers OK
'   GET  /files/<n>                n bytes (downloads of tests D, Q and 4)
'   GET  /rtr/<page>/<maxhops>     test R: a real traceroute from here back to the caller,
'                                  summed up as the ten ';'-separated name=value fields PostTR reads
'   GET  /web/...                  a small HTML page (pages the tests open)
' The probe upper-cases the server URL, so path segments and the <guid>.ini lookup ignore case.
' Usage: mono QoEServer.exe <data folder> [port | prefix]   (default http://127.0.0.1:8880/)
Module Program
    Private DataDir As String
    ' Path part of the prefix; the listener takes the whole host:port and matches this here.
    Private BasePath As String = "/"
    Private PostCounter As Long = 0
    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    Function Main(ByVal args As String()) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: QoEServer.exe <data folder> [port | prefix]")
            Return 2
        End If
        DataDir = Path.GetFullPath(args(0))
        If Not Directory.Exists(DataDir) Then
            Console.Error.WriteLine("no such data folder: " & DataDir)
            Return 2
        End If

        Dim prefix As String = "http://127.0.0.1:8880/"
        If args.Length > 1 Then
            If args(1).Length > 0 AndAlso args(1).All(AddressOf Char.IsDigit) Then
                prefix = "http://127.0.0.1:" & args(1) & "/"
            Else
                prefix = args(1)
            End If
        End If
        If Not prefix.EndsWith("/") Then prefix &= "/"
        Dim cut As Integer = prefix.IndexOf("/"c, prefix.IndexOf("://") + 3)
        BasePath = prefix.Substring(cut)

        Dim listener As New HttpListener()
        listener.Prefixes.Add(prefix.Substring(0, cut + 1))
        listener.Start()
        Console.WriteLine("QoEServer listening on " & prefix & ", data folder " & DataDir)
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            ThreadPool.QueueUserWorkItem(Sub(state) Handle(CType(state, HttpListenerContext)), ctx)
        Loop
    End Function

    Private Function Same(ByVal a As String, ByVal b As String) As Boolean
        Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Sub Handle(ByVal ctx As HttpListenerContext)
        Dim status As Integer = 404
        Dim rawPath As String = ""
        ' Mono drops the remote end point once the response is closed, so it is read first.
        Dim caller As IPAddress = IPAddress.None
        Dim method As String = ""
        Try
            rawPath = ctx.Request.Url.AbsolutePath
            caller = ctx.Request.RemoteEndPoint.Address
            If caller.IsIPv4MappedToIPv6 Then caller = caller.MapToIPv4()
            method = ctx.Request.HttpMethod.ToUpperInvariant()
            Dim seg As String() = {}
            If rawPath.StartsWith(BasePath, StringComparison.OrdinalIgnoreCase) Then
                seg = rawPath.Substring(BasePath.Length).Split({"/"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) Uri.UnescapeDataString(s)).ToArray()
            End If

            If method = "GET" AndAlso seg.Length = 3 AndAlso Same(seg(0), "api") AndAlso Same(seg(1), "getData") Then
                status = GetData(ctx, seg(2))
            ElseIf method = "POST" AndAlso seg.Length = 4 AndAlso Same(seg(0), "api") AndAlso Same(seg(1), "setData") AndAlso Same(seg(3), "post") Then
                status = SetData(ctx, seg(2))
            ElseIf method = "GET" AndAlso seg.Length = 2 AndAlso Same(seg(0), "files") Then
                status = SendFile(ctx, seg(1))
            ElseIf method = "GET" AndAlso seg.Length = 3 AndAlso Same(seg(0), "rtr") Then
                status = ReverseTrace(ctx, caller, seg(1), seg(2))
            ElseIf method = "GET" AndAlso seg.Length >= 1 AndAlso Same(seg(0), "web") Then
                status = Answer(ctx, 200, "text/html; charset=utf-8", "<html><head><title>QoE stand-in</title></head><body><p>QoE stand-in page " & WebUtility.HtmlEncode(rawPath) & "</p></body></html>")
            Else
                status = Answer(ctx, 404, "text/plain", "not found")
            End If
        Catch ex As Exception
            status = 500
            Try
                Answer(ctx, 500, "text/plain", ex.Message)
            Catch
            End Try
        End Try
        Console.WriteLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", Inv) & " " & caller.ToString() & " " & method & " " & rawPath & " " & status.ToString())
    End Sub

    Private Function Answer(ByVal ctx As HttpListenerContext, ByVal status As Integer, ByVal contentType As String, ByVal body As String) As Integer
        Return AnswerBytes(ctx, status, contentType, Encoding.UTF8.GetBytes(body))
    End Function

    Private Function AnswerBytes(ByVal ctx As HttpListenerContext, ByVal status As Integer, ByVal contentType As String, ByVal body As Byte()) As Integer
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = contentType
        ctx.Response.ContentLength64 = body.Length
        ctx.Response.OutputStream.Write(body, 0, body.Length)
        ctx.Response.Close()
        Return status
    End Function

    ' The configuration for one probe: <guid>.ini, found without regard to case, else default.ini.
    Private Function GetData(ByVal ctx As HttpListenerContext, ByVal guid As String) As Integer
        Dim files As String() = Directory.GetFiles(DataDir, "*.ini")
        Dim found As String = files.FirstOrDefault(Function(f) Same(Path.GetFileName(f), guid & ".ini"))
        If found Is Nothing Then found = files.FirstOrDefault(Function(f) Same(Path.GetFileName(f), "default.ini"))
        If found Is Nothing Then Return Answer(ctx, 404, "text/plain", "no configuration")
        Return AnswerBytes(ctx, 200, "text/plain; charset=utf-8", File.ReadAllBytes(found))
    End Function

    ' One file per post, named by UTC time and a counter so the names sort in arrival order.
    Private Function SetData(ByVal ctx As HttpListenerContext, ByVal id As String) As Integer
        If id.Trim("."c) = "" OrElse Not id.All(Function(c) Char.IsLetterOrDigit(c) OrElse "-_.".Contains(c)) Then
            Return Answer(ctx, 400, "text/plain", "bad id")
        End If
        Dim dir As String = Path.Combine(DataDir, "posts", id)
        Directory.CreateDirectory(dir)
        Dim name As String = DateTime.UtcNow.ToString("yyyyMMdd-HHmmss-fffffff", Inv) & "-" & Interlocked.Increment(PostCounter).ToString("D6", Inv) & ".dat"
        Using fs As FileStream = File.Create(Path.Combine(dir, name))
            ctx.Request.InputStream.CopyTo(fs)
        End Using
        Return Answer(ctx, 200, "text/plain", "OK")
    End Function

    Private Function SendFile(ByVal ctx As HttpListenerContext, ByVal size As String) As Integer
        Dim n As Long
        If Not Long.TryParse(size, NumberStyles.None, Inv, n) Then Return Answer(ctx, 400, "text/plain", "bad size")
        ctx.Response.StatusCode = 200
        ctx.Response.ContentType = "application/octet-stream"
        ctx.Response.ContentLength64 = n
        Dim buf(65535) As Byte
        Dim left As Long = n
        While left > 0
            Dim c As Integer = CInt(Math.Min(left, buf.Length))
            ctx.Response.OutputStream.Write(buf, 0, c)
            left -= c
        End While
        ctx.Response.Close()
        Return 200
    End Function

    ' Test R. Runs traceroute -n back to the caller in at most maxhops hops and answers
    ' NUMHOPS;NUMNULLS;NUMLOOPS;NUMIPDIFF;TIMEMAX;TIMEMIN;AVGTIME;VARIANCE;STDDVT;TIMEEXECUTION
    ' as name=value with dot decimals: hop lines, hops with no answer, hops that repeat an
    ' address of an earlier hop, distinct addresses, then over every probe's round trip the max,
    ' min and mean (ms), population variance (ms²) and standard deviation (ms), and the run time
    ' of the trace (ms). The page segment ("false" when none is configured) is not used.
    Private Function ReverseTrace(ByVal ctx As HttpListenerContext, ByVal target As IPAddress, ByVal page As String, ByVal maxHopsText As String) As Integer
        Dim maxHops As Integer
        If Not Integer.TryParse(maxHopsText, NumberStyles.None, Inv, maxHops) OrElse maxHops < 1 Then
            Return Answer(ctx, 400, "text/plain", "bad maxhops")
        End If
        maxHops = Math.Min(maxHops, 30)

        Dim psi As New ProcessStartInfo("traceroute", "-n -m " & maxHops.ToString(Inv) & " -w 1 -q 3 " & target.ToString())
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Dim output As String
        Dim errors As String
        Using p As Process = Process.Start(psi)
            Dim outTask = p.StandardOutput.ReadToEndAsync()
            Dim errTask = p.StandardError.ReadToEndAsync()
            If Not p.WaitForExit(60000) Then p.Kill()
            output = outTask.Result
            errors = errTask.Result
        End Using
        watch.Stop()

        Dim hops As Integer = 0, nulls As Integer = 0, loops As Integer = 0
        Dim seen As New HashSet(Of String)
        Dim times As New List(Of Double)
        For Each line As String In output.Split({vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
            Dim tok As String() = line.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            Dim hopNo As Integer
            If tok.Length < 2 OrElse Not Integer.TryParse(tok(0), NumberStyles.None, Inv, hopNo) Then Continue For
            hops += 1
            Dim answered As Boolean = False
            Dim repeats As Boolean = False
            Dim hopAddrs As New HashSet(Of String)
            For i As Integer = 1 To tok.Length - 1
                Dim ms As Double
                Dim addr As IPAddress = Nothing
                If i + 1 < tok.Length AndAlso tok(i + 1) = "ms" AndAlso Double.TryParse(tok(i), NumberStyles.Float, Inv, ms) Then
                    times.Add(ms)
                    answered = True
                ElseIf (tok(i).Count(Function(c) c = "."c) = 3 OrElse tok(i).Contains(":")) AndAlso IPAddress.TryParse(tok(i), addr) Then
                    If seen.Contains(tok(i)) Then repeats = True
                    hopAddrs.Add(tok(i))
                End If
            Next
            If Not answered Then nulls += 1
            If repeats Then loops += 1
            seen.UnionWith(hopAddrs)
        Next
        If hops = 0 Then Return Answer(ctx, 500, "text/plain", "traceroute gave no hops: " & errors.Trim())

        Dim tMax As Double = 0, tMin As Double = 0, avg As Double = 0, variance As Double = 0
        If times.Count > 0 Then
            tMax = times.Max()
            tMin = times.Min()
            avg = times.Average()
            variance = times.Sum(Function(t) (t - avg) * (t - avg)) / times.Count
        End If
        Dim f As Func(Of Double, String) = Function(v) v.ToString("0.######", Inv)
        Dim body As String = "NUMHOPS=" & hops.ToString(Inv) &
            ";NUMNULLS=" & nulls.ToString(Inv) &
            ";NUMLOOPS=" & loops.ToString(Inv) &
            ";NUMIPDIFF=" & seen.Count.ToString(Inv) &
            ";TIMEMAX=" & f(tMax) &
            ";TIMEMIN=" & f(tMin) &
            ";AVGTIME=" & f(avg) &
            ";VARIANCE=" & f(variance) &
            ";STDDVT=" & f(Math.Sqrt(variance)) &
            ";TIMEEXECUTION=" & watch.ElapsedMilliseconds.ToString(Inv)
        Console.WriteLine("rtr to " & target.ToString() & " (page " & page & ", max " & maxHops.ToString(Inv) & " hops): " & body)
        Return Answer(ctx, 200, "text/plain", body)
    End Function
End Module
