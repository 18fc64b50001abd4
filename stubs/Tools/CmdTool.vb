' Stand-in for Windows' command shell CMD.exe as BSWTracerout starts it:
'   CMD.exe /k tracert -h N -d HOST
' It traces with Debian's traceroute (numeric, at most N hops, 1 s waits) and prints what
' Windows tracert prints, then the prompt "C:\>" with no line end, and exits. BSWTracerout
' reads the output one character at a time and stops at the "C:" of the prompt; it never writes
' to standard input and never ends the process, so the stand-in ends by itself.
Module CmdTool

    Private Const Prompt As String = "C:\>"

    Function Run(ByVal args As String()) As Integer
        Dim words As New List(Of String)(args)
        If words.Count > 0 AndAlso (words(0).ToLowerInvariant() = "/k" OrElse words(0).ToLowerInvariant() = "/c") Then
            words.RemoveAt(0)
        End If
        If words.Count > 0 AndAlso (words(0).ToLowerInvariant() = "tracert" OrElse words(0).ToLowerInvariant() = "tracert.exe") Then
            words.RemoveAt(0)
            Tracert(words)
        ElseIf words.Count > 0 Then
            Console.WriteLine("'" & words(0) & "' is not recognized as an internal or external command,")
            Console.WriteLine("operable program or batch file.")
            Console.WriteLine()
        End If
        Console.Write(Prompt)
        Return 0
    End Function

    Private Sub Tracert(ByVal words As List(Of String))
        Dim hops As Integer = 30
        Dim host As String = Nothing
        Dim i As Integer = 0
        While i < words.Count
            Dim word As String = words(i).ToLowerInvariant()
            If (word = "-h" OrElse word = "-w" OrElse word = "-j") AndAlso i + 1 < words.Count Then
                Dim value As Integer
                If word = "-h" AndAlso Integer.TryParse(words(i + 1), value) AndAlso value > 0 Then hops = Math.Min(value, 255)
                i += 1
            ElseIf Not word.StartsWith("-") Then
                host = words(i)
            End If
            i += 1
        End While
        If host Is Nothing Then
            Console.WriteLine("Usage: tracert [-d] [-h maximum_hops] target_name")
            Console.WriteLine()
            Return
        End If

        Dim address As Net.IPAddress = Nothing
        Dim literal As Boolean = Net.IPAddress.TryParse(host, address)
        If Not literal Then
            Try
                Dim found As Net.IPAddress() = Net.Dns.GetHostAddresses(host)
                address = found.FirstOrDefault(Function(a) a.AddressFamily = Net.Sockets.AddressFamily.InterNetwork)
                If address Is Nothing Then address = found.FirstOrDefault()
            Catch ex As Exception
                address = Nothing
            End Try
        End If
        If address Is Nothing Then
            Console.WriteLine("Unable to resolve target system name " & host & ".")
            Console.WriteLine()
            Return
        End If

        Console.WriteLine()
        If literal Then
            Console.WriteLine("Tracing route to " & address.ToString() & " over a maximum of " & hops & " hops")
        Else
            Console.WriteLine("Tracing route to " & host & " [" & address.ToString() & "]")
            Console.WriteLine("over a maximum of " & hops & " hops:")
        End If
        Console.WriteLine()
        RunTool("/usr/bin/traceroute", {"-n", "-q", "3", "-w", "1", "-m", hops.ToString(), address.ToString()}, AddressOf HopLine)
        Console.WriteLine()
        Console.WriteLine("Trace complete.")
        Console.WriteLine()
    End Sub

    ' Turns one traceroute hop line, e.g. " 1  127.0.0.1  0.045 ms  0.012 ms  0.010 ms" or
    ' " 2  * * *", into tracert's "  1    <1 ms    <1 ms    <1 ms  127.0.0.1"; other lines are
    ' dropped.
    Private Sub HopLine(ByVal line As String)
        Dim parts As String() = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim hop As Integer
        If parts.Length = 0 OrElse Not Integer.TryParse(parts(0), hop) Then Return
        Dim times As New List(Of String)
        Dim where As String = Nothing
        Dim j As Integer = 1
        While j < parts.Length
            Dim ms As Double
            Dim ip As Net.IPAddress = Nothing
            If parts(j) = "*" Then
                times.Add("*   ")
            ElseIf j + 1 < parts.Length AndAlso parts(j + 1) = "ms" AndAlso Double.TryParse(parts(j), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, ms) Then
                times.Add(If(ms < 1, "<1", Math.Floor(ms).ToString("0", Globalization.CultureInfo.InvariantCulture)) & " ms")
                j += 1
            ElseIf Net.IPAddress.TryParse(parts(j), ip) Then
                where = ip.ToString()
            End If
            j += 1
        End While
        While times.Count < 3
            times.Add("*   ")
        End While
        Dim text As String = String.Format("{0,3}", hop)
        For Each time As String In times.Take(3)
            text &= String.Format("{0,9}", time)
        Next
        Console.WriteLine(text & "  " & If(where, "Request timed out."))
    End Sub

End Module
