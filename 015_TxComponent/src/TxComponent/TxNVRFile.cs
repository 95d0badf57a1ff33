/*
 * Plays back recorded video in a WinForms user control. It holds playback state (direction, speed,
 * stream type and display toggles) and routes the toolbar buttons, the time slider and the context
 * menu to Play, Pause, Stop, Seek and the speed steps, with SetButtenEnable keeping the controls
 * enabled to match. Frames to show are CDisplayInfo objects, each a 24-bit bitmap plus an
 * unmanaged copy of its bitmap header. Each is drawn either onto picDisplay's device context or as
 * a cloned background image, and the last one drawn is kept for redraws, captures and frame
 * stepping. Audio frames go into a FIFO that a wave-out player pulls from through WaveFiller, and
 * AVI export writes frames under a lock. Dispose calls Release, which stops the worker thread,
 * timers and audio and then frees the native buffers.
 */
using System;
using System.Windows.Forms;
using System.Collections.Generic;
using System.IO;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Runtime.InteropServices;
using System.Drawing.Imaging;
using System.Threading;
using AlneNix;


namespace TxComponent
{
    public partial class TxNVRFile : UserControl
    {
        /// <summary>
        /// Starts true to match the designer, where the toolbar row is 20 pixels high and
        /// cms_PlaybackBar starts checked.
        /// </summary>
        bool _PlaybackBar = true;
        /// <summary>
        /// 設定是否顯示下排toolBar
        /// </summary>
        public bool PlaybackBar
        {
            get { return _PlaybackBar; }
            set
            {
                // The layout is only touched on a real change. Row 0 is a Percent row, so 100
                // means all remaining space. Row 1 is an Absolute row, so its height is in pixels.
                if (_PlaybackBar != value)
                {
                    _PlaybackBar = value;
                    if (_PlaybackBar)
                    {
                        // Shown state: the toolbar gets its 20-pixel strip back and the display
                        // panel fills the rest, 175 pixels of the control's 195.
                        tlpDisplay.RowStyles[0].Height = 100;
                        tlpDisplay.RowStyles[1].Height = 20;
                    }
                    else
                    {
                        tlpDisplay.RowStyles[0].Height = 100;
                        // A zero-height absolute row leaves the toolbar with no space, and the
                        // display panel above it grows into the freed 20 pixels.
                        tlpDisplay.RowStyles[1].Height = 0;
                    }
                }
            }
        }

        /// <summary>
        /// 錄影機的Mac位置
        /// </summary>
        string _mac = "";
        public string MAC
        {
            get { return _mac; }
            set
            {
                _mac = value;
            }
        }

        /// <summary>
        /// 錄影開始時間
        /// </summary>
        public int UTCStartTime { get; set; }
        /// <summary>
        /// 錄影結束時間
        /// </summary>
        public int UTCEndTime { get; set; }

        string _CameraName = "";
        /// <summary>
        /// 設定Camera名稱
        /// </summary>
        public string CameraName
        {
            get { return _CameraName; }
            set { _CameraName = value; }
        }

        /// <summary>
        /// Debug更多資訊
        /// </summary>
        bool _IsDebug = false;
        /// <summary>
        /// 是否除錯
        /// </summary>
        public bool IsDebug
        {
            get { return _IsDebug; }
            set { _IsDebug = value; }
        }

        /// <summary>
        /// Current playback direction. Play sets it from its argument, and the Pause and Stop
        /// button handlers set it to Pause. btnForward and btnBackward do nothing while it is
        /// Pause, and IsRenderReverse reads it together with _Speed.
        /// </summary>
        TxEnum.PlaybackWay _Way;

        #region internal
        public TxStruct.StorageMacInfo CurInfo;
        #endregion
        #region Static Event
        /// <summary>
        /// The same signature is reused by ChangePosition to marshal itself onto the UI thread, so
        /// both must keep matching parameters.
        /// </summary>
        public delegate void EH_ChangePosition(int RecNo, int UTCTime, CTxTcp.PlayActionCode mode);
        /// <summary>
        /// Raised only on the UI thread, from ChangePosition, before the slider is moved to the
        /// reported time.
        /// </summary>
        public event EH_ChangePosition OnChangePosition;
        #endregion

        /// <summary>
        /// Starts at X1, matching the checked 1X menu item. It changes through the Speed setter,
        /// Forward/Backward and the speed menu. AddAudioFrame plays sound only at X1.
        /// </summary>
        TxEnum.PlaySpeed _Speed = TxEnum.PlaySpeed.X1;

        /// <summary>
        /// 播放速度
        /// </summary>
        public TxEnum.PlaySpeed Speed
        {
            get { return _Speed; }
            // ChangeSpeed runs on every assignment, even of the same value. The setter does not
            // update the speed menu check marks; only cms_PB_Speed_1_Click does that.
            set
            {
                _Speed = value;
                ChangeSpeed(_Speed);

            }
        }

        /// <summary>
        /// 音效格式
        /// </summary>
        public enum enumWaveFmt
        {
            /// <summary>
            /// _8K16bit sends audio frames through the ADPCM decoder in AddAudioFrame. _48K16bit
            /// writes the frame bytes to the FIFO as they are.
            /// </summary>
            _8K16bit = 0,
            _48K16bit = 1
        }
        enumWaveFmt _WaveFmt = enumWaveFmt._8K16bit;
        /// <summary>
        /// 設定音效格式
        /// </summary>
        public enumWaveFmt WaveFmt
        {
            get { return _WaveFmt; }
            set { _WaveFmt = value; }
        }

        /// <summary>
        /// 開啟音效
        /// </summary>
        bool _AudioOn = false;
        public bool AudioOn
        {
            get { return _AudioOn; }
            set
            {
                // The change check only guards the field. The restart below runs on every
                // assignment.
                if (_AudioOn != value)
                {
                    _AudioOn = value;

                }

                // Assigning true always stops and rebuilds the player and FIFO, even if audio was
                // already on, so any audio still queued in the FIFO is dropped.
                if (_AudioOn)
                {
                    WaveStop();
                    // The format is read only here. After changing WaveFmt, AudioOn must be set
                    // true again to get a player in the new format.
                    if (_WaveFmt == enumWaveFmt._8K16bit)
                    {
                        WavePlay_8K16bit();
                    }
                    else
                    {
                        WavePlay_48K16bit();
                    }
                }
                else
                {
                    WaveStop();
                }
            }
        }

        bool _ShowMessage = false;
        public bool ShowMessage
        {
            get { return _ShowMessage; }
            set
            {
                // Each Show* setter below changes its context-menu check mark only on a real
                // change. The menu handlers go the other way: they write the backing field
                // directly, so the setter is not re-entered.
                if (_ShowMessage != value)
                {
                    _ShowMessage = value;
                    cms_Show.Checked = value;
                }

            }
        }
        bool _ShowCameraName = false;
        public bool ShowCameraName
        {
            get { return _ShowCameraName; }
            set
            {
                if (_ShowCameraName != value)
                {
                    _ShowCameraName = value;
                    cms_Show_DeviceName.Checked = value;
                }
            }
        }
        bool _ShowFPS = false;
        public bool ShowFPS
        {
            get { return _ShowFPS; }
            set
            {
                if (_ShowFPS != value)
                {
                    _ShowFPS = value;
                    cms_Show_FPS.Checked = value;
                }
            }
        }
        bool _ShowRecTime = false;
        public bool ShowRecTime
        {
            get { return _ShowRecTime; }
            set
            {
                if (_ShowRecTime != value)
                {
                    _ShowRecTime = value;
                    cms_Show_RecTime.Checked = value;
                }
            }
        }
        bool _ShowStream = false;
        public bool ShowStream
        {
            get { return _ShowStream; }
            set
            {
                if (_ShowStream != value)
                {
                    _ShowStream = value;
                    cms_Show_Stream.Checked = value;
                }
            }
        }

