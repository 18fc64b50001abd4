' Tools: one console program that stands in for the Windows programs Pridenor starts. It is
' copied as dig.exe, fping.exe, sendkey.exe and CMD.exe and picks its role from its file name.
Module Program

    Function Main() As Integer
        Console.Out.NewLine = vbCrLf
        Console.Error.NewLine = vbCrLf
        Dim args As String() = Environment.GetCommandLineArgs().Skip(1).ToArray()
        Select Case RoleName()
            Case "dig" : Return DigTool.Run(args)
            Case "fping" : Return FPingTool.Run(args)
            Case "cmd" : Return CmdTool.Run(args)
            Case "sendkey" : Return SendKeyTool.Run(args)
        End Select
        Console.Error.WriteLine("Tools: copy this program as dig.exe, fping.exe, sendkey.exe or CMD.exe")
        Return 2
    End Function

    ' The running file's name without extension, lower-cased: "dig", "fping", "cmd" or "sendkey".
    ' The command line's name comes first because Mono gives the assembly's Location through
    ' symbolic links (a link dig.exe to Tools.exe has the Location Tools.exe).
    Private Function RoleName() As String
        For Each place As String In {Environment.GetCommandLineArgs()(0), Reflection.Assembly.GetEntryAssembly().Location}
            ' A Windows path such as c:\pridenor\bin\dig.exe is one file name here.
            Dim name As String = IO.Path.GetFileNameWithoutExtension(If(place, "")).ToLowerInvariant()
            name = name.Substring(name.LastIndexOf("\") + 1)
            If {"dig", "fping", "cmd", "sendkey"}.Contains(name) Then Return name
        Next
        Return ""
    End Function

    ' Starts a Linux program with the given arguments (each stays one argument), hands each line
    ' of its standard output to eachLine as it comes, and returns its exit code (-1 when it
    ' cannot be started). Standard error is passed through.
    Function RunTool(ByVal file As String, ByVal args As IEnumerable(Of String), ByVal eachLine As Action(Of String)) As Integer
        Try
            Dim info As New ProcessStartInfo(file, String.Join(" ", args.Select(AddressOf Quote)))
            info.UseShellExecute = False
            info.RedirectStandardOutput = True
            Using p As Process = Process.Start(info)
                Dim line As String = p.StandardOutput.ReadLine()
                While line IsNot Nothing
                    eachLine(line)
                    line = p.StandardOutput.ReadLine()
                End While
                p.WaitForExit()
                Return p.ExitCode
            End Using
        Catch ex As Exception
            Console.Error.WriteLine(file & ": " & ex.Message)
            Return -1
        End Try
    End Function

    ' Mono splits a command line the way a POSIX shell does, so single quotes keep any text as
    ' one argument; a single quote inside is closed, escaped and reopened.
    Private Function Quote(ByVal arg As String) As String
        Return "'" & arg.Replace("'", "'\''") & "'"
    End Function

End Module
