' Stand-in for the Windows sendkey.exe that BSWScript's "shell" command starts as
' c:\pridenor\bin\sendkey.exe: it types its arguments, joined by spaces, into the focused
' window of the current DISPLAY with Debian's xdotool.
Module SendKeyTool

    Function Run(ByVal args As String()) As Integer
        Dim text As String = String.Join(" ", args)
        If text = "" Then Return 0
        Return RunTool("/usr/bin/xdotool", {"type", "--delay", "0", "--", text}, Sub(line) Console.WriteLine(line))
    End Function

End Module
