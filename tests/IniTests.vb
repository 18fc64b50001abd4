''' <summary>
''' Checks BSWCINI against a rules file rewritten on each run. The test reads values, writes through
''' the same object, reads them back, and then bumps a counter twice.
''' </summary>
Public Class IniTests
    ''' <summary>
    ''' Sections and keys match without regard to case or surrounding spaces; missing keys and
    ''' non-numbers give the default; a write keeps the file's other lines; counterAdd counts.
    ''' </summary>
    <Fact>
    Public Sub IniFileRules()
        Probe.Run(Sub()
                      ' The file has a leading comment line, a key padded with spaces and a second
                      ' section that also holds SERIAL, so a lookup has to stop at its own
                      ' section.
                      File.WriteAllText("c:\pridenor\rules.ini", "; comment" & vbCrLf & "[Main]" & vbCrLf & " Serial = D3 " & vbCrLf & "NUM=12" & vbCrLf & "TXT=abc" & vbCrLf & "[OTHER]" & vbCrLf & "SERIAL=X" & vbCrLf)
                      Dim ini As New BSWCINI
                      ' Both the section and the key carry stray spaces and different case, yet
                      ' they must match [Main] and Serial.
                      Assert.Equal("D3", ini.GetStringFrom("rules", " MAIN", "serial ", "-"))
                      Assert.Equal("X", ini.GetStringFrom("rules", "OTHER", "SERIAL", "-"))
                      Assert.Equal("-", ini.GetStringFrom("rules", "MAIN", "MISSING", "-"))
                      Assert.Equal("-", ini.GetStringFrom("rules", "NOSECTION", "SERIAL", "-"))
                      Assert.Equal(12, ini.GetIntegerFrom("rules", "MAIN", "NUM", -1))
                      ' "abc" is not a number, so the default -1 comes back.
                      Assert.Equal(-1, ini.GetIntegerFrom("rules", "MAIN", "TXT", -1))

                      ' Lowercase "main" must update the existing TXT line rather than add a
                      ' section.
                      ini.WriteStringTo("rules", "main", "TXT", "new")
                      ini.WriteIntegerTo("rules", "OTHER", "ADDED", 5)
                      ini.WriteStringTo("rules", "THIRD", "K", "v")
                      Assert.Equal("new", ini.GetStringFrom("rules", "MAIN", "TXT", "-"))
                      Assert.Equal("D3", ini.GetStringFrom("rules", "MAIN", "SERIAL", "-"))
                      Assert.Equal(5, ini.GetIntegerFrom("rules", "OTHER", "ADDED", -1))
                      Assert.Equal("X", ini.GetStringFrom("rules", "OTHER", "SERIAL", "-"))
                      Assert.Equal("v", ini.GetStringFrom("rules", "THIRD", "K", "-"))
                      ' The leading comment line has to survive all three writes.
                      Assert.StartsWith("; comment", File.ReadAllText("c:\pridenor\rules.ini"))

                      ' The counter keeps what earlier runs left, so the expected value is
                      ' relative to it.
                      Dim before As Integer = ini.GetIntegerFrom("counter", "COUNTER", "RULES", 0)
                      ini.counterAdd("RULES")
                      ini.counterAdd("RULES")
                      ' The value is read by full path while counterAdd got only the key, so
                      ' counterAdd must write c:\pridenor\counter.ini under COUNTER.
                      Assert.Equal(before + 2, ini.GetIntegerFrom("c:\pridenor\counter.ini", "COUNTER", "RULES", 0))
                  End Sub)
    End Sub
End Class