        /// <summary>
        /// Unlike the other Show* flags, this one has no menu item to keep in step.
        /// </summary>
        bool _ShowSpeed = true;
        public bool ShowSpeed
        {
            get { return _ShowSpeed; }
            set
            {
                if (_ShowSpeed != value)
                {
                    _ShowSpeed = value;
                }
            }
        }
        bool _ShowEdge = false;
        public bool ShowEdge
        {
            get { return _ShowEdge; }
            set
            {
                if (_ShowEdge != value)
                {
                    _ShowEdge = value;
                    // lblSelect becomes a 3-pixel frame around the picture once InitLableRegion
                    // has given it a region. While the flag is set, ShowStatusPic also moves the
                    // alarm icons 3 pixels in to clear that frame.
                    lblSelect.Visible = _ShowEdge;
                }
            }
        }

        bool _IsLarge = false;
        public bool IsLarge
        {
            get { return _IsLarge; }
            set
            {
                if (_IsLarge != value)
                {
                    _IsLarge = value;
                    // Dropping the still background image leaves picDisplay's black BackColor
                    // until a frame is drawn again.
                    picDisplay.BackgroundImage = null;
                }
            }
        }

        /// <summary>
        /// Blocks the calling thread for 100 ms. Update paints the red colour synchronously first,
        /// because the message loop cannot repaint during the sleep.
        /// </summary>
        public void FlashSel()
        {
            lblSelect.BackColor = Color.Red;
            lblSelect.Update();
            System.Threading.Thread.Sleep(100);
            lblSelect.BackColor = Color.Lime;
        }
        /// <summary>
        /// Filled once in the constructor by QueryPerformanceFrequency. It is the tick count of one
        /// second that UpdateFPS measures against.
        /// </summary>
        long _TicksPerSecond = 0;

        /// <summary>
        /// Stream_B is what the Master menu item selects, and Stream_S is what Slave selects.
        /// </summary>
        TxEnum.PlayStreamType _PlayStreamType = TxEnum.PlayStreamType.Stream_B;
        /// <summary>
        /// 設定檔案格式
        /// </summary>
        public TxEnum.PlayStreamType PlayStreamType
        {
            get { return _PlayStreamType; }
            set
            {
                // ChangeStream runs only when the stream type really changes.
                if (_PlayStreamType != value)
                {
                    _PlayStreamType = value;
                    ChangeStream();
                }
            }
        }


        /// <summary>
        /// Worker thread created and started in the constructor; it runs DecodeProc until Release
        /// clears _ThreadDecodeFlag.
        /// </summary>
        System.Threading.Thread _ThreadDecode;
        /// <summary>
        /// Created once in the constructor from picDisplay. DrawToPictureBox draws onto it when a
        /// frame is not shown as a background image.
        /// </summary>
        Graphics _DisplayGraphic;
        Queue<TxStruct.FramePackage> _FrameQueue = new Queue<TxStruct.FramePackage>();
        Queue<TxStruct.FramePackage> _BufferQueue = new Queue<TxStruct.FramePackage>();
        /// <summary>
        /// Manual-reset and initially unsignalled, so DecodeProc blocks in WaitOne until someone
        /// calls Set.
        /// </summary>
        System.Threading.ManualResetEvent _DecodeEvent = new System.Threading.ManualResetEvent(false);
        bool _ThreadDecodeFlag = true;
        /// <summary>
        /// Marshalled size of TxStruct.FrameTail, set in the constructor. FillBmpInfo skips this
        /// many bytes after the video data to reach the motion block.
        /// </summary>
        int TAIL_LENGTH;


        public void Open(TxStruct.StorageMacInfo info)
        {



        }
        void Open()
        {
        }

        /// <summary>
        /// Enable order is slider, play, pause, stop, backward, forward. While playing, only Play
        /// is disabled.
        /// </summary>
        public void Play(int SeekTime, TxEnum.PlaybackWay Way)
        {
            _Way = Way;

            SetButtenEnable(true, false, true, true, true, true);
        }

        /// <summary>
        /// Leaves Play and Stop enabled and Pause disabled. It then freezes the last drawn frame as
        /// the background so it stays visible on repaint. Pause itself does not change _Way.
        /// </summary>
        public void Pause()
        {

            SetButtenEnable(true, true, false, true, true, true);

            DrawBackgroundImage();
        }
        public void ChangeStream()
        {
            ClearFrame();//清除
        }
        /// <summary>
        /// Like Pause, except Stop is disabled too, so only Play, the slider and the speed buttons
        /// stay usable.
        /// </summary>
        public void Stop()
        {

            SetButtenEnable(true, true, false, false, true, true);

            DrawBackgroundImage();
        }
        /// <summary>
        /// Disables both timers and every toolbar control. When _IsRun is already false, as during
        /// Release, SetButtenEnable returns at once and the controls keep their state.
        /// </summary>
        public void Close()
        {
            timerRender.Enabled = false;
            timerDraw.Enabled = false;

            SetButtenEnable(false, false, false, false, false, false);

            //填入黑底
            picDisplay.BackgroundImage = null;
        }
        public void Forward()
        {
            // Speed steps X1 → X2 → X4 → X8 and stops at X8. Backward steps down and stops at X1.
            switch (_Speed)
            {
                case TxEnum.PlaySpeed.X1:
                    _Speed = TxEnum.PlaySpeed.X2;
                    ChangeSpeed(_Speed);
                    break;
                case TxEnum.PlaySpeed.X2:
                    _Speed = TxEnum.PlaySpeed.X4;
                    ChangeSpeed(_Speed);
                    break;
                case TxEnum.PlaySpeed.X4:
                    _Speed = TxEnum.PlaySpeed.X8;
                    ChangeSpeed(_Speed);
                    break;
            }
        }

        public void Backward()
        {
            switch (_Speed)
            {
                case TxEnum.PlaySpeed.X2:
                    _Speed = TxEnum.PlaySpeed.X1;
                    ChangeSpeed(_Speed);
                    break;
                case TxEnum.PlaySpeed.X4:
                    _Speed = TxEnum.PlaySpeed.X2;
                    ChangeSpeed(_Speed);
                    break;
                case TxEnum.PlaySpeed.X8:
                    _Speed = TxEnum.PlaySpeed.X4;
                    ChangeSpeed(_Speed);
                    break;
            }

        }

        /// <summary>
        /// Clears the frame queues before seeking. Removing the background image stops a stale
        /// still frame from showing behind the frames that follow.
        /// </summary>
        public void Seek(TxEnum.PlaySeekMode psm, int TimeValue)
        {
            ClearFrame();

            if (picDisplay.BackgroundImage != null)
            {
                picDisplay.BackgroundImage = null;
            }
        }


        /// <summary>
        /// RenderFrame calls this with the time and frame index of the last drawn frame to step
        /// from it.
        /// </summary>
        public void SeekFrame(TxEnum.PlaySeekMode psm, int TimeValue, int FrameIndex)
        {
            ClearFrame();
        }

        private void ChangeSpeed(TxEnum.PlaySpeed speed)
        {
        }



        bool _NotifyVideoAck;
        public bool NotifyVideoAck
        {
            get { return _NotifyVideoAck; }
            set { _NotifyVideoAck = value; }
        }



        /// <summary>
        /// Holds a complete BMP file image of a 24-bit bitmap, pinned so native code can write into
        /// it. HdrPtr points past the 14-byte file header at the 40-byte BITMAPINFOHEADER. DataPtr
        /// points at offset 54, where the pixel rows start.
        /// </summary>
        public class CDecodeInfo : IDisposable
        {
            int _BmpWidth = 720; //定義位圖寬度
            int _BmpHeight = 480;//定義位圖高度
            public IntPtr HdrPtr;
            public IntPtr DataPtr;
            public byte[] Buf;
            public string RecTime;
            public TxStruct.FrameTail Tail;
            public List<Rectangle> RectList;
            public int FrameIndex;
            public int Pos;
            GCHandle GCH;
            public Bitmap Bmp;

