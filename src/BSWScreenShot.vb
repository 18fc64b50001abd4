' Captures the whole primary screen into a new bitmap, sized to the screen bounds, by copying from
' the top-left corner.
Imports System.Drawing.Imaging

Module BSWScreenShot

    Private Sub getScreenShot(control As System.Windows.Forms.Control, nameData As String)
        Dim sizeScreen As Size = Screen.PrimaryScreen.Bounds.Size
        Dim bmp As New Bitmap(sizeScreen.Width, sizeScreen.Height)

        Dim g As Graphics = Graphics.FromImage(bmp)
        g.CopyFromScreen(0, 0, 0, 0, sizeScreen)
    End Sub

End Module
