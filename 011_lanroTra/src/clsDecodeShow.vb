' Decodes queued H.264 frames for one channel on a background thread and draws each decoded bitmap
' into up to three picture boxes: a main view, an enlarged zoomable view and a setup view.
' Assigning a picture box starts the codec and the decode thread if they are not already running,
' and the main and enlarged views each also get their own render handle. Clearing all three views
' closes the codec and stops the thread. Callers push frames through AddFrameQueue. The worker
' thread takes each frame, sizes the shared BMP buffer to it, decompresses into that buffer while
' holding SyncH264Id, and then draws while holding syncPicBox.
Partial Public Class clsDecodeShow
    Implements IDisposable
    '加入Dispose Flag
    Private disposedValue As Boolean = False        ' 偵測重複呼叫
    ''' <summary>
    ''' Clearing the three view properties runs their setters, so both render handles are closed and
    ''' CloseCodec sees every view empty; the extra CloseCodec call then finds the codec handle and
    ''' thread already cleared.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                '--釋放所有InSideClass的Dispose()
                '----釋放自已的
                Me.PicBox = Nothing
                Me.picSetup = Nothing
                Me.picBig = Nothing
                '----釋放你自己的Class變數
                CloseCodec()
            End If
        End If
        ' The flag is set even when disposing is False, so a later Dispose(True) skips cleanup.
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Guards the three view fields so that the decode thread draws against a consistent set of
    ''' views while the UI thread reassigns them.
    ''' </summary>
    Private syncPicBox As New Object
    Private _IMR As clsDibImage = Nothing
    Private _ZoomRect As New Rectangle
    Private _ZoomTxt As String
    ''' <summary>
    ''' A nonzero value means the enlarged view is zoomed, and the drawing then appends _ZoomTxt to
    ''' its title.
    ''' </summary>
    Private _gan As Single = 0.0
    Private _ganStep As Single = 0.05
    Private _PicBigHandle As IntPtr = IntPtr.Zero
    Private _dxBigId As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' Taking focus on mouse enter lets the box receive wheel events, because WinForms sends
    ''' MouseWheel to the focused control.
    ''' </summary>
    Private Sub _picBig_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles _picBig.MouseEnter
        _picBig.Focus()
    End Sub
    Private Sub _picBig_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles _picBig.MouseWheel
        ' The zoom rectangle is computed against the current frame size, which InitBmpBuff keeps
        ' in defPic_W and defPic_H.
        GetZoomRect(_picBig, e, defPic_W, defPic_H)
    End Sub
    Private WithEvents _picBig As PictureBox = Nothing
    Public Property picBig() As PictureBox
        Get
            Return _picBig
        End Get
        Set(ByVal value As PictureBox)
            ' Only the field swap is locked; the codec and render-handle work below runs outside
            ' the lock.
            SyncLock syncPicBox
                _picBig = value
            End SyncLock
            If IsNothing(value) Then
                ' Detaching this view closes its render handle, but CloseCodec keeps the codec
                ' running while another view still exists.
                CloseCodec()
                _PicBigHandle = IntPtr.Zero
                If Not _dxBigId.Equals(IntPtr.Zero) Then
                    clsH264.VideoRenderClose(_dxBigId)
                    _dxBigId = IntPtr.Zero
                End If
            Else
                OpenCodec()
                _PicBigHandle = _picBig.Handle
                ' The render handle is created once and reused on later assignments.
                If _dxBigId.Equals(IntPtr.Zero) Then
                    _dxBigId = clsH264.VideoRenderOpen()
                End If
            End If
            ' Runs for both attach and detach, so a new or cleared view starts unzoomed.
            Zoom1X()
        End Set
    End Property
    Private _picSetup As PictureBox = Nothing
    Public Property picSetup() As PictureBox
        Get
            Return _picSetup
        End Get
        Set(ByVal value As PictureBox)
            SyncLock syncPicBox
                _picSetup = value
            End SyncLock
            ' The setup view has no render handle, because it is drawn through DrawDIB instead of
            ' the render path.
            If IsNothing(value) Then
                CloseCodec()
            Else
                OpenCodec()
            End If
        End Set
    End Property


    Private _PicHandle As IntPtr = IntPtr.Zero
    Private _dxId As IntPtr = IntPtr.Zero
    Private _picBox As PictureBox = Nothing
    Public Property PicBox() As PictureBox
        Get
            Return _picBox
        End Get
        Set(ByVal value As PictureBox)
            SyncLock syncPicBox
                _picBox = value
            End SyncLock
            If IsNothing(value) Then
                CloseCodec()
                _PicHandle = IntPtr.Zero
                If Not _dxId.Equals(IntPtr.Zero) Then
                    clsH264.VideoRenderClose(_dxId)
                    _dxId = IntPtr.Zero
                End If
            Else
                OpenCodec()
                _PicHandle = _picBox.Handle
                If _dxId.Equals(IntPtr.Zero) Then
                    _dxId = clsH264.VideoRenderOpen()
                End If
            End If
        End Set
    End Property
    Private _lpBmpInfo As IntPtr = IntPtr.Zero
    Private _lpBmpData As IntPtr = IntPtr.Zero
    Private defPic_W As Integer = 0
    Private defPic_H As Integer = 0
    Private _CifWidth As Integer = 0
    Private _CifHeight As Integer = 0
    ''' <summary>
    ''' The buffer is rebuilt only when the frame size changes. For example, a first frame of
    ''' 352x288 sets both sizes and, being under 400 wide, also the motion grid to 352x288; a later
    ''' 704x576 frame rebuilds the buffer but leaves the grid as it is.
    ''' </summary>
    Public Sub InitBmpBuff(ByVal w As Integer, ByVal h As Integer)
        If w <> defPic_W Or h <> defPic_H Then
            ' The motion grid is fixed by the first frame: widths under 400 are kept, and anything
            ' wider falls back to 320x240.
            If defPic_W = 0 OrElse _CifWidth = 0 Then
                If w < 400 Then
                    _CifWidth = w
                    _CifHeight = h
                Else
                    _CifWidth = 320
                    _CifHeight = 240
                End If
            End If
            defPic_W = w
            defPic_H = h
            ' Saving a blank 24bpp bitmap in BMP format yields a complete BMP file image, headers
            ' included, which becomes the decode target.
            Dim ms As New IO.MemoryStream
            Dim bmp As New Bitmap(w, h, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
            bmp.Save(ms, System.Drawing.Imaging.ImageFormat.Bmp)
            bmp.Dispose()
            ' This is the same lock that DecodeShowPic holds when it calls this method, and the
            ' re-entry from that thread is allowed because Monitor locks are reentrant.
            SyncLock SyncH264Id
                _BmpBuff = ms.ToArray
                _vbmp = New vsvcCodec.bmpFrameData(_BmpBuff, _BmpBuff.Length) 'for H264
                ms.Dispose()
                ' In a BMP file the 14-byte file header is followed by the 40-byte info header, so
                ' offset 14 points at the info header and offset 54 at the pixel data.
                _lpBmpInfo = Runtime.InteropServices.Marshal.UnsafeAddrOfPinnedArrayElement(_BmpBuff, 14)
                _lpBmpData = Runtime.InteropServices.Marshal.UnsafeAddrOfPinnedArrayElement(_BmpBuff, 54)
                ResetH264() '因為在 H264 中有記錄 W,H,需重設定之
            End SyncLock
        End If
    End Sub
    Private Sub OpenCodec()
        ' _IMR marks that the codec is running, so only the first view to be assigned creates the
        ' drawer, starts the thread and opens the codec.
        If IsNothing(_IMR) Then
            _IMR = New clsDibImage
            DequeueStart()
            OpenH264()
        End If
    End Sub
    Private Sub CloseCodec()
        ' Teardown waits until all three views have been cleared.
        If IsNothing(_picBox) AndAlso IsNothing(_picSetup) AndAlso IsNothing(_picBig) Then
            CloseH264()
            DequeueStop()
            _IMR = Nothing
        End If

    End Sub
    Private SyncH264Id As New Object
    Private _H264Id As IntPtr = IntPtr.Zero
    Private Sub OpenH264()
        SyncLock SyncH264Id
            If _H264Id = IntPtr.Zero Then
                _H264Id = clsH264.H264CodecOpen()
            End If
        End SyncLock
    End Sub
    Private Sub ResetH264()
        SyncLock SyncH264Id
            If _H264Id <> IntPtr.Zero Then
                clsH264.H264CodecReset(_H264Id)
            End If
        End SyncLock
    End Sub
    Private Sub CloseH264()
        SyncLock SyncH264Id
            Try
                If _H264Id <> IntPtr.Zero Then
                    clsH264.H264CodecClose(_H264Id)
                End If
            Catch ex As Exception
                Console.WriteLine("-->> {0:yyyy/MM/dd HH:mm:ss}, mySockClose() err={1}", Now, ex.Message)
            End Try
            ' The handle is zeroed even if the close throws, so OpenH264 later opens a fresh one.
            _H264Id = IntPtr.Zero
        End SyncLock
    End Sub

    ''' <summary>
    ''' Holds one frame to be decoded, with its size, time, key-frame flag, card text and up to four
    ''' motion rectangles.
    ''' </summary>
    Public Class clsPicShowData
        Public PicRaw As Byte()
        Public PicWidth As Integer = 0
        Public PicHeight As Integer = 0
        Public PicTime As DateTime
        Public IsKeyFrame As Boolean
        Public CardTxt As String = ""
        Public MotionRect(3) As Rectangle

        Public Function IsMotionAlarm() As Boolean
            For Each Dect As Rectangle In MotionRect
                ' A rectangle counts as motion when its Right or its Height is positive, so the
                ' default empty rectangles report no alarm.
                If Dect.Right > 0 OrElse Dect.Height > 0 Then
                    Return True
                End If
            Next
            Return False
        End Function
        Public Sub New(ByVal RawData As Byte(), ByVal FrameWidth As Integer, ByVal FrameHeight As Integer, _
                       ByVal MRect() As Rectangle, ByVal FrameTime As DateTime, ByVal KeyFrame As Boolean, _
                        ByVal tCardTxt As String)
            ' The raw bytes are cloned, so the caller may reuse its buffer once the frame is
            ' queued.
            PicRaw = CType(RawData.Clone, Byte())
            PicWidth = FrameWidth
            PicHeight = FrameHeight
            PicTime = FrameTime
            IsKeyFrame = KeyFrame
            CardTxt = tCardTxt
            ' When no rectangles are given, the four default empty rectangles remain.
            If Not IsNothing(MRect) Then
                MotionRect = CType(MRect.Clone, Rectangle())
            End If
        End Sub
    End Class
    Private _FrameQue As New Queue(Of clsPicShowData)
    Private _WaitFrame As New Threading.AutoResetEvent(False)
    Public Sub AddFrameQueue(ByRef PicData As clsPicShowData)
        SyncLock _FrameQue
            ' Frames are dropped while stopping, but the event is still set so that a waiting
            ' worker wakes and sees the stop flag.
            If Not _STOP_Dequeue Then
                _FrameQue.Enqueue(PicData)
            End If
            _WaitFrame.Set()
        End SyncLock
    End Sub
    Private _STOP_Dequeue As Boolean = False
    Private _thDequeueFrame As Threading.Thread = Nothing
    ''' <summary>
    ''' Takes one frame per pass under the queue lock, and decodes it outside that lock so producers
    ''' are not blocked during decoding. When the queue is empty it sleeps until AddFrameQueue
    ''' signals.
    ''' </summary>
    Private Sub DequeueFrame()
        Dim PicData As clsPicShowData
        Do
            PicData = Nothing
            SyncLock _FrameQue
                If _FrameQue.Count > 0 Then
                    PicData = _FrameQue.Dequeue
                End If
            End SyncLock
            If Not IsNothing(PicData) Then
                DecodeShowPic(PicData)
            Else
                _WaitFrame.WaitOne()
            End If
        Loop While Not _STOP_Dequeue
    End Sub
    Private Sub DequeueStart()
        SyncLock _FrameQue
            ' The stop flag is reset before the new worker starts, so its loop does not exit at
            ' once.
            _STOP_Dequeue = False
            _thDequeueFrame = New Threading.Thread(AddressOf DequeueFrame)
            _thDequeueFrame.Start()
        End SyncLock
    End Sub
    Private Sub DequeueStop()
        SyncLock _FrameQue
            _STOP_Dequeue = True
            ' The thread is aborted and pending frames are discarded, so a restart begins with an
            ' empty queue.
            If Not IsNothing(_thDequeueFrame) Then
                _thDequeueFrame.Abort()
                _thDequeueFrame = Nothing
            End If
            _FrameQue.Clear()
        End SyncLock
    End Sub
    Private _BmpBuff As Byte()
    Private _vbmp As vsvcCodec.bmpFrameData = Nothing
    ''' <summary>
    ''' Holds SyncH264Id for the whole decode and draw, so buffer resizing and codec resets from
    ''' other threads wait until the frame is finished.
    ''' </summary>
    Private Sub DecodeShowPic(ByRef PicData As clsPicShowData)
        Dim iFault As Integer
        SyncLock SyncH264Id
            Dim blnIsKeyFrame As Boolean = False
            ' The buffer is resized to this frame before decoding, so the output size always
            ' matches the frame.
            InitBmpBuff(PicData.PicWidth, PicData.PicHeight)
            If _H264Id <> IntPtr.Zero AndAlso _lpBmpInfo <> IntPtr.Zero AndAlso _lpBmpData <> IntPtr.Zero Then
                ' Preset so that if the call throws, the value fails the success test below and
                ' the codec is reset.
                iFault = -999
                Try
                    ' The output capacity is the buffer length minus the 54 header bytes.
                    iFault = clsH264.H264CodecDecompress(_H264Id, PicData.PicRaw, PicData.PicRaw.Length, _
                                                            _lpBmpInfo, _lpBmpData, _BmpBuff.Length - 54, 0)
                Catch ex As Exception
                    Console.WriteLine("---XXX---XXX---XXX-->> {0:yyyy/MM/dd HH:mm:ss}, Decode FAIL W={1}, H={2}, rtnVal={3}, ChNo={4}, IsKeyFrame={5}", _
                                      Now, defPic_W, defPic_H, iFault, ChNo, PicData.IsKeyFrame)
                End Try
                ' A result of zero or more, or exactly -11, is treated as a displayable picture;
                ' any other result resets the codec before the next frame.
                If iFault >= 0 OrElse iFault = -11 Then
                    blnIsKeyFrame = True
                Else
                    ResetH264()
                End If
            End If
            ' Counts frames until the clock second changes. For example, with stTime at second 10,
            ' frames 1 to 24 arrive in that second, and the first frame in second 11 makes the
            ' count 25, so rate becomes 25 and the count restarts at 0.
            With _PicFPS
                .count += 1
                If .stTime.Second <> Now.Second Then
                    .rate = .count
                    .count = 0
                    .stTime = Now
                End If
            End With
            ' Views are drawn only after a successful decode, taking syncPicBox inside SyncH264Id.
            If blnIsKeyFrame Then
                SyncLock syncPicBox
                    If Not IsNothing(_bufJpg) AndAlso _bufJpg.EncodeJPG Then
                        SaveJpeg()
                    End If
                    Dim tm As String = PicData.PicTime.ToString("yyyy/MM/dd HH:mm:ss")
                    Dim strTitle As String = picName & "    FPS(" & _PicFPS.rate & ")"
                    If Not IsNothing(_picBox) Then
                        ' The motion overload also draws the frame's rectangles.
                        If PicData.IsMotionAlarm Then
                            _IMR.dxDrawDIB(_picBox, _BmpBuff, strTitle, tm, _PicHandle, _dxId, _lpBmpData, PicData.MotionRect, PicData.CardTxt, -1, Nothing)
                        Else
                            _IMR.dxDrawDIB(_picBox, _BmpBuff, strTitle, tm, _PicHandle, _dxId, _lpBmpData, PicData.CardTxt, -1)
                        End If
                    End If
                    If Not IsNothing(_picBig) Then
                        If _gan <> 0 Then
                            ' While zoomed, the title carries the zoom text; both branches pass
                            ' the zoom rectangle.
                            _IMR.dxDrawDIBZoom(_picBig, _BmpBuff, strTitle & _ZoomTxt, tm, _PicBigHandle, _dxBigId, _lpBmpData, PicData.MotionRect, _ZoomRect, PicData.CardTxt, -1)
                        Else
                            _IMR.dxDrawDIBZoom(_picBig, _BmpBuff, strTitle, tm, _PicBigHandle, _dxBigId, _lpBmpData, PicData.MotionRect, _ZoomRect, PicData.CardTxt, -1)
                        End If
                    End If
                    If Not IsNothing(_picSetup) Then
                        _IMR.DrawDIB(_picSetup, _BmpBuff, strTitle, tm, "")
                        If PicData.IsMotionAlarm Then
                            ' Motion rectangles are drawn against the fixed motion grid, not the
                            ' current frame size.
                            _IMR.DrawMotionRect(_picSetup, _CifWidth, _CifHeight, PicData.MotionRect)
                        End If
                    End If
                End SyncLock
            End If
        End SyncLock
    End Sub
    Private _ShowCamName As Boolean = True
    Public Property ShowCamName() As Boolean
        Get
            Return Me._ShowCamName
        End Get
        Set(ByVal value As Boolean)
            Me._ShowCamName = value
        End Set
    End Property
    Private _ShowCardText As Boolean = True
    Public Property ShowCardText() As Boolean
        Get
            Return Me._ShowCardText
        End Get
        Set(ByVal value As Boolean)
            Me._ShowCardText = value
        End Set
    End Property
    Private _ShowFrameTime As Boolean = False
    Public Property ShowFrameTime() As Boolean
        Get
            Return Me._ShowFrameTime
        End Get
        Set(ByVal value As Boolean)
            Me._ShowFrameTime = value
        End Set
    End Property
    Public Class ClsShowJpeg
        Public EncodeJPG As Boolean = False
        Public bufJpg As Byte() = Nothing
        Public LastTicks As Long = 0

        Public Function CanEncode() As Boolean
            ' Two million ticks of 100 ns each is 0.2 seconds; a true result stamps the time, so
            ' it returns true at most once per interval.
            If Now.Ticks - Me.LastTicks >= 2000000 Then
                Me.LastTicks = Now.Ticks
                Return True
            Else
                Return False
            End If
        End Function

    End Class
    Private _bufJpg As ClsShowJpeg = Nothing
    Public ReadOnly Property bufJpg As ClsShowJpeg
        Get
            Return Me._bufJpg
        End Get
    End Property
    Dim _msBmp As New IO.MemoryStream
    Dim _msJpeg As New IO.MemoryStream
    Private Sub SaveJpeg()
    End Sub
    ''' <summary>
    ''' Frames counted since stTime and the last completed per-second rate shown in the title.
    ''' </summary>
    Private Structure stPicFPS
        Public stTime As Date
        Public count As Integer
        Public rate As Integer
    End Structure
    Private _PicFPS As stPicFPS
    Private _picName As String = ""
    Public Property picName() As String
        Get
            Return Me._picName
        End Get
        Set(ByVal value As String)
            Me._picName = value
        End Set
    End Property
    Private _ChNo As Integer = 0
    Public Property ChNo() As Integer
        Get
            Return Me._ChNo
        End Get
        Set(ByVal value As Integer)
            Me._ChNo = value
        End Set
    End Property
    ''' <summary>
    ''' The channel number appears in the decode-failure log line.
    ''' </summary>
    Public Sub New(ByVal tChNo As Integer)
        ChNo = tChNo
    End Sub
End Class