            public int SecFrameCount;

            public CDecodeInfo()
            {
                // Default 720 x 480 buffer: rows of 720 * 3 = 2160 bytes (already a multiple of 4)
                // times 480 rows, plus the 54 header bytes, gives 1,036,854 bytes.
                InitBmpBuf(_BmpWidth, _BmpHeight);//初始化位圖緩存
            }

            public void Reset(int width, int height)
            {
                // Sizes outside 1..4800 by 1..3200 are ignored and the old buffer is kept. For
                // example, 1920 x 1080 is accepted, but 5000 x 1000 leaves the buffer as it was.
                // An unchanged size also returns early, so the buffer is not rebuilt for every
                // frame.
                if (width > 4800 || width <= 0 || height <= 0 || height > 3200) return;
                if (width == _BmpWidth && height == _BmpHeight) return;
                _BmpWidth = width;
                _BmpHeight = height;
                InitBmpBuf(width, height);
            }

            private void InitBmpBuf(int width, int height)
            {
                Bmp = new Bitmap(width, height, PixelFormat.Format24bppRgb);
                using (MemoryStream ms = new MemoryStream())
                {
                    // Saving as BMP writes the file header, the info header and the zeroed pixel
                    // rows, so Buf already has the layout that the offsets 14 and 54 rely on.
                    Bmp.Save(ms, ImageFormat.Bmp);
                    Buf = ms.ToArray();
                    // The previous array is unpinned before the new one is pinned. HdrPtr and
                    // DataPtr taken before a Reset point into the old, now movable array and must
                    // not be used.
                    if (GCH.IsAllocated) GCH.Free();
                    // UnsafeAddrOfPinnedArrayElement gives a stable address only while the array
                    // is pinned, so the pin comes first.
                    GCH = GCHandle.Alloc(Buf, GCHandleType.Pinned);
                    HdrPtr = Marshal.UnsafeAddrOfPinnedArrayElement(Buf, 14);
                    DataPtr = Marshal.UnsafeAddrOfPinnedArrayElement(Buf, 54);
                }
            }

            #region IDisposable Members

            private bool _disposed;
            public void Dispose()
            {
                Dispose(true);
                GC.SuppressFinalize(this);
            }

            /// <summary>
            /// Freeing the pin lets the GC move or collect Buf. After Dispose, HdrPtr and DataPtr
            /// no longer point at valid memory.
            /// </summary>
            private void Dispose(bool disposing)
            {
                if (!_disposed)
                {
                    if (GCH.IsAllocated) GCH.Free();
                    _disposed = true;
                }
            }

            // Use C# destructor syntax for finalization code.
            ~CDecodeInfo()
            {
                Dispose(false);
            }
            #endregion
        }

        Stack<TxStruct.FramePackage> _FrameStack = new Stack<TxStruct.FramePackage>();
        CDecodeInfo _DecodeInfo = new CDecodeInfo();

        /// <summary>
        /// A pool of CDisplayInfo frames, all sized to the current bitmap size. GetDisplayInfo
        /// hands one out marked IsUsed, SetFlag marks it by Index, and a size change disposes the
        /// whole pool.
        /// </summary>
        class CDisplayInfoBuffer : IDisposable
        {
            int _BmpWidth = 720;
            int _BmpHeight = 480;
            /// <summary>
            /// New items are added freely while Count &lt;= 30, so the pool reaches 31 entries
            /// before it starts reusing free ones. After that it still adds an item whenever all
            /// are in use, so the pool has no hard upper limit.
            /// </summary>
            int _BufferSize = 30;
            /// <summary>
            /// Lock object shared by GetDisplayInfo, SetFlag and Clear.
            /// </summary>
            byte[] _DisplayInfoBufferLock = new byte[1];

            int Index;
            public List<CDisplayInfo> _BufList = new List<CDisplayInfo>();

            public int Count
            {
                get { return _BufList.Count; }
            }

            public int BmpWidth
            {
                get { return _BmpWidth; }
            }

            public int BmpHeight
            {
                get { return _BmpHeight; }
            }

            public CDisplayInfoBuffer()
            {
            }

            public CDisplayInfo GetDisplayInfo(int width, int height, int RecNo)
            {
                CDisplayInfo rst = null;
                lock (_DisplayInfoBufferLock)
                {
                    // Reset runs under the lock and may call Clear, which takes the same lock
                    // again. Monitor locks are re-entrant on one thread, so this does not
                    // deadlock.
                    Reset(width, height);

                    if (_BufList.Count <= _BufferSize)
                    {
                        Index = _BufList.Count;
                        rst = new CDisplayInfo(_BmpWidth, _BmpHeight);
                        // Index equals the item's position in _BufList. SetFlag depends on this,
                        // and it holds only until Clear empties the list.
                        rst.Index = _BufList.Count;
                        rst.IsUsed = true;
                        _BufList.Add(rst);
                    }
                    else
                    {
                        // Linear scan: the first item not marked IsUsed is handed out again.
                        for (int i = 0; i < _BufList.Count; i++)
                        {
                            if (!_BufList[i].IsUsed)
                            {
                                rst = _BufList[i];
                                rst.IsUsed = true;
                                break;
                            }
                        }
                        if (rst == null)
                        {
                            Index = _BufList.Count;
                            rst = new CDisplayInfo(_BmpWidth, _BmpHeight);
                            rst.Index = _BufList.Count;
                            rst.IsUsed = true;
                            _BufList.Add(rst);
                        }
                    }
                }
                return rst;
            }

            /// <summary>
            /// Callers mark an item free with false and in use with true. An index at or past Count
            /// means the pool was cleared since the item was handed out. The Reset call then
            /// receives the current size, so it returns without changes.
            /// </summary>
            public void SetFlag(int index, bool flag)
            {
                lock (_DisplayInfoBufferLock)
                {
                    if (index < _BufList.Count)
                    {
                        _BufList[index].IsUsed = flag;
                    }
                    else
                    {
                        Reset(_BmpWidth, _BmpHeight);
                    }
                }
            }

            public void Reset(int width, int height)
            {
                // Same limits as CDecodeInfo.Reset: only a valid, different size clears the pool.
                // The next GetDisplayInfo then creates bitmaps at the new size.
                if (width > 4800 || width <= 0 || height <= 0 || height > 3200) return;
                if (width == _BmpWidth && height == _BmpHeight) return;
                _BmpWidth = width;
                _BmpHeight = height;
                Clear();
            }

            /// <summary>
            /// Disposes every pooled item, including ones still marked IsUsed. A caller still
            /// holding such an item holds a freed unmanaged header.
            /// </summary>
            public void Clear()
            {
                lock (_DisplayInfoBufferLock)
                {
                    for (int i = 0; i < _BufList.Count; i++)
                    {
                        _BufList[i].Dispose();
                    }
                    _BufList.Clear();
                }
            }

            #region IDisposable Members

            private bool _disposed;
            public void Dispose()
            {
                Dispose(true);
                GC.SuppressFinalize(this);
            }

            private void Dispose(bool disposing)
            {
                if (!_disposed)
                {
                    Clear();
                    _disposed = true;
                }
            }

            // Use C# destructor syntax for finalization code.
            ~CDisplayInfoBuffer()
            {
                Dispose(false);
            }
            #endregion
        }

