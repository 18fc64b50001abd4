Module BSWScript

    Private path As String = "c:\pridenor\bin\sendkey.exe "
    Public REDBOXL As Integer = 20
    Public REDBOXT As Integer = 20
    Public REDBOXW As Integer = 50
    Public REDBOXH As Integer = 50

    ' * Send n Tabs to the active window
    Public Sub TAB(ByVal n As Integer)

        For j As Integer = 1 To n
            Tecla("{TAB}")
        Next

    End Sub

    '* Send keys to the active window, then wait ntime seconds
    Private Sub Tecla(ByVal s As String, Optional ByVal ntime As Integer = 1)
        SendKeys.Send(s)
        Sleep(ntime)
    End Sub

    '* Move the browser by x,y and shrink it by the same amount
    Private Sub MoveWEB(ByRef web As WebBrowser, ByVal x As Integer, ByVal y As Integer)
        web.Left += x
        web.Top += y
        web.Width -= x
        web.Height -= y
    End Sub

    '* Wait until the page contains the text (45 seconds at most)
    Public Function WaitForString(ByRef w As WebBrowser, ByVal str As String, Optional ByVal delay As Integer = 0) As Boolean
        Dim fsuccess As Boolean
        Dim fwait As Boolean = True
        BSW.DSLEEP.Text = "Wait for " & str
        Dim swx As Stopwatch = New Stopwatch
        swx.Start()
        fsuccess = True
        Do While fwait
            Try
                If w.DocumentText.ToLower.Contains(str.ToLower) Then
                    fwait = False
                End If
                If (swx.ElapsedMilliseconds / 1000) > 45 Then
                    fwait = False
                    fsuccess = False
                End If
            Catch ex As Exception
            End Try
            Application.DoEvents()
        Loop
        BSW.DSLEEP.Text = " "
        If delay <> 0 And fsuccess Then
            Sleep(delay)
        End If
        Return fsuccess
    End Function

    '* Sleep updating Wait time label
    Public Sub Sleep(ByVal n As Integer)

        Dim swx As Stopwatch = New Stopwatch
        swx.Start()

        Do While (swx.ElapsedMilliseconds / 1000) < n
            BSW.DSLEEP.Text = Math.Round(n - (swx.ElapsedMilliseconds / 1000), 0).ToString
            Application.DoEvents()
        Loop
        BSW.DSLEEP.Text = " "

    End Sub

    '* Place 4 boxes to cover an area of the screen
    Private Sub Protect(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer)
        BSW.P1.Left = x1
        BSW.P1.Top = y1
        BSW.P1.Width = x2
        BSW.P1.Height = y2
        BSW.P1.Visible = True
        BSW.P2.Left = x1
        BSW.P2.Top = y1
        BSW.P2.Width = x2
        BSW.P2.Height = y2
        BSW.P2.Visible = True
        BSW.P3.Left = x1
        BSW.P3.Top = y1
        BSW.P3.Width = x2
        BSW.P3.Height = y2
        BSW.P3.Visible = True
        BSW.P4.Left = x1
        BSW.P4.Top = y1
        BSW.P4.Width = x2
        BSW.P4.Height = y2
        BSW.P4.Visible = True
    End Sub

    Public Sub ShowRedBox(ByVal x1, ByVal y1, ByVal x2, ByVal y2)
        '* Red box around location
        BSW.boxT.Visible = True
        BSW.boxB.Visible = True
        BSW.boxL.Visible = True
        BSW.boxR.Visible = True
        BSW.boxT.BringToFront()
        BSW.boxB.BringToFront()
        BSW.boxL.BringToFront()
        BSW.boxR.BringToFront()
        BSW.boxT.Left = x1 - 1
        BSW.boxT.Top = y1 - 1
        BSW.boxT.Width = x2 + 1
        BSW.boxL.Left = x1 - 1
        BSW.boxL.Top = y1 - 1
        BSW.boxL.Height = y2 + 1
        BSW.boxR.Left = x1 + x2
        BSW.boxR.Top = y1 - 1
        BSW.boxR.Height = y2 + 2
        BSW.boxB.Left = x1 - 1
        BSW.boxB.Top = y1 + y2
        BSW.boxB.Width = x2 + 3
        '* End red box
    End Sub

    Public Sub HideRedBox()
        '* Remove red box
        BSW.boxT.Visible = False
        BSW.boxB.Visible = False
        BSW.boxL.Visible = False
        BSW.boxR.Visible = False
    End Sub


    Public Function RunScript(ByVal scr As String) As Boolean
        If scr = "" Then Return True
        Dim commands() As String
        Dim words() As String
        Dim sline, st1 As String
        Dim fsuccess As Boolean = True
        Dim j As Integer
        Dim rndNum As Double = Rnd(100000)

        '* {rnd} generate random number
        scr = scr.Replace("{rnd}", rndNum.ToString)
        scr = scr.Replace("{RND}", rndNum.ToString)

        scr = scr.Trim
        Do While scr.Contains("  ")
            scr = scr.Replace("  ", " ")
        Loop

        Try
            commands = scr.Split(";")
            For Each sline In commands 'lines
                st1 = sline.Replace(vbCr, "").Replace(vbLf, "")
                words = st1.Split(" ")
                '* COMMANDS *
                BSW.DSLEEP.Text = words(0).Trim

                Select Case words(0).Trim.ToLower

                    Case "tab"          '* key 					 tabs, time*
                        TAB(words(1).Trim)

                    Case "write"        '* key 					 sendkeys, time*
                        Tecla(words(2).Trim, words(1).Trim)

                    Case "sleep"        '* key                      time 
                        Sleep(words(1).Trim)

                    Case "navigate"     '* key 				     time, url*
                        BSW.WebBrowser1.Navigate(words(2).Trim) : Sleep(words(1).Trim)

                    Case "shell"

                        Dim s As String = ""
                        For j = 1 To words.Length - 1
                            s += words(j).Trim & " "
                        Next
                        Shell(path & s, AppWinStyle.Hide)

                    Case "waitfor"      '* key                time, string expected 
                        fsuccess = fsuccess And WaitForString(BSW.WebBrowser1, words(2).Trim, words(1).Trim)
                    Case "moveweb"      '* key                time, x, y      Display location
                        MoveWEB(BSW.WebBrowser1, words(2).Trim, words(3).Trim) : Sleep(words(1).Trim)
                    Case "webhide"
                        If words.Length > 2 Then
                            If words(2).ToLower = "dock" Then

                                BSW.WebBrowser1.Dock = DockStyle.Fill
                            Else
                                BSW.WebBrowser1.Dock = DockStyle.None
                                BSW.WebBrowser1.Left = words(2).Trim
                                BSW.WebBrowser1.Top = words(3).Trim
                                Try
                                    BSW.WebBrowser1.Width = words(4).Trim
                                    BSW.WebBrowser1.Height = words(5).Trim
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                        BSW.WebBrowser1.Visible = False : Sleep(words(1).Trim)
                    Case "webshow"

                        If words.Length > 2 Then
                            If words(2).ToLower = "dock" Then
                                BSW.WebBrowser1.Dock = DockStyle.Fill
                            Else
                                BSW.WebBrowser1.Dock = DockStyle.None
                                BSW.WebBrowser1.Left = words(2).Trim
                                BSW.WebBrowser1.Top = words(3).Trim
                                Try
                                    BSW.WebBrowser1.Width = words(4).Trim
                                    BSW.WebBrowser1.Height = words(5).Trim
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                        BSW.WebBrowser1.Visible = True : Sleep(words(1).Trim)

                    Case "click"        '* key                time, x, y        Click Mouse in position x,y    

                        If words.Length > 2 Then
                            MoveMouse(words(2).Trim, words(3).Trim)
                            Application.DoEvents()
                            SetCursor(words(2).Trim, words(3).Trim)
                            Application.DoEvents()
                        End If
                        LeftClick()
                        Application.DoEvents()
                        Sleep(words(1).Trim)

                    Case "movemouse"    '* key                time, x, y        Move Mouse location x,y    
                        Application.DoEvents()
                        MoveMouse(words(2).Trim, words(3).Trim)
                        Application.DoEvents()
                        SetCursor(words(2).Trim, words(3).Trim)
                        Application.DoEvents()
                        Sleep(words(1).Trim)

                    Case "analyse"      '* key                time,x,y,w,h    Capture a rectangle starting at x,y with size w,h                  
                        REDBOXL = words(2).Trim
                        REDBOXT = words(3).Trim
                        Try
                            REDBOXW = words(4).Trim
                            REDBOXH = words(5).Trim
                        Catch ex As Exception
                        End Try

                        ShowRedBox(REDBOXL, REDBOXT, REDBOXW, REDBOXH)
                        Sleep(words(1).Trim)

                    Case "wait"         '* key                number SEC        WAIT
                        Sleep(words(1).Trim)

                    Case "text"         '* key                time, Insert text and tabulate
                        Dim stx As String = JoinString(words, 2)
                        Clipboard.SetText(stx)

                        SendKeys.Send("^v")
                        Sleep(words(1).Trim)

                    Case "teclear"      '* key                time, key, text   Write key by key the text with an interval 
                        Dim stx As String = JoinString(words, 3)
                        Dim tint As Integer = words(2).Trim

                        ' Characters that SendKeys reads as codes are sent in braces, as themselves.
                        For j = 0 To stx.Length - 1
                            SendKeys.Send(If("+^%~{}()[]".Contains(stx(j)), "{" & stx(j) & "}", stx(j)))
                            Sleep(tint)
                        Next
                        Sleep(words(1).Trim)


                    Case "movescrollbar" '* key                movescrollbar X,Y  
                        MoveScrollbar(CInt(words(1).Trim), CInt(words(2).Trim))

                    Case Else
                        '* Nothing
                        Sleep(0)

                End Select
            Next
        Catch ex As Exception
            fsuccess = False
            BSW.DSLEEP.Text = ex.Message
        End Try


        Return fsuccess
    End Function

    Public Function JoinString(ByVal arreglo() As String, ByVal PosInitial As Integer) As String

        Dim inQuotes As Boolean = False
        Dim stx As String = ""
        For k As Integer = PosInitial To arreglo.Length - 1
            Dim s As String = arreglo(k)
            For i As Integer = 0 To s.Length - 1
                If s(i) = "'" And Not inQuotes Then
                    inQuotes = True
                ElseIf s(i) <> "'" And inQuotes Then
                    stx &= s(i)
                ElseIf s(i) = "'" And inQuotes Then
                    inQuotes = False
                    Return stx
                End If

            Next
            If inQuotes Then stx &= " "
        Next

        Return ""
    End Function

    Public Sub MoveScrollbar(ByVal X As String, ByVal Y As String)
        '* Scroll the browser page to position X,Y
        BSW.WebBrowser1.Document.Window.ScrollTo(X, Y)
    End Sub

End Module
