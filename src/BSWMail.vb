Module BSWMail
    ''' <summary>
    ''' Test M: sends one message for each mail entry and reports TMO and TIM, the seconds the
    ''' send took, or TMO 1 when it failed or timed out.
    ''' </summary>
    Sub Start()
        For i As Integer = 1 To 100
            Dim smtp As String = getItemString("MAIL", i, "SMTP", "")
            If smtp = "" Then Continue For
            BSWFillData.fillHeader("MAIL", i)
            Dim w As Stopwatch = Stopwatch.StartNew()
            Try
                Dim hostPort() As String = smtp.Split(":"c)
                Dim client As New System.Net.Mail.SmtpClient(hostPort(0), If(hostPort.Length > 1, CInt(hostPort(1)), 25))
                client.Timeout = getItemInteger("MAIL", i, "WAITTIME", 30) * 1000
                Dim user As String = getItemString("MAIL", i, "USR", "")
                If user <> "" Then client.Credentials = New System.Net.NetworkCredential(user, getItemString("MAIL", i, "PWD", ""))
                client.Send(getItemString("MAIL", i, "FROM", ""), getItemString("MAIL", i, "TO", ""), "QoE mail test", "QoE mail test " & Now.ToString)
                BSWFillData.fillRow("TMO", 0)
                BSWFillData.fillRow("TIM", w.Elapsed.TotalSeconds)
            Catch ex As Exception
                BSWError.WriteError("Mail", ex.Message)
                BSWFillData.fillRow("TMO", 1)
            End Try
        Next
        BSWPostData.PostData()
        BSWVars.TestRunning = False
    End Sub
End Module
