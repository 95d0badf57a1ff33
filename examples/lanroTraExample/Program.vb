''' <summary>
''' Opens app.db (beside the program) with an AlarmLog table, adds three alarm logs and prints the
''' first and last alarm times and the days with alarms; then plays the camera stand-in's H.264
''' clip (176x144, 5 fps) three times through clsDecodeShow in a window, with a motion rectangle
''' from the tenth frame of each pass, and closes. The mouse wheel over the picture zooms.
''' </summary>
Module Program
    <STAThread>
    Sub Main()
        Dim tables As New Dictionary(Of String, String) From {{"AlarmLog", "CREATE TABLE AlarmLog ([StartTime] DATETIME, [RecFile] TEXT, [ChNo] INTEGER);"}}
        Using db As New clsSQLite(tables)
            For Each t As DateTime In {Now.AddDays(-2), Now.AddHours(-1), Now}
                Dim cmd As New SQLiteCommand("INSERT INTO AlarmLog (StartTime, RecFile, ChNo) VALUES (@t, @f, 1)")
                cmd.Parameters.AddWithValue("@t", t)
                cmd.Parameters.AddWithValue("@f", t.ToString("yyyyMMdd_HHmmss") & ".avi")
                db.db_ExecuteNonQuery(cmd)
            Next
            Console.WriteLine("Alarms from {0} to {1}", db.QryAlmLogMinDate, db.QryAlmLogMaxDate)
            Console.WriteLine("Days with alarms this week: " & String.Join(", ", db.QryAlmLogsOfRange(Today.AddDays(-6), Today).Select(Function(d) d.ToString("yyyy-MM-dd"))))
        End Using

        Dim frames As List(Of Byte()) = ClipFrames(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "clip.h264"))
        Dim motion() As Rectangle = {New Rectangle(60, 50, 50, 40), Rectangle.Empty, Rectangle.Empty, Rectangle.Empty}
        Dim pic As New PictureBox With {.Dock = DockStyle.Fill}
        Dim frm As New Form With {.Text = "lanroTra: channel 1", .ClientSize = New Size(352, 288)}
        frm.Controls.Add(pic)
        Dim show As New clsDecodeShow(1) With {.picName = "CH1"}
        Dim n As Integer = 0
        Dim tmr As New Timer With {.Interval = 200}
        AddHandler tmr.Tick, Sub()
                                 If n = 3 * frames.Count Then
                                     tmr.Stop()
                                     frm.Close()
                                     Return
                                 End If
                                 Dim i As Integer = n Mod frames.Count
                                 show.AddFrameQueue(New clsDecodeShow.clsPicShowData(frames(i), 176, 144, If(i >= 10, motion, Nothing), Now, False, ""))
                                 n += 1
                             End Sub
        AddHandler frm.Shown, Sub()
                                  show.picBig = pic
                                  tmr.Start()
                              End Sub
        Application.Run(frm)
        show.Dispose()
        Console.WriteLine("{0} frames decoded and shown", n)
    End Sub

    ''' <summary>
    ''' The pictures of an H.264 stream: each from its parameter sets or slice up to the next picture.
    ''' </summary>
    Private Function ClipFrames(ByVal path As String) As List(Of Byte())
        Dim d() As Byte = IO.File.ReadAllBytes(path)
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
End Module