        /// <summary>
        /// One frame ready for display: a 24-bit bitmap, its BITMAPINFOHEADER in unmanaged memory
        /// for SetDIBitsToDevice, the frame tail (time, size, alarm flags), motion rectangles, and
        /// rc, the source region that ShowMotionRect scales against.
        /// </summary>
        public class CDisplayInfo : IDisposable
        {
            public Bitmap bmp;
            public int SecTicker;
            public CTxTcp.PlayActionCode Mode;
            public int Index;
            public int FrameIndex;
            public TxStruct.FrameTail Tail;
            public List<Rectangle> RectList;
            public Rectangle rc;
            public bool IsUsed;
            public IntPtr HdrPtr = IntPtr.Zero;
            public CNVRClientRead.PackageFlag Flag;
            public int ActionCode = 0;
            public CDisplayInfo(int Width, int Height)
            {
                bmp = new Bitmap(Width, Height, PixelFormat.Format24bppRgb);
                using (MemoryStream ms = new MemoryStream())
                {
                    bmp.Save(ms, ImageFormat.Bmp);
                    byte[] buf = ms.ToArray();
                    // The 40 header bytes after the 14-byte file header are copied to unmanaged
                    // memory so their address stays fixed. The memory is freed in Dispose.
                    HdrPtr = Marshal.AllocHGlobal(40);
                    Marshal.Copy(buf, 14, HdrPtr, 40);
                }
            }

            #region IDisposable Members

            private bool _disposed;
            public void Dispose()
            {
                Dispose(true);
                GC.SuppressFinalize(this);
            }

            private void Dispose(bool disposing)
            {
                if (!_disposed)
                {
                    if (HdrPtr != IntPtr.Zero) Marshal.FreeHGlobal(HdrPtr);
                    _disposed = true;
                }
            }

            // Use C# destructor syntax for finalization code.
            ~CDisplayInfo()
            {
                Dispose(false);
            }
            #endregion
        }

        Stack<CDisplayInfo> _BmpInfoStack = new Stack<CDisplayInfo>();
        bool _IsRun = true;
        public void AddVideoFrame(TxStruct.FramePackage frame)
        {
        }

        //解碼
        void DecodeProc()
        {
            while (_ThreadDecodeFlag)
            {
                System.Threading.Thread.Sleep(0);
                // Reset runs only while the loop should continue. Once Release has cleared the
                // flag, its Set is not undone, and WaitOne returns so the loop can exit.
                if (_ThreadDecodeFlag)
                {
                    _DecodeEvent.Reset();
                }
                _DecodeEvent.WaitOne();
            }
        }



        #region Audio
        CAdpcm.clsAdpcm _adpcm = new CAdpcm.clsAdpcm(16);
        Queue<byte[]> _WaveDataQueue = new Queue<byte[]>();
        #endregion

        #region AviExport
        CAviExport _AviExport;
        byte[] _AviExportLock = new byte[1];
        string _AviExportFile = "";
        int _AviSplitIndex;
        #endregion

        public void AddAudioFrame(TxStruct.FramePackage frame)
        {
            // Audio is dropped unless it is enabled and playback is at normal speed, so fast
            // playback is silent.
            if (_AudioOn && _Speed == TxEnum.PlaySpeed.X1)
            {
                try
                {
                    int datalen = frame.data.Length;
                    if (_WaveFmt == enumWaveFmt._8K16bit)
                    {
                        // Only frames of exactly 2003 bytes are decoded: the first 2000 bytes go
                        // to the decoder, and the last three are passed to it as parameters. The
                        // two bytes at 2000 and 2001 are swapped before conversion, so bytes 0x12,
                        // 0x34 give i = 0x1234 on a little-endian machine.
                        if (datalen == 2003)
                        {
                            UInt16 i = BitConverter.ToUInt16(new byte[] { frame.data[datalen - 2], frame.data[datalen - 3] }, 0);
                            byte j = frame.data[datalen - 1];
                            byte[] outframe = null;
                            bool b = _adpcm.Decode(frame.data, 0, datalen - 3, ref outframe, i, j);
                            // m_Fifo is null when audio was never started, was stopped, or failed
                            // to start; the decoded samples are then discarded.
                            if (b && m_Fifo != null) m_Fifo.Write(outframe, 0, outframe.Length);
                        }
                    }
                    else
                    {
                        if (m_Fifo != null) m_Fifo.Write(frame.data, 0, datalen);
                    }
                }
                catch (Exception)
                { }
            }
        }

        public void GetFrames(int time)
        {
        }

        void Decode(TxStruct.FramePackage frame)
        {
        }


        public void RenderSeekFrame(int time)
        {
            // Redraws as the background only when the requested time equals the last frame's tail
            // time; any other time leaves the display unchanged.
            if (_LastDisplayInfo != null && time == _LastDisplayInfo.Tail.UTCTime)
            {
                DrawToPictureBox(_LastDisplayInfo, true);
            }

        }

        CDisplayInfo _LastDisplayInfo;
        CDisplayInfoBuffer _DisplayInfoBuffer = new CDisplayInfoBuffer();
        #region Bmp

        /// <summary>
        /// Motion data sits after the dataLen video bytes and the TAIL_LENGTH tail bytes. It is a
        /// flag byte (1 means rectangles follow), an Int16 count, then count rectangles of four
        /// Int32 values (left, top, right, bottom). For a count of 2 that is 1 + 2 + 32 = 35 bytes
        /// read.
        /// </summary>
        void FillBmpInfo(CTxTcpParser.VideoFrameInfo frame, int dataLen, TxStruct.FrameTail Tail, CDisplayInfo di)
        {
            di.FrameIndex = frame.Index;
            if (Tail.AlarmStat_Motion == 1)
            {
                int pos = dataLen + TAIL_LENGTH;
                if (frame.Data[pos] == 1)
                {
                    pos++;
                    short ReferenceCount = BitConverter.ToInt16(new byte[] { frame.Data[pos], frame.Data[pos + 1] }, 0);
                    if (ReferenceCount > 0)
                    {
                        // The list is created only when the count is positive, so a count of 0
                        // adds nothing.
                        di.RectList = new List<Rectangle>();
                    }
                    pos += 2;
                    for (short i = 0; i < ReferenceCount; i++)
                    {
                        int left = BitConverter.ToInt32(new byte[] { frame.Data[pos], frame.Data[pos + 1], frame.Data[pos + 2], frame.Data[pos + 3] }, 0);
                        pos += 4;
                        int top = BitConverter.ToInt32(new byte[] { frame.Data[pos], frame.Data[pos + 1], frame.Data[pos + 2], frame.Data[pos + 3] }, 0);
                        pos += 4;
                        int right = BitConverter.ToInt32(new byte[] { frame.Data[pos], frame.Data[pos + 1], frame.Data[pos + 2], frame.Data[pos + 3] }, 0);
                        pos += 4;
                        int bottom = BitConverter.ToInt32(new byte[] { frame.Data[pos], frame.Data[pos + 1], frame.Data[pos + 2], frame.Data[pos + 3] }, 0);
                        pos += 4;
                        // Right and bottom become width and height here. For example,
                        // 100,50,180,90 gives a rectangle of 80 x 40 at 100,50.
                        Rectangle rc = new Rectangle(left, top, right - left, bottom - top);
                        di.RectList.Add(rc);
                    }
                }
            }
        }

