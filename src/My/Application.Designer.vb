Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.Pridenor.BSW
        End Sub
    End Class
End Namespace
