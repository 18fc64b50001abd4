' Stand-in for the Windows dig.exe (ISC BIND's dig) that CalculateDNS starts as
' c:\pridenor\bin\dig.exe: it runs Debian's dig with the same arguments and prints its output
' with CR LF line ends, so "Query time: N msec" ends at a CR.
Module DigTool

    Function Run(ByVal args As String()) As Integer
        Return RunTool("/usr/bin/dig", args, Sub(line) Console.WriteLine(line))
    End Function

End Module