        private delegate void EH_DrawToPictureBox(CDisplayInfo di);
        private delegate void EH_Reset();
        void DrawToPictureBox(CDisplayInfo di, bool BackgroundImage)
        {
            // Overlays are drawn into the frame bitmap itself, so they also appear in the bitmap
            // that GetCaptureBmp returns.
            if (di.bmp != null)
            {
                int w = di.bmp.Width;
                int h = di.bmp.Height;

                Graphics G = Graphics.FromImage(di.bmp);
                DrawMessage(G, di);
                ShowMotionRect(G, di);
                G.Dispose();

                if (BackgroundImage)
                {
                    if (picDisplay.BackgroundImageLayout != ImageLayout.Stretch)
                    {
                        picDisplay.BackgroundImageLayout = ImageLayout.Stretch;
                    }
                    // A clone is needed because the pooled di.bmp can be reused for a later frame
                    // while the PictureBox keeps showing this one.
                    picDisplay.BackgroundImage = (Bitmap)di.bmp.Clone();
                }
                else
                {
                    
                    // The bitmap stays locked only while its pixels are copied. UnlockBits runs
                    // after the try block whether or not the copy threw.
                    BitmapData bmpData = di.bmp.LockBits(new Rectangle(0, 0, w, h), ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb);
                    try
                    {
                        // SetDIBitsToDevice copies at the bitmap's own size to the top-left
                        // corner, without scaling. The HDC must be released before the Graphics
                        // can be used again.
                        IntPtr hdr = _DisplayGraphic.GetHdc();
                        CWin32.SetDIBitsToDevice(hdr, 0, 0, w, h, 0, 0, 0, (uint)h, bmpData.Scan0, di.HdrPtr, 0);
                        _DisplayGraphic.ReleaseHdc(hdr);
                    }
                    catch (Exception)
                    { }
                    di.bmp.UnlockBits(bmpData);
                    
                }
                // Kept for RenderSeekFrame, RenderFrame, DrawBackgroundImage and GetCaptureBmp.
                // ShowNoData clears it.
                _LastDisplayInfo = di;
            }
        }

        public void RenderFrame(TxEnum.PlaySeekMode SeekMode)
        {
            // Without a drawn frame there is no time or frame index to step from, so nothing
            // happens.
            if (_LastDisplayInfo == null) return;
            SeekFrame(SeekMode, _LastDisplayInfo.Tail.UTCTime, _LastDisplayInfo.FrameIndex);
        }

        /// <summary>
        /// Insets 12 pixels left and right and 5 top and bottom: 720 x 480 gives (12, 5, 696, 470).
        /// ShowMotionRect uses the same 12/24 and 5/10 margins.
        /// </summary>
        Rectangle GetShowRect(int w, int h){
            //預留四周邊線,以免zoom時畫出去了
            return new Rectangle(12, 5, w - 24, h - 10);
            }

        /// <summary>
        /// Pause and Stop use this to keep the last frame on screen as a stretched clone. It does
        /// nothing if no frame was drawn.
        /// </summary>
        void DrawBackgroundImage()
        {
            if (_LastDisplayInfo != null)
            {
                if (picDisplay.BackgroundImageLayout != ImageLayout.Stretch)
                {
                    picDisplay.BackgroundImageLayout = ImageLayout.Stretch;
                }
                picDisplay.BackgroundImage = (Bitmap)(_LastDisplayInfo.bmp.Clone());
            }
        }
        #endregion

        public void ClearFrame()
        {

        }



        bool IsRenderReverse()
        {
            // Reverse rendering applies only to backward playback at X1; backward at higher speeds
            // is not treated as reverse here.
            return _Way == TxEnum.PlaybackWay.Backward && _Speed == TxEnum.PlaySpeed.X1;
        }

        void Reset()
        {
            if (InvokeRequired)
            {
                this.Invoke(new EH_Reset(Reset));
            }
        }

        /// <summary>
        /// Returns the live pooled Bitmap, not a copy. The caller must not dispose it, and its
        /// pixels can change when the pool reuses the item. It returns false with a null bitmap and
        /// UTCTime 0 when nothing has been drawn.
        /// </summary>
        public bool GetCaptureBmp(out Bitmap bmp, out int UTCTime)
        {
            bool bol = false;
            if (_LastDisplayInfo != null && _LastDisplayInfo.bmp != null)
            {
                bmp = _LastDisplayInfo.bmp;
                UTCTime = _LastDisplayInfo.Tail.UTCTime;
                bol = true;
            }
            else
            {
                bmp = null;
                UTCTime = 0;
            }
            return bol;
        }

        #region 顯示移動偵測/警示燈號
        private delegate void EH_ShowStatusPic(CDecodeInfo info);
        /// <summary>
        /// Places the alarm icons from the right edge leftwards, sensor first. For a 230-pixel box
        /// without edge, the sensor goes at 206 and motion at 182. With the edge on, they go at 203
        /// and 179 with top 3. If only motion is active, it takes the rightmost slot.
        /// </summary>
        void ShowStatusPic(CDecodeInfo info)
        {
            // After Release, _IsRun is false, so no Invoke is attempted on a control being torn
            // down.
            if (!_IsRun) return;
            try
            {
                if (InvokeRequired)
                {
                    EH_ShowStatusPic dlg = new EH_ShowStatusPic(ShowStatusPic);

                    // Invoke blocks the calling thread until the UI thread has run the update.
                    this.Invoke(dlg, new object[] { info });
                }
                else
                {
                    int left = picDisplay.Width;

                    int top = 0;
                    if (_ShowEdge)
                    {
                        left -= 3;
                        top = 3;
                    }

                    if (info.Tail.AlarmStat_Sensor == 1)
                    {
                        left -= picAlarmSensor.Width;
                        picAlarmSensor.Left = left;
                        picAlarmSensor.Top = top;
                        picAlarmSensor.Visible = true;
                    }
                    else
                    {
                        picAlarmSensor.Visible = false;
                    }

                    if (info.Tail.AlarmStat_Motion == 1)
                    {
                        left -= picAlarmMotion.Width;
                        picAlarmMotion.Left = left;
                        picAlarmMotion.Top = top;
                        picAlarmMotion.Visible = true;
                    }
                    else
                    {
                        picAlarmMotion.Visible = false;
                    }

                }
            }
            catch (Exception ex)
            {
                CLog.WriteLine(AlneNix.CLog.LogType.Info, "TXNVRFile::ShowStatusPic msg={0}", ex.Message);
            }

        }

        /// <summary>
        /// Draws a 3-pixel lime border inset by 1. For a 230 x 175 box the rectangle is (1, 1, 227,
        /// 172).
        /// </summary>
        void ShowDisplayEdge(Graphics g)
        {
            if (_ShowEdge)
            {
                Pen p = new Pen(Color.Lime, 3);
                Rectangle rc = new Rectangle(1, 1, picDisplay.Width - 3, picDisplay.Height - 3);
                g.DrawRectangle(p, rc);
            }
        }

        void ShowMotionRect(Graphics g, CDisplayInfo di)
        {
            if (di.RectList != null && di.RectList.Count > 0)
            {
                Rectangle[] rcs = null;
                // First stage: when the frame size differs from the size the motion rectangles
                // refer to, they are rescaled around the same 12/5 insets that GetShowRect uses.
                if (di.Tail.FrameWidth == di.Tail.MotionRefWidth && di.Tail.FrameHeight == di.Tail.MotionRefHeight)
                {
                    rcs = di.RectList.ToArray();
                }
                else
                {
                    rcs = new Rectangle[di.RectList.Count];
                    // With a reference of 720 x 480 and a frame of 1920 x 1080, ccw = 1896/696 ≈
                    // 2.724 and cch = 1070/470 ≈ 2.277. A left edge of 100 becomes 12 + (int)(88 *
                    // 2.724) = 251.
                    float ccw = (float)(di.Tail.FrameWidth - 24) / (float)(di.Tail.MotionRefWidth - 24);
                    float cch = (float)(di.Tail.FrameHeight - 10) / (float)(di.Tail.MotionRefHeight - 10);
                    for (int i = 0; i < di.RectList.Count; i++)
                    {
                        int left = 12 + (int)((di.RectList[i].Left - 12) * ccw);
                        int top = 5 + (int)((di.RectList[i].Top - 5) * cch);
                        int right = 12 + (int)((di.RectList[i].Right - 12) * ccw);
                        int bottom = 5 + (int)((di.RectList[i].Bottom - 5) * cch);
                        rcs[i] = Rectangle.FromLTRB(left, top, right, bottom);
                    }
                }

                int fw = picDisplay.Width;
                int fh = picDisplay.Height;

                // Second stage: maps from di.rc into picDisplay pixels. With rc (12, 5, 696, 470)
                // and a 230 x 175 box, ccfw ≈ 0.3305, so a left edge of 251 becomes (int)(239 *
                // 0.3305) = 78.
                float ccfw = (float)fw / (float)di.rc.Width;
                float ccfh = (float)fh / (float)di.rc.Height;
                for (int i = 0; i < rcs.Length; i++)
                {

                    int left = (int)((rcs[i].Left - di.rc.Left) * ccfw);
                    int top = (int)((rcs[i].Top - di.rc.Top) * ccfh);
                    int right = (int)((rcs[i].Right - di.rc.Left) * ccfw);
                    int bottom = (int)((rcs[i].Bottom - di.rc.Top) * ccfh);
                    // The clamps keep left and right within 0..fw-3 with right >= left, and top
                    // and bottom within 0..fh-2. For a 230 x 175 box, the largest x is 227 and the
                    // largest y is 173.
                    if (left < 0) left = 0;
                    if (left >= fw - 2) left = fw - 2 - 1;
                    if (top < 0) top = 0;
                    if (top >= fh - 1) top = fh - 1 - 1;
                    if (right < left) right = left;
                    if (right >= fw - 2) right = fw - 2 - 1;
                    if (bottom < 0) bottom = 0;
                    if (bottom >= fh - 1) bottom = fh - 1 - 1;
                    rcs[i] = Rectangle.FromLTRB(left, top, right, bottom);
                }
                g.DrawRectangles(Pens.Red, rcs);
            }
        }

