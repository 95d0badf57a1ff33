''' <summary>
''' Draws a decoded frame, a 24-bit .bmp file in a byte buffer as clsDecodeShow keeps it, into a
''' PictureBox at the box's size: whole or a zoomed part, with its title and time at the top, the
''' card text at the bottom and the motion rectangles (frame coordinates) in red. The dx* calls
''' keep the window handle, render id and pixel pointer that the Direct3D renderer took; the
''' picture is drawn with GDI+ here and handed to the box on the box's own thread.
''' </summary>
Public Class clsDibImage
    Private _Font As New Font(FontFamily.GenericSansSerif, 9.0F)

    Public Sub dxDrawDIB(ByVal pic As PictureBox, ByVal BmpBuff As Byte(), ByVal Title As String, ByVal TimeTxt As String, _
                         ByVal hWnd As IntPtr, ByVal dxId As IntPtr, ByVal lpBmpData As IntPtr, ByVal MotionRect() As Rectangle, _
                         ByVal CardTxt As String, ByVal TextColor As Integer, ByVal MotionPen As Pen)
        Show(pic, Render(pic, BmpBuff, Rectangle.Empty, MotionRect, MotionPen, Title, TimeTxt, CardTxt, TextColor))
    End Sub
    Public Sub dxDrawDIB(ByVal pic As PictureBox, ByVal BmpBuff As Byte(), ByVal Title As String, ByVal TimeTxt As String, _
                         ByVal hWnd As IntPtr, ByVal dxId As IntPtr, ByVal lpBmpData As IntPtr, ByVal CardTxt As String, ByVal TextColor As Integer)
        Show(pic, Render(pic, BmpBuff, Rectangle.Empty, Nothing, Nothing, Title, TimeTxt, CardTxt, TextColor))
    End Sub
    ''' <summary>
    ''' Shows only ZoomRect (frame coordinates) of the frame; an empty one or one off the frame shows
    ''' the whole frame.
    ''' </summary>
    Public Sub dxDrawDIBZoom(ByVal pic As PictureBox, ByVal BmpBuff As Byte(), ByVal Title As String, ByVal TimeTxt As String, _
                             ByVal hWnd As IntPtr, ByVal dxId As IntPtr, ByVal lpBmpData As IntPtr, ByVal MotionRect() As Rectangle, _
                             ByVal ZoomRect As Rectangle, ByVal CardTxt As String, ByVal TextColor As Integer)
        Show(pic, Render(pic, BmpBuff, ZoomRect, MotionRect, Nothing, Title, TimeTxt, CardTxt, TextColor))
    End Sub
    Public Sub DrawDIB(ByVal pic As PictureBox, ByVal BmpBuff As Byte(), ByVal Title As String, ByVal TimeTxt As String, ByVal CardTxt As String)
        Show(pic, Render(pic, BmpBuff, Rectangle.Empty, Nothing, Nothing, Title, TimeTxt, CardTxt, Color.White.ToArgb))
    End Sub
    ''' <summary>
    ''' Adds the rectangles, given in a w x h picture, to the picture the box shows.
    ''' </summary>
    Public Sub DrawMotionRect(ByVal pic As PictureBox, ByVal w As Integer, ByVal h As Integer, ByVal MotionRect() As Rectangle)
        OnBoxThread(pic, Sub()
                             If IsNothing(pic.Image) OrElse w <= 0 OrElse h <= 0 Then Return
                             Using g As Graphics = Graphics.FromImage(pic.Image)
                                 DrawRects(g, MotionRect, Nothing, Point.Empty, CSng(pic.Image.Width / w), CSng(pic.Image.Height / h))
                             End Using
                             pic.Invalidate()
                         End Sub)
    End Sub

    Private Function Render(ByVal pic As PictureBox, ByVal BmpBuff As Byte(), ByVal ZoomRect As Rectangle, ByVal MotionRect() As Rectangle, _
                            ByVal MotionPen As Pen, ByVal Title As String, ByVal TimeTxt As String, ByVal CardTxt As String, ByVal TextColor As Integer) As Bitmap
        Using ms As New IO.MemoryStream(BmpBuff), frame As New Bitmap(ms)
            Dim src As New Rectangle(0, 0, frame.Width, frame.Height)
            Dim part As Rectangle = Rectangle.Intersect(src, ZoomRect)
            If part.Width > 0 AndAlso part.Height > 0 Then src = part
            Dim sz As Size = pic.ClientSize
            If sz.Width <= 0 OrElse sz.Height <= 0 Then sz = src.Size
            Dim bmp As New Bitmap(sz.Width, sz.Height)
            Using g As Graphics = Graphics.FromImage(bmp), br As New SolidBrush(Color.FromArgb(TextColor))
                g.DrawImage(frame, New Rectangle(Point.Empty, sz), src, GraphicsUnit.Pixel)
                DrawRects(g, MotionRect, MotionPen, src.Location, CSng(sz.Width / src.Width), CSng(sz.Height / src.Height))
                g.DrawString(Title, _Font, br, 2, 2)
                g.DrawString(TimeTxt, _Font, br, 2, 2 + _Font.Height)
                If Not String.IsNullOrEmpty(CardTxt) Then g.DrawString(CardTxt, _Font, br, 2, sz.Height - _Font.Height - 2)
            End Using
            Return bmp
        End Using
    End Function

    Private Shared Sub DrawRects(ByVal g As Graphics, ByVal MotionRect() As Rectangle, ByVal MotionPen As Pen, ByVal origin As Point, ByVal sx As Single, ByVal sy As Single)
        If IsNothing(MotionRect) Then Return
        Using red As New Pen(Color.Red, 2)
            For Each r As Rectangle In MotionRect
                If Not r.IsEmpty Then
                    g.DrawRectangle(If(MotionPen, red), (r.X - origin.X) * sx, (r.Y - origin.Y) * sy, r.Width * sx, r.Height * sy)
                End If
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The new picture replaces (and frees) the one the box showed.
    ''' </summary>
    Private Shared Sub Show(ByVal pic As PictureBox, ByVal bmp As Bitmap)
        If Not OnBoxThread(pic, Sub()
                                    Dim old As Image = pic.Image
                                    pic.Image = bmp
                                    If Not IsNothing(old) Then old.Dispose()
                                End Sub) Then bmp.Dispose()
    End Sub

    ''' <summary>
    ''' Runs the job on the box's thread (at once while the box has no window yet). False when the
    ''' box's window is gone.
    ''' </summary>
    Private Shared Function OnBoxThread(ByVal pic As PictureBox, ByVal job As Action) As Boolean
        Try
            If pic.IsHandleCreated Then pic.BeginInvoke(job) Else job()
            Return True
        Catch ex As InvalidOperationException
            Return False
        End Try
    End Function
End Class
