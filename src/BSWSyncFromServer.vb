Module BSWSyncFromServer
    ''' <summary>
    ''' Fetches the configuration from the QoE server into c:\pridenor\pridenor.ini and reads the
    ''' serial from it; the last saved file serves when the server does not answer. After a
    ''' successful fetch the posts saved in c:\pridenor\POST are sent again.
    ''' </summary>
    Sub SYNC()
        Dim fetched As Boolean = False
        Try
            Dim client As New MyWebClient(10000)
            Dim data As String = client.DownloadString(BSWVars.ServerSEC & "/api/getData/" & BSWVars.APPGUID)
            If data.Trim <> "" Then
                IO.File.WriteAllText("c:\pridenor\pridenor.ini", data)
                fetched = True
            End If
        Catch ex As Exception
            BSWError.WriteError("SYNC", ex.Message)
        End Try
        BSWVars.Serial = BSWVars.INI.GetString("MAIN", "SERIAL", BSWVars.Serial)
        BSWVars.BMONITORID = BSWVars.INI.GetString("MAIN", "BMONITORID", BSWVars.BMONITORID)
        BSWVars.SERIE = BSWVars.INI.GetString("MAIN", "SERIE", BSWVars.SERIE)
        BSW.SSYNC.Text = BSWVars.Serial
        BSWError.WriteLog("SYNC", BSWVars.Serial)
        If fetched Then BSWPostData.RetryPost()
    End Sub

    ''' <summary>
    ''' Waits the seconds with the window responsive, showing the status, then syncs.
    ''' </summary>
    Sub WaitPing(ByVal seconds As Integer, ByVal status As String)
        BSW.ActionStatus.Text = status
        BSWScript.Sleep(seconds)
        SYNC()
    End Sub
End Module