        private void DrawMessage(Graphics g, CDisplayInfo di)
        {
        }

        /// <summary>
        /// Gives the text an outline: four white copies offset one pixel up, down, left and right,
        /// then the text in bs on top.
        /// </summary>
        private void DrewText(Graphics g, Font font, int x, int y, Brush bs, string msg)
        {
            g.DrawString(msg, font, Brushes.White, x - 1, y);
            g.DrawString(msg, font, Brushes.White, x + 1, y);
            g.DrawString(msg, font, Brushes.White, x, y - 1);
            g.DrawString(msg, font, Brushes.White, x, y + 1);
            g.DrawString(msg, font, bs, x, y);
        }

        void UpdateFPS()
        {
            long endTime = 0;
            CAdvanceTimer.QueryPerformanceCounter(ref endTime);
            // Once a full second of counter ticks has passed, FPS = frames * frequency / elapsed.
            // For example, 30 frames over 10,200,000 ticks at 10,000,000 per second gives 29.41.
            // The count restarts at 1 so the current call is included.
            if (endTime - _FPSLastTime >= _TicksPerSecond)
            {
                _FPS = (float)(_FPSCount * _TicksPerSecond) / (float)(endTime - _FPSLastTime);
                _FPSCount = 1;
                _FPSLastTime = endTime;
            }
            else
            {
                _FPSCount++;
            }
        }
        long _FPSLastTime;
        float _FPS;
        int _FPSCount;
        #endregion

        delegate void EH_SetButtenEnable(bool slider, bool play, bool pause, bool stop, bool backward, bool forward);
        /// <summary>
        /// Enable order is slider, play, pause, stop, backward, forward. Calls from other threads
        /// are marshalled to the UI thread, and failures are logged, not thrown.
        /// </summary>
        void SetButtenEnable(bool slider, bool play, bool pause, bool stop, bool backward, bool forward)
        {
            if (!_IsRun) return;
            try
            {
                if (this.InvokeRequired)
                {
                    EH_SetButtenEnable dlg = new EH_SetButtenEnable(SetButtenEnable);
                    this.Invoke(dlg, new object[] { slider, play, pause, stop, backward, forward });
                }
                else
                {
                    sliderTime.Enabled = slider;
                    btnPlay.Enabled = play;
                    btnPause.Enabled = pause;
                    btnStop.Enabled = stop;
                    btnBackward.Enabled = backward;
                    btnForward.Enabled = forward;

                    // The menu mirrors the buttons. The whole Speed submenu follows btnBackward,
                    // and btnForward has no menu item of its own.
                    cms_PB_Play.Enabled = btnPlay.Enabled;
                    cms_PB_Pause.Enabled = btnPause.Enabled;
                    cms_PB_Stop.Enabled = btnStop.Enabled;
                    cms_PB_Speed.Enabled = btnBackward.Enabled;
                }


            }
            catch (Exception ex)
            {
                CLog.WriteLine(AlneNix.CLog.LogType.Info, "TXNVRFile::SetButtenEnable msg={0}", ex.Message);
            }
        }

        #region 輔助
        public TxNVRFile()
        {
            _IsRun = true;

            // InitializeComponent must run first, because picDisplay has to exist before
            // CreateGraphics and the alarm icons below.
            InitializeComponent();

            this.SetStyle(ControlStyles.SupportsTransparentBackColor, true);

            _DisplayGraphic = this.picDisplay.CreateGraphics();            //狀列顯示區
            AlneNix.CAdvanceTimer.QueryPerformanceFrequency(ref _TicksPerSecond);

            _ThreadDecode = new System.Threading.Thread(DecodeProc);
            // A Thread is a foreground thread by default, so the process cannot exit until Release
            // lets DecodeProc end.
            _ThreadDecode.Start();

            SetButtenEnable(false, false, false, false, false, false);
            TAIL_LENGTH = Marshal.SizeOf(typeof(TxStruct.FrameTail));
            picAlarmSensor.Visible = false;
            picAlarmMotion.Visible = false;
        }


        /// <summary>
        /// 幕關閉時
        /// </summary>
        void Release()
        {
            // _IsRun goes false first, so the marshalled UI updates in Close and elsewhere return
            // without invoking on the closing control.
            _IsRun = false;
            _ThreadDecodeFlag = false;
            timerRender.Enabled = false;
            timerDraw.Enabled = false;
            WaveStop();

            _ThreadDecodeFlag = false;
            // Wakes DecodeProc after the flag is cleared, so its loop sees false and ends.
            _DecodeEvent.Set();

            ClearFrame();

            Close();

            // The pools are disposed last, after timers, audio and drawing have been stopped.
            _DisplayInfoBuffer.Dispose();

            _DecodeInfo.Dispose();
        }

        /// <summary>
        /// Gives lblSelect a region made of its outer rectangle plus an inner one inset by 3.
        /// GraphicsPath fills in Alternate mode by default, so the overlap is cut out and only a
        /// 3-pixel frame remains. At 230 x 175, the inner rectangle is (3, 3, 224, 169).
        /// </summary>
        void InitLableRegion()
        {
            lblSelect.Text = "";
            lblSelect.BackColor = Color.Lime;
            lblSelect.Location = picDisplay.Location;
            lblSelect.Size = picDisplay.Size;

            GraphicsPath g = new GraphicsPath();
            g.Reset();
            g.AddRectangle(new Rectangle(0, 0, lblSelect.Width, lblSelect.Height));
            g.AddRectangle(new Rectangle(3, 3, lblSelect.Width - 6, lblSelect.Height - 6));
            lblSelect.Region = new Region(g);

        }
        #endregion

        private void picDisplay_Resize(object sender, EventArgs e)
        {
            // The frame region depends on picDisplay's size, so it is rebuilt on every resize.
            InitLableRegion();
            Reset();
        }

        private void picDisplay_Click(object sender, EventArgs e)
        {


        }

        private void picDisplay_DoubleClick(object sender, EventArgs e)
        {
        }

        private void picDisplay_MouseMove(object sender, MouseEventArgs e)
        {
            MouseEventArgs me = (MouseEventArgs)e;
        }

        /// <summary>
        /// Shows the NoVideo image centred and forgets the last frame, so RenderFrame,
        /// RenderSeekFrame, DrawBackgroundImage and GetCaptureBmp then find nothing to use.
        /// </summary>
        public void ShowNoData()
        {
            if (picDisplay.BackgroundImageLayout != ImageLayout.Center)
            {
                picDisplay.BackgroundImageLayout = ImageLayout.Center;
            }
            picDisplay.BackgroundImage = global::TxComponent.Properties.Resources.NoVideo;

            _LastDisplayInfo = null;
        }

