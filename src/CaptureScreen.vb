' Captures screen rectangles into two bitmaps and compares them pixel by pixel to tell whether the
' screen changed. CaptureSource fills BMP1 and CaptureDestination fills BMP2. Shift copies BMP2
' over BMP1, so the newest capture becomes the baseline for the next comparison. Each compare
' method walks the same coordinates in both bitmaps, stops at the first pixel that differs beyond
' its tolerance and returns True when none do. Each one returns False if either bitmap is missing
' or too small.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices


Public Class CaptureScreen

    ''' <summary>
    ''' BMP1 holds the earlier capture and BMP2 the later one.
    ''' </summary>
    Public BMP1 As Bitmap
    Public BMP2 As Bitmap
    'Per recuperare un'immagine del desktop o di qualsiasi 
    'da windows libery GDI
    Public Declare Auto Function BitBlt Lib "GDI32.DLL" _
      (ByVal hdcDest As IntPtr, _
      ByVal nXDest As Integer, _
      ByVal nYDest As Integer, _
      ByVal nWidth As Integer, _
      ByVal nHeight As Integer, _
      ByVal hdcSrc As IntPtr, _
      ByVal nXSrc As Integer, _
      ByVal nYSrc As Integer, _
      ByVal dwRop As Integer) As Boolean

    Public Sub CaptureSource(ByVal Left As Long, ByVal Top As Long, ByVal Width As Long, ByVal Height As Long)
        Capture(1, Left, Top, Width, Height)
    End Sub
    Public Sub CaptureDestination(ByVal Left As Long, ByVal Top As Long, ByVal Width As Long, ByVal Height As Long)
        Capture(2, Left, Top, Width, Height)
    End Sub

    ''' <summary>
    ''' BMP1 gets its own copy, so disposing BMP2 in the next destination capture leaves BMP1
    ''' intact.
    ''' </summary>
    Public Sub Shift()
        BMP1 = BMP2.Clone
    End Sub

    ''' <summary>
    ''' Copies the screen rectangle at Left, Top into a new 32-bit bitmap and stores a clone in BMP1
    ''' (id 1) or BMP2 (id 2); any other id only captures. On failure the error is only logged.
    ''' </summary>
    Private Sub Capture(ByVal id As Integer, ByVal Left As Long, ByVal Top As Long, ByVal Width As Long, ByVal Height As Long)
        Try

            Dim bm As Bitmap
            Dim gr As Graphics
            bm = New Bitmap(Width, Height, PixelFormat.Format32bppArgb)
            gr = Graphics.FromImage(bm) 'bm
            gr.CopyFromScreen(Left, Top, 0, 0, New Size(Width, Height))
            ' The capture it replaces is released.
            If id = 1 Then
                If BMP1 IsNot Nothing Then BMP1.Dispose()
                BMP1 = bm.Clone
            End If
            If id = 2 Then
                If BMP2 IsNot Nothing Then BMP2.Dispose()
                BMP2 = bm.Clone
            End If

            gr.Dispose()
            gr = Nothing
            bm.Dispose()

        Catch ex As Exception
            BSWError.WriteError("CaptureScreen", ex.Message)
        End Try
    End Sub

    'Comparación de los bmp1 y bmp2
    'verifica los pixeles de las imagenes
    Public Function Compare(ByVal discard As Integer) As Boolean

        Try

            Dim Unchanged As Boolean = True

            For w As Integer = 0 To BMP1.Width - 1 - discard
                For h As Integer = 0 To BMP2.Height - 1 - discard
                    If BMP1.GetPixel(w, h) <> BMP2.GetPixel(w, h) Then
                        Unchanged = False
                        Exit For
                    End If
                Next
                If Not Unchanged Then Exit For
            Next
            Return Unchanged
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Checks the red channel only and counts a pixel as changed when the values differ by more
    ''' than 70: 200 against 120 is 80 apart and counts, while 200 against 150 does not. CInt keeps
    ''' the subtraction out of Byte arithmetic, where a negative result would overflow.
    ''' </summary>
    Public Function Compare2(ByVal discard As Integer) As Boolean
        Dim Unchanged As Boolean = True
        Try
            For w As Integer = 0 To BMP1.Width - 1 - discard
                For h As Integer = 0 To BMP2.Height - 1 - discard
                    Dim px As Color = BMP1.GetPixel(w, h)
                    Dim px2 As Color = BMP2.GetPixel(w, h)
                    Dim dif As Double = CInt(px.R) - px2.R
                    If px.R <> px2.R And Math.Abs(dif) > 70 Then
                        Unchanged = False
                        Exit For
                    End If
                Next
                If Not Unchanged Then Exit For
            Next
        Catch ex As Exception
            Unchanged = False
        End Try
        Return Unchanged
    End Function

    ''' <summary>
    ''' Checks only the top-left maxt by maxt square with Compare2's red-only rule, so maxt 10
    ''' checks 100 pixels.
    ''' </summary>
    Public Function CompareT(ByVal maxt As Integer) As Boolean


        Try

            Dim Unchanged As Boolean = True

            For w As Integer = 0 To maxt - 1
                For h As Integer = 0 To maxt - 1
                    Dim px As Color = BMP1.GetPixel(w, h)
                    Dim px2 As Color = BMP2.GetPixel(w, h)

                    Dim dif As Double = CInt(px.R) - px2.R
                    If px.R <> px2.R And Math.Abs(dif) > 70 Then
                        Unchanged = False
                        Exit For
                    End If
                Next
                If Not Unchanged Then Exit For
            Next
            Return Unchanged
        Catch ex As Exception
        End Try

    End Function


    ''' <summary>
    ''' Shows clones, so the picture boxes hold images separate from BMP1 and BMP2, which later
    ''' captures dispose. DoEvents lets the form repaint.
    ''' </summary>
    Public Sub Display()
        BSW.PictureBox1.Visible = True
        BSW.PictureBox2.Visible = True
        ' The images shown before are released.
        If BSW.PictureBox1.Image IsNot Nothing Then BSW.PictureBox1.Image.Dispose()
        If BSW.PictureBox2.Image IsNot Nothing Then BSW.PictureBox2.Image.Dispose()
        BSW.PictureBox1.Image = BMP1.Clone
        BSW.PictureBox2.Image = BMP2.Clone
        Application.DoEvents()
        BSWScript.Sleep(1)
    End Sub
    ''' <summary>
    ''' Compares whole packed ARGB values, so the tolerance of 70 only fits the blue byte. With the
    ''' other channels equal, blue 50 apart gives 50 and passes, while green 1 apart gives 256 and
    ''' counts as a change. DiscardFrom trims the left and top edges, and DiscardTo the right and
    ''' bottom.
    ''' </summary>
    Public Function CompareAB(ByVal DiscardFrom As Integer, ByVal DiscardTo As Integer) As Boolean
        Dim Unchanged As Boolean = True
        Try
            For w As Integer = DiscardFrom To BMP1.Width - 1 - DiscardTo
                For h As Integer = DiscardFrom To BMP2.Height - 1 - DiscardTo
                    Dim px As Color = BMP1.GetPixel(w, h)
                    Dim px2 As Color = BMP2.GetPixel(w, h)
                    Dim dif As Double = px.ToArgb - px2.ToArgb
                    If Math.Abs(dif) > 70 Then
                        Unchanged = False
                        Exit For
                    End If
                Next
                If Not Unchanged Then Exit For
            Next
        Catch ex As Exception
            Unchanged = False
        End Try
        Return Unchanged

    End Function

    'compara 3 canales, rojo, verde y azul
    Public Function Compare3(ByVal discard As Integer) As Boolean


        Dim Unchanged As Boolean = True

        Try
            For w As Integer = discard To BMP1.Width - 1 - discard
                For h As Integer = discard To BMP2.Height - 1 - discard
                    Dim px As Color = BMP1.GetPixel(w, h)
                    Dim px2 As Color = BMP2.GetPixel(w, h)
                    If (Math.Abs(CInt(px.R) - px2.R) > 120) Or (Math.Abs(CInt(px.G) - px2.G) > 120) Or (Math.Abs(CInt(px.B) - px2.B) > 120) Then
                        Unchanged = False
                        Exit For
                    End If
                Next
                If Not Unchanged Then Exit For
            Next
        Catch ex As Exception
            Unchanged = False
        End Try

        Return Unchanged

    End Function

End Class
