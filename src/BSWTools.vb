Module BSWTools
    ' Network samples taken since StartAverageDownload; UpdateNetworkGraph adds one each tick.
    Public AVGC As Integer = 0

    Sub KillIE()
        For Each p As Process In Process.GetProcessesByName("iexplore")
            Try
                p.Kill()
            Catch ex As Exception
            End Try
        Next
    End Sub

    Sub StartAverageDownload()
        AVGC = 0
    End Sub

    ''' <summary>
    ''' Mean download in kbit/s of the samples taken since StartAverageDownload, read from DataNet
    ''' (newest at 200); 0 before the first.
    ''' </summary>
    Function CalculateAverageDownload() As Double
        Dim n As Integer = Math.Min(AVGC, 200)
        If n <= 0 Then Return 0
        Dim acc As Double = 0
        For i As Integer = 201 - n To 200
            acc += BSWVars.DataNet(0, i)
        Next
        Return acc / n
    End Function

    ''' <summary>
    ''' Value of NAME=value in a string of ';'-separated pairs, or def when it is absent.
    ''' </summary>
    Function GetParameter(ByVal par As String, ByVal name As String, ByVal def As String) As String
        For Each pair As String In par.Split(";"c)
            Dim p As Integer = pair.IndexOf("=")
            If p > 0 AndAlso String.Equals(pair.Substring(0, p).Trim, name, StringComparison.OrdinalIgnoreCase) Then
                Return pair.Substring(p + 1).Trim
            End If
        Next
        Return def
    End Function
End Module