        #region ToolBar Button
        private void btnPlay_Click(object sender, EventArgs e)
        {
            // Seeks to the slider position first, then starts forward playback from it.
            Seek(TxEnum.PlaySeekMode.Farward, sliderTime.Value);
            Play(sliderTime.Value, TxEnum.PlaybackWay.Forward);

            picDisplay.Focus();
        }

        private void btnPause_Click(object sender, EventArgs e)
        {
            Pause();
            // Pause does not change _Way, so only the button handlers record the paused state. The
            // menu Pause item leaves _Way unchanged.
            _Way = TxEnum.PlaybackWay.Pause;//current play way = pause

            picDisplay.Focus();
        }

        private void btnStop_Click(object sender, EventArgs e)
        {
            Stop();
            _Way = TxEnum.PlaybackWay.Pause;//current play way = pause

            picDisplay.Focus();
        }

        /// <summary>
        /// Reports a new playback position. The event is raised on the UI thread, and the slider
        /// follows unless the user is dragging it.
        /// </summary>
        void ChangePosition(int RecNo, int UTCTime, AlneNix.CTxTcp.PlayActionCode mode)
        {
            if (!_IsRun) return;
            try
            {
                if (InvokeRequired)
                {

                    EH_ChangePosition dlg = new EH_ChangePosition(ChangePosition);

                    this.Invoke(dlg, new object[] { RecNo, UTCTime, mode });
                }
                else
                {
                    if (OnChangePosition != null)
                    {
                        OnChangePosition(RecNo, UTCTime, mode);
                    }
                    // lblSeekTime is visible only between slider MouseDown and MouseUp, so
                    // reported positions do not fight the user's drag.
                    if (!lblSeekTime.Visible)
                    {
                        // Clamps to the slider range: with a range of 1000..2000, a time of 2500
                        // sets the slider to 2000.
                        if (UTCTime < sliderTime.Minimum)
                        {
                            UTCTime = sliderTime.Minimum;
                        }
                        else if (UTCTime > sliderTime.Maximum)
                        {
                            UTCTime = sliderTime.Maximum;
                        }
                        sliderTime.Value = UTCTime;
                    }
                }


            }
            catch (Exception ex)
            {
                CLog.WriteLine(AlneNix.CLog.LogType.Info, "TXNVRFile::ChangePosition msg={0}", ex.Message);
            }
        }


        private void btnForward_Click(object sender, EventArgs e)
        {
            // Ignored while paused or stopped by button. Otherwise it pauses, seeks at the slider
            // position, raises speed one step, and restarts through btnPlay. Pause has just
            // enabled btnPlay, which PerformClick needs.
            if (_Way != TxEnum.PlaybackWay.Pause)
            {
                Pause();

                Seek(TxEnum.PlaySeekMode.Farward, sliderTime.Value);
                Forward();
                btnPlay.PerformClick();
            }
        }

        private void btnBackward_Click(object sender, EventArgs e)
        {
            if (_Way != TxEnum.PlaybackWay.Pause)
            {
                Pause();

                // Seeks in Backward mode and lowers speed one step, but the restart goes through
                // btnPlay_Click, which plays with PlaybackWay.Forward.
                Seek(TxEnum.PlaySeekMode.Backward, sliderTime.Value);
                Backward();

                btnPlay.PerformClick();
            }
        }
        #endregion

        #region sliderTime
        private void sliderTime_MouseDown(object sender, MouseEventArgs e)
        {
            // Stops playback and shows the seek label. The visible label also stops ChangePosition
            // from moving the slider during the drag.
            Stop();
            lblSeekTime.Visible = true;
        }

        private void sliderTime_MouseUp(object sender, MouseEventArgs e)
        {
            // On release, the queue is cleared, the final position is sought, and the label is
            // hidden so ChangePosition can move the slider again.
            ClearFrame();
            Seek(TxEnum.PlaySeekMode.Farward, sliderTime.Value);
            lblSeekTime.Visible = false;
        }

        private void sliderTime_ValueChanged(object sender, decimal value)
        {
            // During a drag, each value change shows the slider time converted to local time and
            // seeks to it, so one drag issues many seeks.
            if (lblSeekTime.Visible)
            {
                DateTime st = CNVRTime.TimeStampToDateTime(sliderTime.Value);//UTC時間輸入
                lblSeekTime.Text = st.ToLocalTime().ToString("yyyy-MM-dd HH:mm:ss");
                Seek(TxEnum.PlaySeekMode.Farward, sliderTime.Value);
            }
        }
        #endregion

        #region 滑鼠右鍵
        private void cms_PB_Play_Click(object sender, EventArgs e)
        {
            Play(sliderTime.Value, TxEnum.PlaybackWay.Forward);
        }

        private void cms_PB_PlayBackward_Click(object sender, EventArgs e)
        {
            Play(sliderTime.Value, TxEnum.PlaybackWay.Backward);
        }

        private void cms_PB_Pause_Click(object sender, EventArgs e)
        {
            Pause();
        }

        private void cms_PB_Stop_Click(object sender, EventArgs e)
        {
            Stop();
        }

        private void cms_PB_Speed_1_Click(object sender, EventArgs e)
        {
            // Shared by all four speed items. Each Tag must match a PlaySpeed member name exactly,
            // for example "X4", or Enum.Parse throws.
            ToolStripMenuItem s = (ToolStripMenuItem)sender;
            _Speed = (TxEnum.PlaySpeed)Enum.Parse(typeof(TxEnum.PlaySpeed), (string)(s.Tag));
            // Unlike Forward, Backward and the Speed setter, this handler keeps the check marks in
            // step, leaving exactly one speed checked.
            cms_PB_Speed_1.Checked = false;
            cms_PB_Speed_2.Checked = false;
            cms_PB_Speed_4.Checked = false;
            cms_PB_Speed_8.Checked = false;
            switch (_Speed)
            {
                case TxEnum.PlaySpeed.X1:
                    cms_PB_Speed_1.Checked = true;
                    break;
                case TxEnum.PlaySpeed.X2:
                    cms_PB_Speed_2.Checked = true;
                    break;
                case TxEnum.PlaySpeed.X4:
                    cms_PB_Speed_4.Checked = true;
                    break;
                case TxEnum.PlaySpeed.X8:
                    cms_PB_Speed_8.Checked = true;
                    break;
            }

            ChangeSpeed(_Speed);
        }

        private void cms_Show_Click(object sender, EventArgs e)
        {
            // The item toggles its own check mark. The value is written to the backing field, so
            // the ShowMessage setter is not re-entered.
            ToolStripMenuItem t = (ToolStripMenuItem)sender;
            t.Checked = !t.Checked;
            _ShowMessage = t.Checked;
        }

        private void cms_Show_DeviceName_Click(object sender, EventArgs e)
        {
            ToolStripMenuItem t = (ToolStripMenuItem)sender;
            t.Checked = !t.Checked;
            _ShowCameraName = t.Checked;
        }

        private void cms_Show_Stream_Click(object sender, EventArgs e)
        {
            ToolStripMenuItem t = (ToolStripMenuItem)sender;
            t.Checked = !t.Checked;
            _ShowStream = t.Checked;
        }

        private void cms_Show_FPS_Click(object sender, EventArgs e)
        {
            ToolStripMenuItem t = (ToolStripMenuItem)sender;
            t.Checked = !t.Checked;
            _ShowFPS = t.Checked;
        }

        private void cms_Show_RecTime_Click(object sender, EventArgs e)
        {
            ToolStripMenuItem t = (ToolStripMenuItem)sender;
            t.Checked = !t.Checked;
            _ShowRecTime = t.Checked;
        }

