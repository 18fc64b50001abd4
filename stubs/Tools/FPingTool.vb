' Stand-in for the Windows fping.exe that DoPing starts as c:\pridenor\\bin\fping.exe with
' "HOST" -t 10 -n COUNT -i -j -w 1000. It sends COUNT ICMP echoes of 32 bytes, one a second,
' with Debian's ping, each waiting -w ms, and prints for each reply, with no indent:
'   Reply[n] from <ip>: bytes=32 time=<ms> ms TTL=<ttl> jitter=<ms> ms
' then "Packets: Sent = s, Received = r, Lost = l (p% loss)," and, when a reply came,
' "Minimum = a ms, Maximum = b ms, Average = c ms". DoPing takes the words of these lines by
' position, so their spacing must stay as it is.
Module FPingTool

    Function Run(ByVal args As String()) As Integer
        Dim host As String = Nothing
        Dim count As Integer = 4
        Dim timeout As Integer = 1000
        Dim i As Integer = 0
        While i < args.Length
            Dim value As Integer
            Select Case args(i).ToLowerInvariant()
                Case "-n"
                    If NextNumber(args, i, value) Then count = Math.Max(1, value)
                Case "-w"
                    If NextNumber(args, i, value) Then timeout = Math.Max(1, value)
                Case Else
                    If args(i).StartsWith("-") Then
                        ' -t, -i, -j and any other switch: ignored, with a number after it if any.
                        NextNumber(args, i, value)
                    ElseIf host Is Nothing Then
                        host = args(i)
                    End If
            End Select
            i += 1
        End While
        If host Is Nothing Then
            Console.WriteLine("Usage: fping HOST [-n count] [-w timeout]")
            Return 1
        End If

        Dim address As Net.IPAddress = Nothing
        Try
            If Not Net.IPAddress.TryParse(host, address) Then
                Dim found As Net.IPAddress() = Net.Dns.GetHostAddresses(host)
                address = found.FirstOrDefault(Function(a) a.AddressFamily = Net.Sockets.AddressFamily.InterNetwork)
                If address Is Nothing Then address = found.FirstOrDefault()
            End If
        Catch ex As Exception
            address = Nothing
        End Try
        If address Is Nothing Then
            Console.WriteLine("Ping request could not find host " & host & ". Please check the name and try again.")
            Return 1
        End If

        ' Debian's ping sends the echoes (System.Net's Ping under Mono reports TTL 128 for every
        ' reply); a reply later than the timeout counts as lost, as on Windows.
        Dim received, total, minimum, maximum As Integer
        Dim previous As Integer = -1
        Dim seen As New HashSet(Of Integer)
        Dim pattern As New Text.RegularExpressions.Regex("from ([^ ]+): icmp_seq=(\d+) ttl=(\d+) time=([0-9.]+) ms")
        Dim wait As String = (timeout / 1000.0).ToString("0.###", Globalization.CultureInfo.InvariantCulture)
        RunTool("/usr/bin/ping", {"-n", "-c", count.ToString(), "-s", "32", "-W", wait, address.ToString()},
            Sub(line)
                Dim found As Text.RegularExpressions.Match = pattern.Match(line)
                If Not found.Success Then Return
                Dim n As Integer = Integer.Parse(found.Groups(2).Value)
                Dim time As Double = Double.Parse(found.Groups(4).Value, Globalization.CultureInfo.InvariantCulture)
                If time > timeout OrElse Not seen.Add(n) Then Return
                Dim ms As Integer = CInt(Math.Round(time))
                Dim jitter As Integer = If(previous < 0, 0, Math.Abs(ms - previous))
                Console.WriteLine("Reply[" & n & "] from " & found.Groups(1).Value & ": bytes=32 time=" & ms & " ms TTL=" & found.Groups(3).Value & " jitter=" & jitter & " ms")
                If received = 0 OrElse ms < minimum Then minimum = ms
                If received = 0 OrElse ms > maximum Then maximum = ms
                received += 1
                total += ms
                previous = ms
            End Sub)

        Dim lost As Integer = count - received
        Console.WriteLine("Packets: Sent = " & count & ", Received = " & received & ", Lost = " & lost & " (" & (lost * 100 \ count) & "% loss),")
        If received > 0 Then
            Console.WriteLine("Minimum = " & minimum & " ms, Maximum = " & maximum & " ms, Average = " & (total \ received) & " ms")
        End If
        Return If(received > 0, 0, 1)
    End Function

    ' When the word after args(i) is a whole number, reads it into value, steps i past it and
    ' returns True.
    Private Function NextNumber(ByVal args As String(), ByRef i As Integer, ByRef value As Integer) As Boolean
        If i + 1 < args.Length AndAlso Integer.TryParse(args(i + 1), value) Then
            i += 1
            Return True
        End If
        Return False
    End Function

End Module
