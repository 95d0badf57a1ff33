''' <summary>
''' clsDecodeShow decodes a channel's H.264 frames (clip.h264: 176x144, colour test pattern) and
''' draws them with the motion rectangles into its boxes.
''' </summary>
Public Class clsDecodeShowTests
    ''' <summary>
    ''' The clip's pictures: each from its parameter sets or slice up to the next picture.
    ''' </summary>
    Private Shared Function ClipFrames() As List(Of Byte())
        Dim d() As Byte = IO.File.ReadAllBytes(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "clip.h264"))
        Dim frames As New List(Of Byte()), start As Integer = 0, hasSlice As Boolean = False
        For i As Integer = 0 To d.Length - 4
            If d(i) = 0 AndAlso d(i + 1) = 0 AndAlso d(i + 2) = 1 Then
                Dim t As Integer = d(i + 3) And &H1F
                If hasSlice AndAlso (t = 1 OrElse t = 5 OrElse t = 6 OrElse t = 7 OrElse t = 9) Then
                    Dim s As Integer = If(d(i - 1) = 0, i - 1, i) ' a 4-byte start code
                    frames.Add(d.Skip(start).Take(s - start).ToArray)
                    start = s
                    hasSlice = False
                End If
                hasSlice = hasSlice OrElse t = 1 OrElse t = 5
            End If
        Next
        frames.Add(d.Skip(start).ToArray)
        Return frames
    End Function

    Private Shared Function IsRed(ByVal pic As PictureBox, ByVal x As Integer, ByVal y As Integer) As Boolean
        Dim c As Color = CType(pic.Image, Bitmap).GetPixel(x, y)
        Return c.R > 200 AndAlso c.G < 60 AndAlso c.B < 60
    End Function

    <Fact>
    Public Sub DecodesFramesIntoTheBoxesWithMotionRects()
        Dim motion() As Rectangle = {New Rectangle(40, 40, 60, 40), Rectangle.Empty, Rectangle.Empty, Rectangle.Empty}
        Using frm As New Form, live As New PictureBox With {.Size = New Size(176, 144)},
              setup As New PictureBox With {.Size = New Size(352, 288), .Top = 150}, show As New clsDecodeShow(1)
            frm.ClientSize = New Size(360, 440)
            frm.Controls.AddRange({live, setup})
            frm.Show()
            show.picName = "CH1"
            show.PicBox = live
            show.picSetup = setup
            For Each f As Byte() In ClipFrames()
                show.AddFrameQueue(New clsDecodeShow.clsPicShowData(f, 176, 144, motion, Now, False, "card"))
            Next
            ' Drawn when the left edges of the rectangle are red: at frame size in the live box, at
            ' twice the CIF size in the setup box.
            Dim sw As Stopwatch = Stopwatch.StartNew
            Do Until (live.Image IsNot Nothing AndAlso setup.Image IsNot Nothing AndAlso IsRed(live, 40, 60) AndAlso IsRed(setup, 80, 120)) _
                     OrElse sw.ElapsedMilliseconds > 10000
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            Loop
            Assert.True(IsRed(live, 40, 60) AndAlso IsRed(setup, 80, 120))
            ' The decoded test pattern fills the box: many colours, not a blank buffer.
            Dim img As Bitmap = CType(live.Image, Bitmap)
            Dim colours As New HashSet(Of Integer)
            For y As Integer = 50 To 140 Step 10
                For x As Integer = 110 To 170 Step 6
                    colours.Add(img.GetPixel(x, y).ToArgb And &HE0E0E0)
                Next
            Next
            Assert.True(colours.Count >= 4, colours.Count & " colours")
        End Using
    End Sub
End Class