        private void cms_PlaybackBar_Click(object sender, EventArgs e)
        {
            ToolStripMenuItem t = (ToolStripMenuItem)sender;
            t.Checked = !t.Checked;

            // Goes through the property, not the field, so the toolbar row height actually
            // changes.
            PlaybackBar = t.Checked;
        }
        private void cms_PB_Seek_VF_Click(object sender, EventArgs e)
        {
            Seek(TxEnum.PlaySeekMode.Farward, sliderTime.Value);
        }

        private void cms_PB_Seek_VB_Click(object sender, EventArgs e)
        {
            Seek(TxEnum.PlaySeekMode.Backward, sliderTime.Value);
        }
        #endregion

        private void cms_PB_Stream_Master_Click(object sender, EventArgs e)
        {
            // Assigned through the property, so ChangeStream runs only when the stream really
            // changes.
            PlayStreamType = TxEnum.PlayStreamType.Stream_B;

            cms_PB_Stream_Master.Checked = true;
            cms_PB_Stream_Slave.Checked = false;
        }

        private void cms_PB_Stream_Slave_Click(object sender, EventArgs e)
        {
            PlayStreamType = TxEnum.PlayStreamType.Stream_S;

            cms_PB_Stream_Master.Checked = false;
            cms_PB_Stream_Slave.Checked = true;
        }


        private void cms_PB_Seek_NextFrame_Click(object sender, EventArgs e)
        {
        }

        private void cms_AviExportStart_Click(object sender, EventArgs e)
        {
            AviExportStart("D:\\123456789.avi", 1275976800, 1275977400, TxEnum.PlayStreamType.Stream_B, true);
        }

        private void cmsAviExportStartToolStripMenuItem_Click(object sender, EventArgs e)
        {
            AviExportStop();
        }

        private void WavePlay_8K16bit()
        {
            try
            {
                // Mono, 16-bit, 8000 Hz. The FIFO is created before the player so WaveFiller has a
                // source as soon as playback starts.
                TxAudioLib.WaveFormat f8 = new TxAudioLib.WaveFormat(8000, 16, 1);
                m_Fifo = new TxAudioLib.FifoStream();
                m_Player = new TxAudioLib.WaveOutPlayer(-1, f8, 8000, 3, new TxAudioLib.BufferFillEventHandler(WaveFiller));
            }
            catch (Exception)
            {
                // If setup fails, WaveStop disposes whatever was created and resets both fields to
                // null, so AddAudioFrame stops writing.
                WaveStop();
            }
        }

        private void WavePlay_48K16bit()
        {
            try
            {
                // Mono, 16-bit, 48000 Hz, for frames that AddAudioFrame writes to the FIFO as they
                // are.
                TxAudioLib.WaveFormat f48 = new TxAudioLib.WaveFormat(48000, 16, 1);
                m_Fifo = new TxAudioLib.FifoStream();
                m_Player = new TxAudioLib.WaveOutPlayer(-1, f48, 1000, 8, new TxAudioLib.BufferFillEventHandler(WaveFiller));
            }
            catch (Exception)
            {
                WaveStop();
            }
        }

        TxAudioLib.WaveOutPlayer m_Player = null;
        TxAudioLib.FifoStream m_Fifo = null;

        byte[] m_PlayBuffer = null;

        private void WaveFiller(IntPtr data, int size)
        {
            if (m_Fifo != null)
            {
                // The scratch buffer only grows; it is reused while large enough for the requested
                // size.
                if (m_PlayBuffer == null || m_PlayBuffer.Length < size)
                {
                    m_PlayBuffer = new byte[size];
                }
                // On underflow the FIFO is not read, so its bytes wait until a full buffer is
                // available. For example, with 5000 bytes queued and 8000 requested, the player
                // gets 8000 zero bytes, which is silence for 16-bit signed samples.
                if (m_Fifo.Length >= size)
                {
                    m_Fifo.Read(m_PlayBuffer, 0, size);
                }
                else
                {
                    for (int a = 0; a < m_PlayBuffer.Length; a++)
                    {
                        m_PlayBuffer[a] = 0;
                    }
                }
                Marshal.Copy(m_PlayBuffer, 0, data, size);
            }
        }

        private void WaveStop()
        {
            // The player is disposed before the FIFO so no further WaveFiller call reads a
            // disposed stream. The finally blocks clear both fields even if Dispose throws.
            if (m_Player != null)
            {
                try { m_Player.Dispose(); }
                finally { m_Player = null; }
            }
            if (m_Fifo != null)
            {
                try
                {
                    m_Fifo.Flush();
                    m_Fifo.Dispose();
                }
                finally { m_Fifo = null; }

            }
        }

        public void AviExportStart(string FileName, int StartTime, int EndTime, TxEnum.PlayStreamType stream, bool Preview)
        {
        }

        public void AviExportStop()
        {
        }

        void AviExport(TxStruct.FramePackage frame)
        {
            bool isErr = false;
            // The whole open, write and roll-over sequence runs under one lock. AviExportStop can
            // be called inside it because Monitor locks are re-entrant.
            lock (_AviExportLock)
            {
                if (_AviExport != null && !_AviExport.IsOpen)
                {
                    CAvi.fccCodec fccHandler = CAvi.fccCodec.H264;
                    // CodecMap 3 selects HEVC; any other value keeps H264. The file is opened on
                    // its first frame, using that frame's FPS and size.
                    if (frame.Tail.CodecMap == 3)
                    {
                        fccHandler = CAvi.fccCodec.HEVC;
                    }
                    if (_AviExport.Open(frame.mac, (int)frame.Tail.FPS, (int)frame.Tail.FrameWidth, (int)frame.Tail.FrameHeight, fccHandler) != CAvi.AVIErrCodes.AVIERR_OK)
                    {
                        isErr = true;
                    }
                }

                if (_AviExport != null)
                {
                    if (_AviExport.Write(frame) != CAvi.AVIErrCodes.AVIERR_OK)
                    {
                        isErr = true;
                    }
                    else
                    {
                        // Each frame counts its data length plus 24 bytes, and the running total
                        // is rounded up to even. Starting from 0, a 10001-byte frame gives 10025,
                        // which becomes 10026.
                        _AviExport.UseSpace += frame.data.Length + 24;//也要算上index的空間
                        if (_AviExport.UseSpace % 2 > 0)
                        {
                            _AviExport.UseSpace += 1;
                        }
                        // Reaching the allowed space ends the export with a message. Otherwise,
                        // once the running total reaches 524288000 bytes, that amount is taken
                        // from the allowance and the output moves to a new file.
                        if (_AviExport.UseSpace >= _AviExport.AviExportAllowSpace)
                        {
                            isErr = true;
                            AviExportStop();
                            MessageBox.Show(this, "AviExport Stop !! Disk Full");
                        }
                        else if (_AviExport.UseSpace >= 524288000L)//500MByte
                        {
                            _AviExport.AviExportAllowSpace -= 524288000L;
                            var allowSpace = _AviExport.AviExportAllowSpace;
                            _AviExport.Close();
                            _AviExport.Dispose();

                            _AviSplitIndex++;
                            // The whole name is upper-cased and ".AVI" becomes the split index
                            // plus ".AVI", so clip.avi with index 1 becomes CLIP1.AVI. Every
                            // ".AVI" in the path is replaced.
                            string fileName = _AviExportFile.ToUpper().Replace(".AVI", _AviSplitIndex.ToString() + ".AVI");

                            _AviExport = new CAviExport(fileName);
                            // The reduced allowance carries over to the new file, so the limit
                            // applies across all split files together.
                            _AviExport.AviExportAllowSpace = allowSpace;
                        }
                    }
                }
            }
            // Any open or write failure stops the export after the lock is released.
            if (isErr)
            {
                AviExportStop();
            }
        }

        private void timerRender_Tick(object sender, EventArgs e)
        {
        }

        private void timerDraw_Tick(object sender, EventArgs e)
        {
        }
    }
}
