Partial Public Class clsDecodeShow
    ''' <summary>
    ''' Each wheel notch up cuts _ganStep of the frame's width and height off the big view's part
    ''' (down gives it back, up to 90% off); the frame point under the mouse stays under it. Back at
    ''' 0 the view shows the whole frame again.
    ''' </summary>
    Private Sub GetZoomRect(ByVal pic As PictureBox, ByVal e As MouseEventArgs, ByVal w As Integer, ByVal h As Integer)
        Dim box As Size = pic.ClientSize
        If w <= 0 OrElse h <= 0 OrElse box.Width <= 0 OrElse box.Height <= 0 Then Return
        _gan = CSng(Math.Round(Math.Min(0.9, Math.Max(0.0, _gan + Math.Sign(e.Delta) * _ganStep)), 2))
        If _gan = 0 Then
            Zoom1X()
            Return
        End If
        Dim cur As Rectangle = If(_ZoomRect.Width > 0 AndAlso _ZoomRect.Height > 0, _ZoomRect, New Rectangle(0, 0, w, h))
        Dim zw As Integer = CInt(w * (1 - _gan)), zh As Integer = CInt(h * (1 - _gan))
        Dim x As Integer = CInt(cur.X + e.X * (cur.Width - zw) / box.Width)
        Dim y As Integer = CInt(cur.Y + e.Y * (cur.Height - zh) / box.Height)
        _ZoomRect = New Rectangle(Math.Max(0, Math.Min(w - zw, x)), Math.Max(0, Math.Min(h - zh, y)), zw, zh)
        _ZoomTxt = String.Format("  x{0:0.00}", 1 / (1 - _gan))
    End Sub

    ''' <summary>
    ''' The big view shows the whole frame.
    ''' </summary>
    Private Sub Zoom1X()
        _gan = 0
        _ZoomRect = New Rectangle(0, 0, defPic_W, defPic_H)
        _ZoomTxt = ""
    End Sub
End Class
