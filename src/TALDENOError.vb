''' <summary>
''' Appends timestamped "function=message" lines to log files under c:\pridenor. WriteError writes
''' to a single error.log and shows a failure only when DevEnv is set. WriteLog writes to a daily
''' file in LogPridenor and creates that folder first. Each WriteLog call then overwrites wg.log
''' with the current time, so that file holds only the time of the most recent log call.
''' </summary>
Module BSWError
    Sub WriteError(ByVal fnc As String, ByVal msg As String)
        Try
            Dim fichero As String = "c:\pridenor\error.log"
            Dim escritor As New System.IO.StreamWriter(fichero, True)
            escritor.WriteLine(Now.ToString & ":" & fnc & "=" & msg)
            escritor.Close()
        Catch ex As Exception
            If DevEnv Then MessageBox.Show(ex.Message)


        End Try
    End Sub
    Sub WriteLog(ByVal fnc As String, ByVal msg As String)
        Try
            FolderLogPridenor()
            ' Month and day are padded to two digits, so month 3 and day 7 end in "0307.log", and
            ' the file names sort by date.
            Dim today As String = "log." & Now.Year.ToString & Now.Month.ToString.PadLeft(2, "0") & Now.Day.ToString.PadLeft(2, "0") & ".log"
            Dim fichero As String = "c:\pridenor\LogPridenor\" & today
            Dim escritor As New System.IO.StreamWriter(fichero, True)
            escritor.WriteLine(Now.ToString & ":" & fnc & "=" & msg)
            escritor.Close()
        Catch ex As Exception

        End Try

        ' This runs outside the Try, so wg.log is refreshed even when the daily write failed.
        WriteStateLog()


    End Sub

    Private Sub FolderLogPridenor()
        If System.IO.Directory.Exists("c:\pridenor\LogPridenor") = False Then
            System.IO.Directory.CreateDirectory("c:\pridenor\LogPridenor")
        End If
    End Sub

    Sub WriteStateLog()
        Try
            Dim fichero As String = "c:\pridenor\wg\wg.log"
            ' Passing False truncates the file; a missing wg folder makes the write fail, and that
            ' failure is ignored.
            Dim escritor As New System.IO.StreamWriter(fichero, False)
            escritor.WriteLine(Now.ToString())
            escritor.Close()

        Catch ex As Exception

        End Try
    End Sub
End Module
