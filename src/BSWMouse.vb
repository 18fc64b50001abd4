Module BSWMouse
    ''' <summary>
    ''' Puts the pointer and clicks. The pointer moves with Cursor.Position; the click is made by
    ''' xdotool on the program's display, as no Windows DLL is to be had.
    ''' </summary>
    Sub SetCursor(ByVal x As Integer, ByVal y As Integer)
        Cursor.Position = New Point(x, y)
    End Sub

    Sub MoveMouse(ByVal x As Integer, ByVal y As Integer)
        SetCursor(x, y)
    End Sub

    Sub LeftClick()
        Try
            Process.Start("xdotool", "click 1").WaitForExit()
        Catch ex As Exception
            BSWError.WriteError("LeftClick", ex.Message)
        End Try
    End Sub

    Sub DoClick(ByVal x As Integer, ByVal y As Integer)
        SetCursor(x, y)
        LeftClick()
    End Sub
End Module
