/*
 * Shows one camera's recorded video and audio in a Windows Forms tile and draws overlays on the
 * pictures. Callers push packages through AddVideoFrame and AddAudioFrame. Video goes into
 * _DecodeFrameQueue, which a decode thread started in Load drains into a native decoder that
 * writes a BMP file image in _diDecode. Forward frames are drawn as soon as they are decoded.
 * Reverse playback stacks a whole group of pictures, hands them back newest first and bundles them
 * per UTC second into _DisplayList for GetDisplayList. The tile can also copy packages to AVI
 * files on a writer thread, play several audio codecs, and run a native picture comparison that
 * steers its parent player.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;
using System.Windows.Forms;

using System.IO;
using System.Collections;
using System.Collections.Generic;

using System.Threading;
using AlneNix;
using TxAudioLib;
using libAudioCodec;
using libIVSDataStruct;

namespace TxComponent
{
    /// <summary>
    /// The control runs two worker threads: the decode thread started in Load and, during an
    /// export, the AVI writer thread. Drawing calls made from Decode_IPP run on the decode thread.
    /// Reset, ClearBackgroundImg and ShowStatusPic move themselves to the UI thread with Invoke.
    /// </summary>
    [Serializable]
    public class TxNVRDisplay : UserControl
    {

        /// <summary>
        /// These are the native picture-comparison entry points. PicProcessOpen hands out an id
        /// that the other calls take, and mSmtID keeps it, with -1 meaning no comparison is open.
        /// PicProcessCompare gets pointers into a pinned BMP file image, and this class treats any
        /// nonzero result as a match.
        /// </summary>
        [DllImport("PicProcess.dll", CharSet = CharSet.Unicode)]
        private static extern int PicProcessOpen();
        [DllImport("PicProcess.dll", CharSet = CharSet.Unicode)]
        private static extern short PicProcessReset(int Id);
        [DllImport("PicProcess.dll", CharSet = CharSet.Unicode)]
        private static extern short PicProcessInit(
                int Id, //in
                int Left,

                int Top,
                int Right,
                int Bottom,
                int Threshold,
                int Ratio
                );
        [DllImport("PicProcess.dll", CharSet = CharSet.Unicode)]
        private static extern short PicProcessCompare(
                int Id, //in
                IntPtr lpBiHead, //in
                IntPtr lpBmpData, //in
                int DataSize, //in
                short Method //in
                );
        [DllImport("PicProcess.dll", CharSet = CharSet.Unicode)]
        private static extern short PicProcessClose(int Id);

        /// <summary>
        /// This is 28,800 seconds, the value _UtcOffsetSEC holds until UtcOffsetSEC is set.
        /// </summary>
        private const int UtcOffsetSecTaiwan = 8 * 60 * 60;

        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.Panel pnlDisplay;
        private System.Windows.Forms.PictureBox picAlarmMotion;
        private System.Windows.Forms.PictureBox picAlarmSensor;
        public System.Windows.Forms.PictureBox picDisplay;
        public System.Windows.Forms.Label lblSelect;

        /// <summary>
        /// Decode and DrawToPictureBox do work only for IPP. In FFMPEG mode, packages are dequeued
        /// without being decoded or drawn.
        /// </summary>
        private VideoDecodeModes _VideoDecodeMode = VideoDecodeModes.IPP;
        /// <summary>
        /// The native decoder is created lazily by Reset. Decode_IPP forces that creation when the
        /// decoder is still null or when the frame size changes.
        /// </summary>
        private CH264 _H264_IPP;

        /// <summary>
        /// This is the local time of the latest AddVideoFrame call. It is stamped before any
        /// decoding, so it advances even for packages that are later dropped.
        /// </summary>
        public DateTime LastAddVideoFrameTime
        {
            get { return _LastAddVideoFrameTime; }
        }
        private DateTime _LastAddVideoFrameTime = DateTime.Now;

        public int UtcOffsetSEC
        {
            set { _UtcOffsetSEC = value; }
        }

        private int _UtcOffsetSEC = UtcOffsetSecTaiwan;

        /// <summary>
        /// _BmpWidth and _BmpHeight are the size the decoder was last set up for. Decode_IPP
        /// compares them with each package's tail, and the decoder callback overwrites them with
        /// the size the decoder reports.
        /// </summary>
        private int _BmpWidth = 720;
        private int _BmpHeight = 480;

        /// <summary>
        /// This flag is true until Load runs, so disposing a control that was never loaded skips
        /// Cleanup. Cleanup sets it back to true when it finishes, so a second Dispose does
        /// nothing.
        /// </summary>
        private bool _Cleanup = true;

        private RenderModes _RenderMode = RenderModes.GDI;
        public RenderModes RenderMode
        {
            get { return _RenderMode; }
            set { _RenderMode = value; }
        }

        private string _mac = "";

        public int ShowNo
        {
            get { return _ShowNo; }
            set { _ShowNo = value; }
        }
        private int _ShowNo;

        public int RecNo
        {
            get { return _RecNo; }
            set { _RecNo = value; }
        }
        private int _RecNo;

        public string MAC
        {
            get { return _mac; }
            set { _mac = value; }
        }
        private string _CameraName = "";
        public string CameraName
        {
            get { return _CameraName; }
            set { _CameraName = value; }
        }

        private bool _IsDebug = false;
        public bool IsDebug
        {
            get { return _IsDebug; }
            set { _IsDebug = value; }
        }

        /// <summary>
        /// Besides the speed label, only X1 lets AddAudioFrame play sound. Changing the speed also
        /// zeroes _DroupFrameCount.
        /// </summary>
        TxEnum.PlaySpeed _Speed = TxEnum.PlaySpeed.X1;
        public TxEnum.PlaySpeed Speed
        {
            get { return _Speed; }
            set
            {
                _DroupFrameCount = 0;
                _Speed = value;
            }
        }
        bool _ShowSpeed = true;

        /// <summary>
        /// With Stream_B and Stream_BS, DecodeProc decodes almost every package. Other stream types
        /// drop the non-key frames of a non-reversed backward play.
        /// </summary>
        TxEnum.PlayStreamType _PlayStreamType = TxEnum.PlayStreamType.Stream_B;

        /// <summary>
        /// AddVideoFrame fills this queue and the decode thread drains it, with the queue object
        /// itself used as the lock. A package stays at the head while it is decoded, because
        /// DecodeProc only peeks and Decode dequeues afterwards. DecodeFrameCount therefore
        /// includes the package in progress.
        /// </summary>
        Queue<TxStruct.FramePackage> _DecodeFrameQueue = new Queue<TxStruct.FramePackage>(1024);
        Queue<TxStruct.FramePackage> _BufferQueue = new Queue<TxStruct.FramePackage>();
        ManualResetEvent _DecodeEvent = new ManualResetEvent(false);
        bool _ThreadDecodeFlag = true;
        // libgdiplus (Mono) measures and draws text unsafely when several threads do it at once:
        // the tiles' decode threads take turns.
        static readonly object _TextLock = new object();
        Thread _ThreadDecode;
        /// <summary>
        /// This is the byte size of the marshalled FrameTail. FillBmpInfo adds it to the video
        /// length to reach the motion data that follows the tail.
        /// </summary>
        private int TAIL_LENGTH = Marshal.SizeOf(typeof(TxStruct.FrameTail));
        /// <summary>
        /// _DisplayBufferList collects reverse-play pictures of one UTC second. AddDisplayFrame
        /// moves each finished second into _DisplayList as one group, and GetDisplayList hands the
        /// groups out oldest first.
        /// </summary>
        List<CDisplayInfo> _DisplayBufferList = new List<CDisplayInfo>();
        List<List<CDisplayInfo>> _DisplayList = new List<List<CDisplayInfo>>();
        Queue<CDisplayInfo> _DisplayQueue = new Queue<CDisplayInfo>();
        Queue<TxStruct.FramePackage> _frameBufferQueue = new Queue<TxStruct.FramePackage>();
        byte[] _DisplayListLock = new byte[1];
        byte[] _DisplayQueueLock = new byte[1];
        byte[] _ResetLock = new byte[1];
        bool _IsDisplay = true;

        /// <summary>
        /// This pool supplies the display-size pictures made by DrawToBmp. Those pictures go back
        /// to the pool through Enqueue once they have been drawn or dropped.
        /// </summary>
        CDisplayInfoBuffer _DisplayInfoBuffer = new CDisplayInfoBuffer();

        /// <summary>
        /// _diDecode is the one buffer the decoder writes into; it is reused for every frame and
        /// resized by the callback. _diRender is the bitmap at picture-box size that
        /// StretchAndDrawToPictureBox_IPP stretches into, and it is rebuilt on resize.
        /// </summary>
        CDisplayInfo _diDecode = new CDisplayInfo(720, 480);
        CDisplayInfo _diRender = new CDisplayInfo(720, 480);

        /// <summary>
        /// _FrameStack holds reversed packages until their key frame arrives. For the group being
        /// decoded in reverse, _BmpInfoStack and _ReverseFrameBufferList hold the rendered pictures
        /// and their packages, both in decode order.
        /// </summary>
        Stack<TxStruct.FramePackage> _FrameStack = new Stack<TxStruct.FramePackage>();
        Stack<CDisplayInfo> _BmpInfoStack = new Stack<CDisplayInfo>();
        List<TxStruct.FramePackage> _ReverseFrameBufferList = new List<TxStruct.FramePackage>();

        /// <summary>
        /// This is the Graphics of the picture box, created once in Load. It is used for GDI blits
        /// made from the decode thread.
        /// </summary>
        Graphics _DisplayGraphic;
        TxEnum.PlaybackWay _Way = TxEnum.PlaybackWay.Forward;

        bool _IsNoFrame = false;

        DateTime _dtLast = DateTime.Now;
        /// <summary>
        /// This is the serial of the current play action, copied from each video package. A picture
        /// whose ActionSN differs is not drawn, so leftovers from an earlier seek or action are
        /// skipped without notice. ClearFrame sets it to 0.
        /// </summary>
        int _ActionSN = 0;

        CAdvanceTimer _adtFPS = new CAdvanceTimer();

        long _TicksPerSecond;

        /// <summary>
        /// This is the window handle of the picture box, read in the constructor. The decoder uses
        /// it for D3D rendering.
        /// </summary>
        IntPtr _picHandle = IntPtr.Zero;
        /// <summary>
        /// This is the last drawn frame, read by captures, LastFrameTime and DrawBackgroundImage.
        /// Null means there is nothing to show.
        /// </summary>
        CDisplayInfo _diLastRender = null;
        /// <summary>
        /// This is the count of extra decodes that each reverse key frame receives. It stays 0
        /// until the first reverse key frame sets it in Decode_IPP.
        /// </summary>
        int _InterBuffer = 0;

        CAdpcm.clsAdpcm _adpcm = new CAdpcm.clsAdpcm(16);
        /// <summary>
        /// The delegate is kept in a field so it stays reachable for as long as the native decoder
        /// may call it. A delegate that is only passed to unmanaged code can be garbage-collected.
        /// </summary>
        CWin32.SetBufferCallback _setBufferCallback;
        Queue<byte[]> _WaveDataQueue = new Queue<byte[]>();

        /// <summary>
        /// Reading picDisplay.Handle forces the window handle to be created here, so _picHandle is
        /// usable for D3D rendering from the start.
        /// </summary>
        public TxNVRDisplay()
        {
            InitializeComponent();
            _picHandle = picDisplay.Handle;
            _setBufferCallback = new CWin32.SetBufferCallback(decoder_setBufferCallback);
        }

        /// <summary>
        /// Cleanup runs before anything is disposed, so the decode thread has left its loop before
        /// the components go away.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            Cleanup();
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region event RenderCompleted
        /// <summary>
        /// This event is raised after each drawn frame with the bitmap just drawn, the package's
        /// micro-block values or null, the key-frame flag and the package Time. The bitmap is the
        /// control's own buffer and the next frame draws over it, so a handler that keeps it needs
        /// its own copy.
        /// </summary>
        public delegate void EH_RenderCompleted(
            TxNVRDisplay sender,
            System.Drawing.Bitmap bmp,
            List<byte> blockValues,
            bool IsKeyFrame,
            int Time);
        public event EH_RenderCompleted OnRenderCompleted;

        #endregion

        #region AviExite 頻轉檔
        /// <summary>
        /// This lock guards _AviExport, _AviWriteQueue and _AviExportFileList between callers, the
        /// writer thread and ExportStop.
        /// </summary>
        byte[] _AviExportLock = new byte[1];
        string _AviExportFile = "";
        CAviExport _AviExport;
        /// <summary>
        /// This is the frame rate written to the AVI file. A value of 0 means AviWrite takes it
        /// from the first key frame's tail when it opens the file.
        /// </summary>
        int _AviExportFPS = 5;
        /// <summary>
        /// This lists every file of the current export in order. ExportStart resets it, and each
        /// 500 MiB split adds one entry.
        /// </summary>
        List<string> _AviExportFileList = new List<string>();
        /// <summary>
        /// While this flag is true, AddVideoFrame and AddAudioFrame also queue each package for
        /// export.
        /// </summary>
        bool _PlayAndExport = false;
        /// <summary>
        /// This is the folder for privacy exports. When it is empty, ExportStart creates one under
        /// the application folder, named from the current time and ShowNo.
        /// </summary>
        public string privacyExportRoot = string.Empty;
        bool _exportPrivacy = false;

        public List<string> AviExportFileList
        {
            get { return _AviExportFileList; }
        }

        /// <summary>
        /// This is the writer thread loop. It drains the queue under the export lock, then sleeps
        /// until AddExportFrame or ExportStop sets the event.
        /// </summary>
        private void AviWriteProc()
        {
            while (_TheardAviWriteFlag)
            {
                lock (_AviExportLock)
                {
                    while (_AviWriteQueue.Count > 0)
                    {
                        // When AviWrite hits an error it calls ExportStop, which empties this
                        // queue, so the loop ends after that package.
                        TxStruct.FramePackage frame = _AviWriteQueue.Dequeue();
                        if (frame.data != null)
                            AviWrite(frame);
                    }
                }
                // Once ExportStop has cleared the flag, the reset is skipped so its Set is not
                // lost. WaitOne then returns at once and the thread leaves the loop.
                if (_TheardAviWriteFlag)
                    _aviWriteEvent.Reset();
                _aviWriteEvent.WaitOne();
            }
        }

        /// <summary>
        /// This stays false until the first video key frame has opened the file, even while an
        /// export is running.
        /// </summary>
        public bool IsAviExportFileOpen
        {
            get
            {
                if (_AviExport != null && _AviExport.IsOpen)
                    return true;
                return false;
            }
        }

        /// <summary>
        /// Set this before ExportStart to choose the file name. ExportStart fills in a name when it
        /// is empty, and a privacy export replaces it.
        /// </summary>
        public string AviExportFile
        {
            get { return _AviExportFile; }
            set { _AviExportFile = value; }
        }

        /// <summary>
        /// This works like ExportStart(fps), but also turns on forwarding of every played package
        /// to the export queue.
        /// </summary>
        public void PlayAndExportStart(int fps)
        {
            _PlayAndExport = true;
            ExportStart(fps);
        }
        /// <summary>
        /// This starts a privacy export at a fixed 30 fps. The flag set here changes where
        /// ExportStart places the file.
        /// </summary>
        public void ExportStart()
        {
            _exportPrivacy = true;
            ExportStart(30);
        }
        public void ExportStart(int fps)
        {
            // A privacy export starts with 00000000.avi in its own folder. Later splits insert the
            // file count before the extension of that name.
            if(_exportPrivacy)
            {
                if(string.IsNullOrEmpty(this.privacyExportRoot))
                    privacyExportRoot = Path.Combine(Application.StartupPath, string.Format("Export_{0}_{1:D2}", DateTime.Now.ToString("yyyy_MM_dd_HH_mm_ss"), this._ShowNo));
                Directory.CreateDirectory(privacyExportRoot);
                _AviExportFile = Path.Combine(privacyExportRoot, string.Format("{0:D8}.avi", 0));
            }
            else{
                // An explicitly set AviExportFile is kept as it is. Only an empty one gets a
                // generated name under the application folder.
                if (_AviExportFile == "")
                    _AviExportFile = Application.StartupPath + "\\Export_" + DateTime.Now.ToString("yyyy_MM_dd_HH_mm_ss" + _ShowNo.ToString("D2") + ".avi");
            }

            _AviExportFPS = fps;
            // The list and queue are reset before the new exporter exists, so no package left from
            // an earlier export is written to it.
            _AviExportFileList.Clear();
            _AviWriteQueue.Clear();

            lock (_AviExportLock)
            {
                // The exporter is created closed. AviWrite opens it when the first video key frame
                // arrives.
                _AviExport = new CAviExport(_AviExportFile);
                _AviExport.isPrivacy = _exportPrivacy;
                _AviExportFileList.Add(_AviExportFile);
            }
            _TheardAviWriteFlag = true;
            // Each export starts its own writer thread. ExportStop ends it by clearing the flag
            // and setting the event.
            _TheardAviWrite = new Thread(AviWriteProc);
            _TheardAviWrite.Start();
        }

        public void ExportStop()
        {
            // Holding the export lock lets a write in progress on the writer thread finish before
            // the exporter is disposed. Errors from disposing are ignored, so the flags below are
            // still cleared.
            lock (_AviExportLock)
            {
                try
                {
                    _TheardAviWriteFlag = false;
                    _aviWriteEvent.Set();
                    _AviWriteQueue.Clear();
                    if (_AviExport != null)
                    {
                        _AviExport.Dispose();
                        _AviExport = null;
                    }
                }
                catch 
                {

                }
            }
            _PlayAndExport = false;
            _exportPrivacy = false;
        }

        Thread _TheardAviWrite;
        bool _TheardAviWriteFlag = false;
        ManualResetEvent _aviWriteEvent = new ManualResetEvent(false);
        Queue<TxStruct.FramePackage> _AviWriteQueue = new Queue<TxStruct.FramePackage>();

        /// <summary>
        /// Callers can feed this directly, or AddVideoFrame and AddAudioFrame do so during
        /// play-and-export. The event wakes the writer thread.
        /// </summary>
        public void AddExportFrame(TxStruct.FramePackage frame)
        {
            lock (_AviExportLock)
            {
                _AviWriteQueue.Enqueue(frame);
            }
            _aviWriteEvent.Set();
        }

        #region event OnDiskFull
        /// <summary>
        /// This event is raised on the writer thread when the counted size reaches
        /// AviExportAllowSpace. The export then stops.
        /// </summary>
        public delegate void EH_DISK_FULL(TxNVRDisplay sender);
        public event EH_DISK_FULL OnDiskFull;
        #endregion

        private void AviWrite(TxStruct.FramePackage frame)
        {
            bool lfAviWriteErr = false;
            
            lock (_AviExportLock)
            {
                // Opening waits for the first video key frame. Audio packages and non-key video
                // before it are dropped, so the first frame written to a file is a key frame.
                if (_AviExport != null && !_AviExport.IsOpen)
                {

                    if (frame.type != TxEnum.PackageType.Video) return;

                    if(frame.IsKeyFrame == false) return;

                    if (_AviExportFPS == 0)
                        _AviExportFPS = frame.Tail.FPS;
                    CAvi.fccCodec fcc = CAvi.fccCodec.H264;
                    // Only the HEVC codec value selects HEVC. Every other codec id is written as
                    // H264.
                    if (frame.Tail.CodecMap == (int)TxEnum.RecVideoCodec.HEVC)
                    {
                        fcc = CAvi.fccCodec.HEVC;
                    }
                    // A failed open stops the export at the end of this call. A successful open
                    // copies the package's filter flag to isSpot.
                    if (_AviExport.Open(frame.mac, _AviExportFPS, frame.Tail.FrameWidth, frame.Tail.FrameHeight, fcc) != CAvi.AVIErrCodes.err_none)
                        lfAviWriteErr = true;
                    else
                        _AviExport.isSpot = frame.VideoNeedFilter;
                }

                if(_AviExport !=null)
                    if (_AviExport.Write(frame) != CAvi.AVIErrCodes.err_none)
                        lfAviWriteErr = true;
                    else
                    {
                        // The running size counts each package's data plus 24 bytes, rounded up to
                        // an even number. For example, 1001 data bytes add 1025, which rounds to
                        // 1026.
                        _AviExport.UseSpace += frame.data.Length + sizeof(int) * 6;

                        if ((_AviExport.UseSpace % 2) > 0)
                            _AviExport.UseSpace += 1;

                        // Reaching the allowed space ends the export and raises OnDiskFull.
                        if (_AviExport.UseSpace >= _AviExport.AviExportAllowSpace)
                        {
                            lfAviWriteErr = true;

                            if (OnDiskFull != null)
                                OnDiskFull(this);
                        }
                        else if (_AviExport.UseSpace >= 524288000L)
                        {
                            //切割為另外一個檔案寫入
                            _AviExport.AviExportAllowSpace -= 524288000L;
                            // At 524,288,000 bytes (500 MiB), the file is closed and a new one is
                            // opened. The allowance loses 500 MiB and carries over. The new name
                            // is the first name in upper case with the list count placed before
                            // .AVI, so C:\Exp\a.avi is followed by C:\EXP\A1.AVI, then
                            // C:\EXP\A2.AVI.
                            var allowSpace = _AviExport.AviExportAllowSpace;
                            _AviExport.Close();
                            _AviExport.Dispose();
                            string fileName = _AviExportFile.ToUpper().Replace(".AVI", _AviExportFileList.Count.ToString() + ".AVI");
                            _AviExport = new CAviExport(fileName);
                            _AviExport.AviExportAllowSpace = allowSpace;
                            _AviExport.isPrivacy = _exportPrivacy;
                            _AviExportFileList.Add(fileName);
                        }

                    }
            }
            // ExportStop runs after this lock is released. On the writer thread the outer lock in
            // AviWriteProc is still held, and the same thread can re-enter it.
            if (lfAviWriteErr)
                ExportStop();
        }
        #endregion

        #region 影像智慧比對
        /// <summary>
        /// While this mode is on, Decode_IPP decodes only key frames and passes each one to
        /// PicCompare instead of the normal display path. Turning it off stops the parent player
        /// and closes the comparison.
        /// </summary>
        public bool IsSmartSearchMode
        {
            get
            {
                return _IsSmtMode;
            }

            set
            {
                _IsSmtMode = value;
                if (!_IsSmtMode)
                    StopCompare();
            }
        }

        bool _IsSmtMode = false;
        
        public enum CompareMode
        {
            Empty,
            MotionObj,
            StaticObj
        }

        public struct stSearchRect
        {
            public int Top;
            public int Left;
            public int Bottom;
            public int Right;
            public int Threshold;
            public int Ratio;
        }

        /// <summary>
        /// MotionObj ends at the first matching key frame. StaticObj keeps halving the time range
        /// through CompareNext. With Empty, PicCompare neither raises OnCompareOK nor stops the
        /// search.
        /// </summary>
        CompareMode _CmpMode = CompareMode.Empty;
        public CompareMode CmpMode
        {
            get
            {
                return _CmpMode;
            }

            set
            {
                _CmpMode = value;
            }
        }

        /// <summary>
        /// PicCompare draws a match only when the frame's Time lies in PlayStTime..PlayEndTime,
        /// both ends included.
        /// </summary>
        int _PlayStTime = 0;
        public int PlayStTime
        {
            get
            {
                return _PlayStTime;
            }

            set
            {
                _PlayStTime = value;
            }
        }

        int _PlayEndTime = 0;
        public int PlayEndTime
        {
            get
            {
                return _PlayEndTime;
            }

            set
            {
                _PlayEndTime = value;
            }
        }

        int _CmpIndex = 0;
        public int CmpIndex
        {
            get
            {
                return _CmpIndex;
            }

            set
            {
                _CmpIndex = value;
            }
        }

        int mSmtID = -1;
        /// <summary>
        /// This is the parent player. StopCompare stops it and CompareNext seeks it, and
        /// CompareNext uses it without a null check, so a StaticObj search needs it set.
        /// </summary>
        public TxNVRPlayer _Father = null;

        /// <summary>
        /// This opens a comparison, sets the search rectangle, threshold and ratio, and feeds it
        /// SrcBmp, a BMP file image, as the reference. The time window is also the starting range
        /// of the StaticObj halving search. LastCmpTime returns to -1 so the previous search's
        /// midpoint is forgotten.
        /// </summary>
        public void StartCompare(stSearchRect smtRect, byte[] SrcBmp, int _StTime, int _EndTime)
        {
            PlayStTime = _StTime;
            PlayEndTime = _EndTime;
            CmpStTime = _StTime;
            CmpEndTime = _EndTime;
            LastCmpTime = -1;


            mSmtID = PicProcessOpen();
            PicProcessInit(mSmtID, smtRect.Left, smtRect.Top, smtRect.Right, smtRect.Bottom, smtRect.Threshold, smtRect.Ratio);

            // Bytes 18–19 and 22–23 are the low halves of the BMP width and height fields, and
            // 0x0160 and 0x00F0 are 352 and 240. An image of any other size is redrawn to 352×240
            // before it is compared.
            if ((SrcBmp[18] != 0x60)
                || (SrcBmp[19] != 0x01)
                || (SrcBmp[22] != 0xF0)
                || (SrcBmp[23] != 0x00))
            {
                System.Drawing.Bitmap bmp = new Bitmap(new MemoryStream(SrcBmp));
                SrcBmp = CutImage(bmp, new Rectangle(0, 0, 352, 240));
                bmp.Dispose();
            }

            // Offset 14 is the BITMAPINFOHEADER and offset 54 is the pixel data of a file-format
            // BMP. The array is pinned so these addresses stay valid during the call.
            GCHandle hSrcBmp = GCHandle.Alloc(SrcBmp, GCHandleType.Pinned);
            IntPtr pBiHead = Marshal.UnsafeAddrOfPinnedArrayElement(SrcBmp, 14);
            IntPtr pBmpData = Marshal.UnsafeAddrOfPinnedArrayElement(SrcBmp, 54);
            // Method 1 is used both here and in PicCompare. The result for the reference image is
            // not checked.
            PicProcessCompare(mSmtID, pBiHead, pBmpData, SrcBmp.Length - 54, 1);
            hSrcBmp.Free();
        }

        public void StopCompare()
        {
            if (_Father != null)
                _Father.Stop();

            _IsSmtMode = false;

            // This lock lets a PicCompare call on the decode thread finish its native call before
            // the handle is closed. Setting -1 then makes later PicCompare calls skip the native
            // side.
            lock (LockCompare)
            {
                if (mSmtID != -1)
                {
                    PicProcessClose(mSmtID);
                    mSmtID = -1;
                }
            }
        }


        /// <summary>
        /// This event is raised on the decode thread. It fires when a MotionObj search finds a
        /// match, or when a StaticObj search has narrowed its range as far as it can.
        /// </summary>
        public delegate void EH_CompareOK(TxNVRDisplay sender, int ShowNo, CompareMode CmpMode);
        public event EH_CompareOK OnCompareOK;

        object LockCompare = new object();


        /// <summary>
        /// This runs on the decode thread for each key frame decoded in smart-search mode. It shows
        /// the frame unless the mode is StaticObj, renders a pooled copy, and asks the native side
        /// whether the frame matches the reference. It then either ends a MotionObj search or
        /// steers a StaticObj search to its next seek time.
        /// </summary>
        void PicCompare(byte[] byteBmp, TxStruct.FramePackage frame, int dataLen)
        {
            bool isFind = false;
            CDisplayInfo di = null;
            bool drawn = false;

            lock (LockCompare)
            {
                if (mSmtID != -1)
                {
                    byte[] SrcBmp = (byte[])byteBmp.Clone();

                    if ((SrcBmp[18] != 0x60)
                        || (SrcBmp[19] != 0x01)
                        || (SrcBmp[22] != 0xF0)
                        || (SrcBmp[23] != 0x00))
                    {
                        System.Drawing.Bitmap bmp = new Bitmap(new MemoryStream(SrcBmp));
                        SrcBmp = CutImage(bmp, new Rectangle(0, 0, 352, 240));
                        bmp.Dispose();
                    }

                    // The package metadata goes onto _diDecode before drawing, because the
                    // overlays and the ActionSN check read it from there.
                    _diDecode.RectList = frame.RectList;
                    _diDecode.Tail = frame.Tail;
                    _diDecode.FrameIndex = frame.FrameIndex;
                    _diDecode.Action = frame.Mode;
                    _diDecode.SecTick = frame.SecTick;
                    _diDecode.Flag = frame.Flag;
                    _diDecode.ActionSN = frame.ActionSN;
                    _diDecode.rc = GetShowRect(Marshal.ReadInt32(_diDecode.HdrPtr, 4), Marshal.ReadInt32(_diDecode.HdrPtr, 8));
                    _diDecode.CameraTampering = frame.CameraTampering;
                    _diDecode.ivsPoints = frame.ivsPoints;
                    _diDecode.motionEnhancedInfo = frame.motionEnhancedInfo;
                    _diDecode.lprInfos = frame.lprInfos;
                    _diDecode.cardText = frame.cardText;
                    // A StaticObj search does not show every frame it probes. Only a match inside
                    // the time window is drawn, further below.
                    if (_CmpMode != CompareMode.StaticObj)
                        StretchAndDrawToPictureBox_IPP(_diDecode, true, frame);

                    // This makes a second, pooled picture of the same frame. It is drawn if it
                    // matches inside the window, and otherwise goes back to the pool at the end.
                    di = DrawToBmp(_diDecode);
                    if (di != null)
                    {
                        di.RectList = frame.RectList;
                        di.Tail = frame.Tail;
                        di.FrameIndex = frame.FrameIndex;
                        di.Action = frame.Mode;
                        di.SecTick = frame.SecTick;
                        di.Flag = frame.Flag;
                        di.ActionSN = frame.ActionSN;
                        di.CameraTampering = frame.CameraTampering;
                        di.ivsPoints = frame.ivsPoints;
                        di.motionEnhancedInfo = frame.motionEnhancedInfo;
                        di.lprInfos = frame.lprInfos;
                        di.cardText = frame.cardText;
                    }

                    GCHandle hSrcBmp = GCHandle.Alloc(SrcBmp, GCHandleType.Pinned);
                    short cmpResult;
                    try
                    {
                        IntPtr pBiHead = Marshal.UnsafeAddrOfPinnedArrayElement(SrcBmp, 14);
                        IntPtr pBmpData = Marshal.UnsafeAddrOfPinnedArrayElement(SrcBmp, 54);
                        cmpResult = PicProcessCompare(mSmtID, pBiHead, pBmpData, SrcBmp.Length - 54, 1);
                    }
                    finally
                    {
                        hSrcBmp.Free();
                    }
                    // A nonzero result means a match. A picture box tagged SearchIng loses its
                    // image, and the tag is cleared.
                    if (cmpResult != 0)
                    {
                        if ((string)picDisplay.Tag == "SearchIng")
                            picDisplay.Image = null;
                        picDisplay.Tag = "";
                        isFind = true;
                    }

                }
            }

            // In MotionObj mode the first match ends the search, whether or not it falls inside
            // the time window.
            if (_CmpMode == CompareMode.MotionObj)
            {
                if (isFind)
                {
                    if (frame.Time >= PlayStTime && frame.Time <= 
                        PlayEndTime)
                    {
                        DrawToPictureBox(di, true);
                        drawn = true;
                    }

                    if (OnCompareOK != null)
                        OnCompareOK(this, _ShowNo, _CmpMode);

                    StopCompare();
                }
            }
            if (_CmpMode == CompareMode.StaticObj)
            {
                // In StaticObj mode the match result only steers CompareNext. When CompareNext can
                // seek no further, OnCompareOK is raised and the search stops.
                if(isFind) if ( frame.Time >= PlayStTime && frame.Time <= PlayEndTime)
                    {
                        DrawToPictureBox(di, true);
                        drawn = true;
                    }

                if (!CompareNext(frame, isFind))
                {
                    if (OnCompareOK != null)
                        OnCompareOK(this, _ShowNo, _CmpMode);

                    StopCompare();
                }
            }
            // A picture that was drawn is returned to the pool by DrawToPictureBox_IPP. Any other
            // picture goes back here.
            if (!drawn && di != null)
                _DisplayInfoBuffer.Enqueue(di);
        }

        double CmpStTime = 0;
        double CmpEndTime = 0;
        double LastCmpTime = -1;
        /// <summary>
        /// This runs a halving search over time. A match moves the end to this frame's Time, a miss
        /// moves the start there, and the parent is sought to the midpoint. It returns false,
        /// ending the search, when the range has no width or the midpoint repeats. Example: with
        /// range 0..100, a miss at 50 gives 50..100 and a seek to 75. A match at 75 then gives
        /// 50..75 and a seek to 62, which is 62.5 truncated.
        /// </summary>
        private bool CompareNext(TxStruct.FramePackage frame, bool CompareDiff)
        {
            if (CompareDiff)
                CmpEndTime = frame.Time;
            else
                CmpStTime = frame.Time;

            double TimeRange = (CmpEndTime - CmpStTime)  / 2;
            if (TimeRange > 0)
            {
                double CmpTime = (CmpStTime + TimeRange);
                if (LastCmpTime != CmpTime)
                {
                    LastCmpTime = CmpTime;
                    // SmartSearchMode is raised only around the Seek call.
                    _Father.SmartSearchMode = true;
                    _Father.Seek((int)CmpTime);
                    _Father.SmartSearchMode = false;
                    return true;
                }
                else
                {
                    return false;
                }
            }

            return false;
        }

        /// <summary>
        /// This scales the whole of img into a new 24-bit bitmap the size of rc_dst. It returns the
        /// result as BMP file bytes with headers, so offsets 14 and 54 in the compare calls point
        /// at the info header and the pixels.
        /// </summary>
        private byte[] CutImage(Bitmap img, Rectangle rc_dst)
        {
            Bitmap tmpBmp = new Bitmap(rc_dst.Width, rc_dst.Height, PixelFormat.Format24bppRgb);
            Rectangle rc_src = new Rectangle(0, 0, img.Width, img.Height);
            Graphics g = Graphics.FromImage(tmpBmp);
            g.DrawImage(img, rc_dst, rc_src, GraphicsUnit.Pixel);
            g.Dispose();

            MemoryStream ms = new MemoryStream();
            tmpBmp.Save(ms, ImageFormat.Bmp);
            tmpBmp.Dispose();
            byte[] Result_Buf = ms.ToArray();
            ms.Dispose();
            return Result_Buf;
        }


        #endregion

        private delegate void EH_ClearBackgroundImg();
        /// <summary>
        /// This moves itself to the UI thread. Clearing _diLastRender also makes LastFrameTime
        /// return 0 and captures return no bitmap until the next frame is drawn.
        /// </summary>
        public void ClearBackgroundImg()
        {
            try
            {
                if (this.InvokeRequired)
                    this.Invoke(new EH_ClearBackgroundImg(ClearBackgroundImg));
                else
                {
                    picDisplay.BackgroundImage = null;
                    picDisplay.Refresh();
                    _diLastRender = null;
                }
            }
            catch (Exception e)
            {
                CLog.WriteLine(CLog.LogType.Error, "TXNVRDisplay::ClearBackgroundImg msg={0}", e.Message);
            }
        }

        /// <summary>
        /// This is the live decode buffer, a BMP file image that the next decoded frame overwrites.
        /// </summary>
        public byte[] LastBmpBuf { get { return _diDecode.Buf; } }

        /// <summary>
        /// This returns the UTC time from the tail of the last drawn frame, or 0 when no frame has
        /// been drawn.
        /// </summary>
        public int LastFrameTime
        {
            get
            {
                if (_diLastRender != null)
                    return _diLastRender.Tail.UTCTime;
                else
                    return 0;
            }
        }       

        bool _ShowMessage = false;
        /// <summary>
        /// This is the master switch for DrawMessage. Camera name, record time and the debug lines
        /// appear only while it is on. The speed label does not depend on it.
        /// </summary>
        public bool ShowMessage
        {
            get { return _ShowMessage; }
            set
            {
                if (_ShowMessage != value)
                {
                    _ShowMessage = value;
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
                }
            }
        }

        public bool ShowSpeed { get { return _ShowSpeed; } set { if (_ShowSpeed != value) _ShowSpeed = value; } }

        #region private void WavePlay()
        public enum enumWaveFmt
        {
            _8K16bit,
            _48K16bit
        }

        enumWaveFmt _WaveFmt = enumWaveFmt._8K16bit;
        public enumWaveFmt WaveFmt
        {
            get { return _WaveFmt; }
            set { _WaveFmt = value; }
        }

        /// <summary>
        /// Switching audio on opens a player for the current WaveFmt, so WaveFmt has to be set
        /// first. A change of WaveFmt while audio is on takes effect at the next switch-on.
        /// </summary>
        bool _AudioOn = false;
        public bool AudioOn
        {
            get { return _AudioOn; }
            set
            {
                if (_AudioOn != value)
                {
                    _AudioOn = value;
                    if (_AudioOn)
                    {
                        if (_WaveFmt == enumWaveFmt._8K16bit)
                            WavePlay_8K16bit();
                        else
                            WavePlay_48K16bit();
                    }
                    else
                    {
                        WaveStop();
                    }
                }
            }
        }

        bool _SyncPlay = false;
        public bool SyncPlay
        {
            get { return _SyncPlay; }
            set
            {
                if (_SyncPlay != value)
                {
                    _SyncPlay = value;
                }
            }
        }

        /// <summary>
        /// The player pulls its data through WaveFiller. AddAudioFrame fills m_Fifo and WaveFiller
        /// reads it. Both fields are null while audio is off.
        /// </summary>
        WaveOutPlayer m_Player;
        FifoStream m_Fifo;

        byte[] m_PlayBuffer;

        /// <summary>
        /// This opens 8 kHz, 16-bit mono playback. Any failure while opening tears down the parts
        /// already made through WaveStop.
        /// </summary>
        private void WavePlay_8K16bit()
        {
            try
            {
                WaveFormat fmt16 = new WaveFormat(8000,
                    16, 1);
                              
                m_Fifo = new FifoStream();
                m_Player = new WaveOutPlayer(-1, fmt16, 8000
                    , 3, WaveFiller);

            }
            catch (Exception)
            {
                WaveStop();
            }
        }

        private void WavePlay_48K16bit()
        {
            try
            {
                WaveFormat fmt16 = new WaveFormat(48000, 16, 1);

                m_Fifo = new FifoStream();                
                m_Player = new WaveOutPlayer(-1, fmt16, 1000 , 8, WaveFiller);
            }
            catch (Exception)
            {
                WaveStop();
            }
        }

        /// <summary>
        /// The player calls this for each buffer it needs. A request is served whole from the FIFO
        /// or not at all: with too little data, the entire buffer is silence and the data waits for
        /// the next call. For example, a 16,000-byte request with 10,000 bytes queued plays silence
        /// and leaves the 10,000 bytes in place.
        /// </summary>
        private void WaveFiller(IntPtr data, int size)
        {
            if (m_Fifo != null)
            {
                // The scratch buffer only grows, so calls of the same size reuse it.
                if (m_PlayBuffer == null || m_PlayBuffer.Length < size)
                    m_PlayBuffer = new byte[size];

                if (m_Fifo.Length >= size)
                    m_Fifo.Read(m_PlayBuffer, 0, size);

                else
                {
                    for (int i = 0; i < m_PlayBuffer.Length; i++)
                        m_PlayBuffer[i] = 0;
                }
                Marshal.Copy(m_PlayBuffer, 0, data, size);
            }
        }

        /// <summary>
        /// The finally blocks clear the fields even when Dispose throws, so a later AudioOn can
        /// open a fresh player.
        /// </summary>
        private void WaveStop()
        {
            if (m_Player != null)
            {
                try
                {
                    m_Player.Dispose();
                }
                finally
                {
                    m_Player = null;
                }
            }
            if (m_Fifo != null)
            {
                try
                {
                    m_Fifo.Flush();
                    m_Fifo.Dispose();
                }
                finally
                {
                    m_Fifo = null;
                }
            }
        }
        #endregion

        /// <summary>
        /// The visible edge is lblSelect, which InitLableRegion cuts to a 3-pixel ring.
        /// </summary>
        bool _ShowEdge = false;
        public bool ShowEdge
        {
            get { return _ShowEdge; }
            set
            {
                if (_ShowEdge != value)
                {
                    _ShowEdge = value;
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
                }
            }
        }

        /// <summary>
        /// This blocks the calling thread for 100 ms while the edge is red. Update paints the red
        /// at once, because the message loop does not run in between.
        /// </summary>
        public void FlashSel()
        {
            lblSelect.BackColor = System.Drawing.Color.Red;
            lblSelect.Update();
            Thread.Sleep(100);
            lblSelect.BackColor = System.Drawing.Color.Lime;
        }

        public TxEnum.PlayStreamType PlayStreamType
        {
            get { return _PlayStreamType; }
            set
            {
                if (_PlayStreamType != value)
                {
                    _PlayStreamType = value;
                }
            }
        }
        
        /// <summary>
        /// The queue is exposed live. Callers that touch it need to lock on the queue object, as
        /// this class does.
        /// </summary>
        public Queue<TxStruct.FramePackage> DecodeFrameQueue { get { return _DecodeFrameQueue; } }

        public bool IsNoFrame { get { return _IsNoFrame; } set { _IsNoFrame = value; } }

        public bool IsDisplay { get { return _IsDisplay; } set { _IsDisplay = value; } }

        public int DecodeFrameCount { get { return _DecodeFrameQueue.Count; } }

        #region void AddVideoFrame(TxStruct.FramePackage frame, bool forceDecode)

        public CDisplayInfo LastDisplayInfo { get { return _diLastRender; } }

        /// <summary>
        /// This is the entry point for video packages. With forceDecode the package is decoded on
        /// the calling thread at once. Reversed packages wait on _FrameStack until their key frame
        /// arrives, and then all are queued: the key frame, pushed last, comes out first, followed
        /// by the others in reverse arrival order. A forward package is queued in arrival order.
        /// </summary>
        public void AddVideoFrame(TxStruct.FramePackage frame, bool forceDecode)
        {
            if (_PlayAndExport)
                AddExportFrame(frame);
            _LastAddVideoFrameTime = System.DateTime.Now;

            // Taking the package's ActionSN here is what causes pictures of older actions to be
            // skipped when drawn.
            _ActionSN = frame.ActionSN;

            if (forceDecode)
            {
                // Decode removes the head of _DecodeFrameQueue afterwards, on this path as well.
                Decode(frame);
                return;
            }

            if (frame.Reverse)
            {
                _FrameStack.Push(frame);

                if (frame.IsKeyFrame)
                {
                    while (_FrameStack.Count > 0)
                    {
                        TxStruct.FramePackage f = _FrameStack.Pop();
                        lock (_DecodeFrameQueue)
                            _DecodeFrameQueue.Enqueue(f);
                        _DecodeEvent.Set();
                    }

                }
            }
            else
            {
                // A forward package clears all reverse-play state, so switching from reverse to
                // forward discards any half-collected group.
                if (_DisplayBufferList.Count > 0)
                    _DisplayBufferList.Clear();
                if (_DisplayList.Count > 0)
                    _DisplayList.Clear();
                if (_FrameStack.Count > 0)
                    _FrameStack.Clear();

                lock (_DecodeFrameQueue)
                {
                    _DecodeFrameQueue.Enqueue(frame);
                    _DroupFrameCount++;
                }
                _DecodeEvent.Set();
            }
        }
        #endregion

        #region void AddAudioFrame(TxStruct.FramePackage frame)

        /// <summary>
        /// Sound plays only while AudioOn is set and the speed is X1; otherwise the package is only
        /// forwarded to export. Decoded samples go into m_Fifo for WaveFiller. Decoding errors are
        /// swallowed, so one bad package does not stop playback.
        /// </summary>
        public void AddAudioFrame(TxStruct.FramePackage frame)
        {
            if (_PlayAndExport)
                AddExportFrame(frame);
            if (_AudioOn & _Speed == TxEnum.PlaySpeed.X1)
            {
                try
                {
                    int size = frame.data.Length;
                    if (_WaveFmt == enumWaveFmt._8K16bit)
                    {
                        // With the 8K format, only ADPCM packages of exactly 2003 or 178 bytes are
                        // played. On a little-endian machine the 16-bit status is read with byte
                        // size-3 as the high byte and size-2 as the low byte. The index is the
                        // last byte, and the samples are the first size-3 bytes.
                        if (size == 2003 || size == 178)
                        {
                            byte[] valPred = new byte[2];
                            valPred[0] = frame.data[size - 2];
                            valPred[1] = frame.data[size - 3];
                            ushort status = BitConverter.ToUInt16(valPred, 0);
                            byte index = frame.data[size - 1];
                            byte[] data = null;
                            if (_adpcm.Decode(frame.data, 0, size - 3, ref data, status, index))
                            {
                                if (m_Fifo != null)
                                    m_Fifo.Write(data, 0, data.Length);
                            }
                        }
                    }
                    else
                    {
                        // The 48K format decodes according to the codec in the tail. ADPCM is
                        // handled as above, PCMA and PCMU go through their helpers, and any other
                        // codec is written unchanged as raw samples.
                        switch (((TxEnum.RecAudioCodec)frame.Tail.FormatMap))
                        {
                            case TxEnum.RecAudioCodec.ADPCM:
                                {
                                    if (size != 2003 && size != 178) break;

                                    byte[] valPred = new byte[2];
                                    valPred[0] = frame.data[size - 2];
                                    valPred[1] = frame.data[size - 3];
                                    ushort status = BitConverter.ToUInt16(valPred, 0);
                                    byte index = frame.data[size - 1];
                                    byte[] data = null;
                                    if (_adpcm.Decode(frame.data, 0, size - 3, ref data, status, index))
                                    {
                                        if (m_Fifo != null)
                                            m_Fifo.Write(data, 0, data.Length);                                        
                                    }

                                    break;
                                }
                            case TxEnum.RecAudioCodec.PCMA:
                                byte[] decodeDataA = CPCMA.decode(frame.data);
                                if (m_Fifo != null)
                                    m_Fifo.Write(decodeDataA, 0, decodeDataA.Length);
                                break;
                            case TxEnum.RecAudioCodec.PCMU:
                                byte[] decodeDataU = CPCMU.decode(frame.data);
                                if (m_Fifo != null)
                                    m_Fifo.Write(decodeDataU, 0, decodeDataU.Length);
                                break;
                            default:
                                if (m_Fifo != null)
                                    m_Fifo.Write(frame.data, 0, size);                               
                                break;
                        }
                    }
                }
                catch (Exception) { }
            }
        }
        #endregion

        #region int DecodeProc()

        /// <summary>
        /// This decodes one package and then dequeues the head of _DecodeFrameQueue. Paired with
        /// the Peek in DecodeProc, this removes a package only after it has been decoded.
        /// </summary>
        private void Decode(TxStruct.FramePackage frame)
        {
            switch (_VideoDecodeMode)
            {
                case VideoDecodeModes.IPP:
                    Decode_IPP(frame);
                    break;
                case VideoDecodeModes.FFMPEG:
                    break;
            }
            lock (_DecodeFrameQueue)
            {
                if (_DecodeFrameQueue.Count > 0)
                    _DecodeFrameQueue.Dequeue();
            }
        }

        /// <summary>
        /// The native decoder calls this with the picture it produced. _diDecode is resized to the
        /// reported size, and the pixels are copied in after the 54 bytes of BMP headers.
        /// </summary>
        private void decoder_setBufferCallback(ref CWin32.BMPBufferInfo p)
        {
            _BmpWidth = p.biWidth;
            _BmpHeight = p.biHeight;
            if (_diDecode != null)
                _diDecode.Reset(_BmpWidth, _BmpHeight);

            Marshal.Copy(p.buffer, _diDecode.Buf, 54, p.bufferSize);
        }

        /// <summary>
        /// This is the decode thread body. It peeks at the head package and either decodes it,
        /// drops it, or leaves it waiting. A package left in place is looked at again after
        /// Thread.Sleep(0), which is how reverse play waits for GetDisplayList to drain
        /// _DisplayList. With the queue empty, the thread sleeps on _DecodeEvent until
        /// AddVideoFrame or Cleanup sets it.
        /// </summary>
        private void DecodeProc()
        {
            // Reversed packages are decoded only while fewer than this many one-second groups wait
            // in _DisplayList.
            const int InterPolationFrames = 2;
            while (_ThreadDecodeFlag)
            {
                try
                {
                    while ((_DecodeFrameQueue.Count > 0) &&
                        (_ThreadDecodeFlag))
                    {
                        TxStruct.FramePackage frame = new TxStruct.FramePackage();
                        lock (_DecodeFrameQueue)
                        {
                            if (_DecodeFrameQueue.Count > 0)
                                frame = _DecodeFrameQueue.Peek();
                        }

                        switch (_VideoDecodeMode)
                        {
                            case VideoDecodeModes.IPP:
                                // Stream_B and Stream_BS decode every package, apart from the
                                // reverse-play wait.
                                if ((_PlayStreamType == TxEnum.PlayStreamType.Stream_B) ||
                                    (_PlayStreamType == TxEnum.PlayStreamType.Stream_BS))

                                {
                                    if (frame.Mode == CTxTcp.PlayActionCode.Play_Sync_Backward)
                                    {
                                        if (frame.Reverse)
                                        {
                                            if (_DisplayList.Count < InterPolationFrames)
                                            {
                                                Decode(frame);
                                            }
                                        }
                                        else
                                        {
                                            Decode(frame);
                                        }
                                    }
                                    else
                                        Decode(frame);
                                }
                                else
                                {
                                    switch (frame.Mode)
                                    {
                                        case CTxTcp.PlayActionCode.Play_Sync_Forward:
                                            Decode(frame);
                                            break;
                                        case CTxTcp.PlayActionCode.Play_Sync_Backward:
                                            if (frame.Reverse)
                                            {
                                                if (_DisplayList.Count < InterPolationFrames)
                                                {
                                                    Decode(frame);
                                                }
                                            }
                                            else
                                            {
                                                // For a Play_Sync_Backward package that is not
                                                // reversed, only key frames are decoded. Other
                                                // frames are removed without being decoded.
                                                if (frame.IsKeyFrame)
                                                {
                                                    Decode(frame);

                                                }
                                                else
                                                {
                                                    lock (_DecodeFrameQueue)
                                                    {
                                                        if (_DecodeFrameQueue.Count > 0)
                                                            _DecodeFrameQueue.Dequeue();
                                                    }
                                                }
                                            }
                                            break;
                                        case CTxTcp.PlayActionCode.Play_Sync_SeekFrame:
                                        case CTxTcp.PlayActionCode.Play_Sync_Seek:
                                            Decode(frame);
                                            break;
                                    }
                                }
                                break;
                            case VideoDecodeModes.FFMPEG:
                                {
                                    switch (frame.Mode)
                                    {
                                        case CTxTcp.PlayActionCode.Play_Sync_Backward:
                                            {
                                                if (frame.Reverse)
                                                {
                                                    if (_DisplayList.Count < InterPolationFrames)
                                                    {
                                                        Decode(frame);
                                                    }
                                                }
                                                else
                                                {
                                                    if (frame.IsKeyFrame)
                                                    {
                                                        Decode(frame);
                                                    }
                                                    else
                                                    {
                                                        lock (_DecodeFrameQueue)
                                                        {
                                                            if (_DecodeFrameQueue.Count > 0)
                                                                _DecodeFrameQueue.Dequeue();
                                                        }
                                                    }
                                                }

                                                break;
                                            }
                                        default:
                                            Decode(frame);
                                            break;
                                    }
                                    break;
                                }
                        }
                        // Yielding the time slice keeps a package waiting in place from holding
                        // the CPU.
                        Thread.Sleep(0);
                    }

                }
                catch (Exception ex)
                {
                    CLog.WriteLine(CLog.LogType.Error, "TxNVRDisplay::DecodeProc:{0}", ex.Message);
                }
                // After Cleanup has cleared the flag, skipping the reset keeps its Set from being
                // lost, so WaitOne returns and the loop ends.
                if (_ThreadDecodeFlag)
                {
                    _DecodeEvent.Reset();
                }
                _DecodeEvent.WaitOne();
            }
        }
        #endregion

                #region int Decode_IPP(TxStruct.FramePackage frame)
        /// <summary>
        /// This decodes one package into _diDecode through the native decoder. Forward packages are
        /// drawn at once when their flags ask for it. Reversed packages are decoded in stream order
        /// and their pictures stacked. At the next key frame the stack is emptied newest first into
        /// AddDisplayFrame, so the previous group plays backward.
        /// </summary>
        private void Decode_IPP(TxStruct.FramePackage frame)
        {
            if (frame.data == null)
                return;

            // A size change, or a missing decoder, triggers a reinit through Reset, which creates
            // the decoder if it does not exist.
            if ((frame.Tail.FrameWidth != _BmpWidth) || (frame.Tail.FrameHeight != _BmpHeight) || _H264_IPP == null)
            {
                _BmpWidth = frame.Tail.FrameWidth;
                _BmpHeight = frame.Tail.FrameHeight;
                Reset();
            }


            IntPtr p = IntPtr.Zero;

            // The package bytes are pinned so the native decoder can read them in place. The pin
            // is released at the end of the method.
            GCHandle PinnedKeyData = GCHandle.Alloc(frame.data, GCHandleType.Pinned);
            if (IntPtr.Size == 8)
            { // 64-bit
                IntPtr tmp = PinnedKeyData.AddrOfPinnedObject();
                p = new IntPtr(tmp.ToInt64());
            }
            else
            { // 32-bit
                p = new IntPtr(PinnedKeyData.AddrOfPinnedObject().ToInt32());
            }

            TxEnum.RecVideoCodec codecMap = (TxEnum.RecVideoCodec)frame.Tail.CodecMap;

            if (_IsSmtMode)
            {
                if (frame.IsKeyFrame)
                {
                    // Smart search decodes key frames only, with deinterlace 1. A result of 0 or
                    // more, or -11, counts as a picture for PicCompare.
                    int res_s = _H264_IPP.Decode(p, frame.data.Length,
                                         _diDecode.HdrPtr,
                                         _diDecode.DataPtr,
                                       _diDecode.Buf.Length - 54, 1, frame.VideoNeedFilter, codecMap,_setBufferCallback);
                    if (res_s >= 0 || res_s == -11)
                    {
                        PicCompare(_diDecode.Buf, frame, frame.data.Length);
                    }
                }
            }
            else
            {
                if (frame.Reverse == false)
                {
                    // Forward decoding uses the deinterlace setting from the package's tail.
                    int res = _H264_IPP.Decode(p, frame.data.Length,
                                             _diDecode.HdrPtr,
                                             _diDecode.DataPtr,
                                             _diDecode.Buf.Length - 54, (int)frame.Tail.DeInterlace, frame.VideoNeedFilter, codecMap,_setBufferCallback);

                    if (res >= 0 || res == -11)
                    {
                        // The frame is drawn only when the package is flagged Show or
                        // ShowBackgroundImage. ShowBackgroundImage takes precedence and sets the
                        // picture as the box's background.
                        if (((frame.Flag & CNVRClientRead.PackageFlag.ShowBackgroundImage) == CNVRClientRead.PackageFlag.ShowBackgroundImage) ||
                            ((frame.Flag & CNVRClientRead.PackageFlag.Show) == CNVRClientRead.PackageFlag.Show))
                        {
                            _diDecode.RectList = frame.RectList;
                            _diDecode.Tail = frame.Tail;
                            _diDecode.FrameIndex = frame.FrameIndex;
                            _diDecode.Action = frame.Mode;
                            _diDecode.SecTick = frame.SecTick;
                            _diDecode.Flag = frame.Flag;
                            _diDecode.ActionSN = frame.ActionSN;
                            _diDecode.rc = GetShowRect(Marshal.ReadInt32(_diDecode.HdrPtr, 4), Marshal.ReadInt32(_diDecode.HdrPtr, 8));
                            _diDecode.CameraTampering = frame.CameraTampering;
                            _diDecode.ivsPoints = frame.ivsPoints;
                            _diDecode.motionEnhancedInfo = frame.motionEnhancedInfo;
                            _diDecode.lprInfos = frame.lprInfos;
                            _diDecode.cardText = frame.cardText;
                            if ((frame.Flag & CNVRClientRead.PackageFlag.ShowBackgroundImage) == CNVRClientRead.PackageFlag.ShowBackgroundImage)
                            {
                                StretchAndDrawToPictureBox_IPP(_diDecode, true, frame);
                            }
                            else if ((frame.Flag & CNVRClientRead.PackageFlag.Show) == CNVRClientRead.PackageFlag.Show)
                            {
                                StretchAndDrawToPictureBox_IPP(_diDecode, false, frame);
                            }
                        }
                    }
                    else if (res < 0 &&
                        res != (int)CH264.DecodeErrCode.DisplayOut &&
                        res != (int)CH264.DecodeErrCode.NeedData &&
                        res != (int)CH264.DecodeErrCode.NeedSync)
                    {
                        // Any other negative result resets the decoder. DisplayOut, NeedData and
                        // NeedSync leave its state alone.
                        _H264_IPP.Reset();
                    }

                }
                else
                {
                    if (frame.IsKeyFrame)
                    {
                        // The list is reversed so index 0 holds the newest package, matching the
                        // order in which pictures are popped.
                        _ReverseFrameBufferList.Reverse();

                        // Decoding the key frame _InterBuffer more times pushes out the pictures
                        // the decoder still holds from the previous group.
                        for (int i = 0; i < _InterBuffer; i++)
                        {
                            int res = _H264_IPP.Decode(p, frame.data.Length, 
                                _diDecode.HdrPtr,
                                             _diDecode.DataPtr,
                                             _diDecode.Buf.Length - 54,
                                              1, frame.VideoNeedFilter, codecMap,_setBufferCallback);
                            if (res >= 0 || res == -11)
                            {
                                CDisplayInfo di = DrawToBmp(_diDecode);

                                if (di != null)
                                    _BmpInfoStack.Push(di);
                            }
                        }

                        // Pictures are popped newest first. While at least _InterBuffer pictures
                        // remain below, the popped picture takes the metadata of the newest
                        // unmatched package and goes to AddDisplayFrame, or back to the pool if
                        // the action changed. The last _InterBuffer pictures popped have no
                        // package and return to the pool. Example: with _InterBuffer 2 and three
                        // packages there are five pictures; the first three are paired and the
                        // last two pooled.
                        while (_BmpInfoStack.Count > 0)
                        {
                            CDisplayInfo di = _BmpInfoStack.Pop();

                            if (_BmpInfoStack.Count >= _InterBuffer)
                            {
                                TxStruct.FramePackage f = _ReverseFrameBufferList[0];
                                di.RectList = f.RectList;
                                di.Tail = f.Tail;
                                di.FrameIndex = f.FrameIndex;
                                di.Action = f.Mode;
                                di.SecTick = f.SecTick;
                                di.Flag = f.Flag;
                                di.ActionSN = f.ActionSN;
                                di.CameraTampering = f.CameraTampering;
                                di.ivsPoints = f.ivsPoints;
                                di.motionEnhancedInfo = f.motionEnhancedInfo;
                                di.lprInfos = f.lprInfos;
                                di.cardText = f.cardText;
                                di.Time = f.Time;
                                di.IsKeyFrame = f.IsKeyFrame;
                                di.microBlocks = f.microBlocks;
                                _ReverseFrameBufferList.RemoveAt(0);
                                if (_ActionSN == di.ActionSN)
                                    AddDisplayFrame(di);
                                else
                                    _DisplayInfoBuffer.Enqueue(di);
                            }
                            else
                                _DisplayInfoBuffer.Enqueue(di);
                        }
                        _BmpInfoStack.Clear();
                        _ReverseFrameBufferList.Clear();

                        // Only the first reverse key frame reaches this branch. The decoder is
                        // reset and the key frame decoded twice, and a positive result from the
                        // second call becomes _InterBuffer. The loop then decodes it until it has
                        // been decoded _InterBuffer + 1 times in all, so a result of 3 means four
                        // decodes.
                        if (_InterBuffer == 0)
                        {
                            _H264_IPP.Reset();

                            int res = _H264_IPP.Decode(p, frame.data.Length,
                                                 _diDecode.HdrPtr,
                                                 _diDecode.DataPtr,
                                                 _diDecode.Buf.Length - 54,
                                                   1, frame.VideoNeedFilter, codecMap,_setBufferCallback);
                            res = _H264_IPP.Decode(p, frame.data.Length,
                                                 _diDecode.HdrPtr,
                                                 _diDecode.DataPtr,
                                                 _diDecode.Buf.Length - 54,
                                                   1, frame.VideoNeedFilter, codecMap,_setBufferCallback);
                            if (res > 0 && _InterBuffer == 0)
                                _InterBuffer = res;

                            for (int i = 2; i <= _InterBuffer; i++)
                            {
                                res = _H264_IPP.Decode(p, frame.data.Length,
                                                 _diDecode.HdrPtr,
                                                 _diDecode.DataPtr,
                                                 _diDecode.Buf.Length - 54,
                                                   1, frame.VideoNeedFilter, codecMap,_setBufferCallback);
                            }

                            if (res >= 0 || res == -11)
                            {
                                CDisplayInfo di = DrawToBmp(_diDecode);

                                if (di != null)
                                {
                                    _BmpInfoStack.Push(di);
                                    _ReverseFrameBufferList.Add(frame);
                                }
                            }
                            else
                            {
                                _H264_IPP.Reset();
                            }
                        }
                        else
                        {
                            // Once _InterBuffer is known, the key frame starts the new group with
                            // a single decode.
                            int res = _H264_IPP.Decode(p, frame.data.Length,
                                                 _diDecode.HdrPtr,
                                                 _diDecode.DataPtr,
                                                 _diDecode.Buf.Length - 54,
                                                 1, frame.VideoNeedFilter, codecMap,_setBufferCallback );
                            if (res >= 0 || res == -11)
                            {
                                CDisplayInfo di = DrawToBmp(_diDecode);
                                if (di != null)
                                {
                                    _BmpInfoStack.Push(di);
                                    _ReverseFrameBufferList.Add(frame);
                                }
                            }
                            else
                            {
                                _H264_IPP.Reset();
                            }
                        }
                    }
                    else
                    {
                        // Non-key reversed packages are decoded in order, and each picture is
                        // stacked together with its package.
                        int res = _H264_IPP.Decode(p, frame.data.Length,
                                                 _diDecode.HdrPtr,
                                                 _diDecode.DataPtr,
                                                 _diDecode.Buf.Length - 54,
                                                 1, frame.VideoNeedFilter, codecMap,_setBufferCallback);
                        if (res >= 0 || res == -11)
                        {
                            CDisplayInfo di = DrawToBmp(_diDecode);

                            if (di != null)
                            {
                                _BmpInfoStack.Push(di);
                                _ReverseFrameBufferList.Add(frame);
                            }
                        }
                        else
                        {
                            _H264_IPP.Reset();
                        }

                    }
                }
            }

            if (PinnedKeyData.IsAllocated)
                PinnedKeyData.Free();
        }
        #endregion

        #region void AddDispalyFrame(CDisplayInfo di)

        /// <summary>
        /// This groups pictures by UTC second. When a picture from a new second arrives, the
        /// pictures gathered so far get SecTick offsets spread evenly over 1000 ms and move to
        /// _DisplayList as one group. The new picture starts the next group. Example: four pictures
        /// get ticks 0, 250, 500 and 750. A group moves only once a later second has arrived.
        /// </summary>
        void AddDisplayFrame(CDisplayInfo di)
        {
            if (_DisplayBufferList.Count > 0 && _DisplayBufferList[0].Tail.UTCTime != di.Tail.UTCTime)
            {
                List<CDisplayInfo> l = new List<CDisplayInfo>();
                // The check above guarantees at least one buffered picture here.
                int TimeSpan = 1000 / _DisplayBufferList.Count;

                for (int i = 0; i < _DisplayBufferList.Count; i++)
                {
                    CDisplayInfo diTmp = _DisplayBufferList[i];

                    _DisplayBufferList[i].SecTick = i * TimeSpan;

                    l.Add(diTmp);
                }
                _DisplayBufferList.Clear();

                lock (_DisplayList)
                    _DisplayList.Add(l);
            }
            _DisplayBufferList.Add(di);
        }

        /// <summary>
        /// This removes and returns the oldest group, so each group is handed out once. It returns
        /// null when none is waiting.
        /// </summary>
        public List<CDisplayInfo> GetDisplayList()
        {
            List<CDisplayInfo> l = null;
            lock (_DisplayList)
                if (_DisplayList.Count > 0)
                {
                    l = _DisplayList[0];
                    _DisplayList.RemoveAt(0);
                }
            return l;
        }
        #endregion

        #region void FillBmpInfo(AlneNix.CTxTcpParser.VideoFrameInfo frame, int dataLen, TxStruct.FrameTail Tail, CDisplayInfo di)
        /// <summary>
        /// This reads the motion rectangles stored after the video bytes and the tail. The layout
        /// is a marker byte equal to 1, a 16-bit count, then for each rectangle four 32-bit values
        /// (left, top, right, bottom) in machine byte order. For example, 10, 20, 50, 60 becomes
        /// Rectangle(10, 20, 40, 40). RectList is replaced only when the count is above zero.
        /// </summary>
        private void FillBmpInfo(AlneNix.CTxTcpParser.VideoFrameInfo frame, int dataLen, TxStruct.FrameTail Tail, CDisplayInfo di)
        {
            di.FrameIndex = frame.Index;
            if (Tail.AlarmStat_Motion == 1)
            {
                int offset = dataLen + TAIL_LENGTH;
                if (frame.Data[offset] == 1)
                {
                    offset++;
                    byte[] rectCountBuffer = new byte[2];
                    rectCountBuffer[0] = frame.Data[offset];
                    rectCountBuffer[1] = frame.Data[offset + 1];
                    short rectCount = BitConverter.ToInt16(rectCountBuffer, 0);

                    if (rectCount > 0)
                    {
                        di.RectList = new List<Rectangle>();
                    }
                    offset += 2;
                    for (short i = 0; i < rectCount; i++)
                    {
                        //用來劃Motion 框框

                        byte[] bLeft = new byte[4];
                        bLeft[0] = frame.Data[offset];
                        bLeft[1] = frame.Data[offset + 1];
                        bLeft[2] = frame.Data[offset + 2];
                        bLeft[3] = frame.Data[offset + 3];
                        int Left = BitConverter.ToInt32(bLeft, 0);
                        offset += sizeof(int);

                        byte[] bTop = new byte[4];
                        bTop[0] = frame.Data[offset];
                        bTop[1] = frame.Data[offset + 1];
                        bTop[2] = frame.Data[offset + 2];
                        bTop[3] = frame.Data[offset + 3];
                        int Top = BitConverter.ToInt32(bTop, 0);
                        offset += sizeof(int);

                        byte[] bRight = new byte[4];
                        bRight[0] = frame.Data[offset];
                        bRight[1] = frame.Data[offset + 1];
                        bRight[2] = frame.Data[offset + 2];
                        bRight[3] = frame.Data[offset + 3];
                        int Right = BitConverter.ToInt32(bRight, 0);
                        offset += sizeof(int);

                        byte[] bBottom = new byte[4];
                        bBottom[0] = frame.Data[offset];
                        bBottom[1] = frame.Data[offset + 1];
                        bBottom[2] = frame.Data[offset + 2];
                        bBottom[3] = frame.Data[offset + 3];
                        int Bottom = BitConverter.ToInt32(bBottom, 0);
                        offset += sizeof(int);

                        Rectangle rc = new Rectangle(Left, Top, Right - Left, Bottom - Top);
                        di.RectList.Add(rc);
                    }
                }
            }
        }

        #endregion

        #region void DrawToPictureBox(CDisplayInfo di)

        /// <summary>
        /// PicCompare uses this to show a pooled picture. Only IPP mode draws anything.
        /// </summary>
        public void DrawToPictureBox(CDisplayInfo di, bool BackgroundImage)
        {
            switch (_VideoDecodeMode)
            {
                case VideoDecodeModes.IPP:
                    DrawToPictureBox_IPP(di, BackgroundImage);
                    break;
                case VideoDecodeModes.FFMPEG:
                    break;
                default:
                    return;
            }
        }
        #endregion

        #region void StretchAndDrawToPictureBox_IPP(CDisplayInfo di, bool BackgroundImage, TxStruct.FramePackage frame)

        /// <summary>
        /// This draws a decoded frame straight from its BMP buffer. It crops and stretches the
        /// frame into _diRender at picture-box size, adds the overlays, then shows it as a
        /// background image or blits it. It also refreshes _diLastRender and raises
        /// OnRenderCompleted. Frames of an earlier action are skipped.
        /// </summary>
        public void StretchAndDrawToPictureBox_IPP(CDisplayInfo di, bool BackgroundImage, TxStruct.FramePackage frame)
        {
            if (di != null && di.bmp != null && di.ActionSN == _ActionSN)
            {
                _IsNoFrame = false;

                lock (_ResetLock)
                {
                    int DisplayWidth = picDisplay.Size.Width;
                    int DisplayHeight = picDisplay.Size.Height;
                    // After a resize the render buffer is rebuilt and this frame is dropped. The
                    // next frame draws at the new size.
                    if (_diRender.bmp.Width != DisplayWidth || _diRender.bmp.Height != DisplayHeight)
                    {
                        _diRender.Dispose();
                        _diRender = new CDisplayInfo(DisplayWidth, DisplayHeight);
                        return;
                    }


                    // These are the width and height of the decoded picture, read from its
                    // BITMAPINFOHEADER.
                    int hdrWidth = Marshal.ReadInt32(di.HdrPtr, 4);
                    int hdrHeight = Marshal.ReadInt32(di.HdrPtr, 8);
                    Rectangle rc = GetShowRect(hdrWidth, hdrHeight);
                    _diRender.rc = rc;
                    BitmapData bmpData = _diRender.bmp.LockBits(new Rectangle(0, 0, _diRender.bmp.Width, _diRender.bmp.Height), ImageLockMode.WriteOnly, PixelFormat.Format24bppRgb);

                    try
                    {
                        CWin32.StretchDIB(_diRender.HdrPtr, bmpData.Scan0, 0, 0, DisplayWidth, DisplayHeight, di.HdrPtr, di.DataPtr, _diRender.rc.X, _diRender.rc.Y, _diRender.rc.Width, _diRender.rc.Height);
                    }
                    catch (Exception) { }
                    _diRender.bmp.UnlockBits(bmpData);

                    // A negative height marks the DIB as top-down, matching the row order that
                    // LockBits gives. The height is made positive again at the end of the method,
                    // so the next StretchDIB sees the usual header.
                    Marshal.WriteInt32(_diRender.HdrPtr, 8, -DisplayHeight);

                    UpdateFPS();

                    Graphics g = Graphics.FromImage(_diRender.bmp);
                    lock (_TextLock) DrawMessage(g, di, DisplayWidth, DisplayHeight);
                    ShowMotionRect(g, di);
                    lock (_TextLock) ShowCardText(g, di);
                    if (di.ivsPoints != null)
                    {
                        foreach (IVSTypes ivsType in di.ivsPoints.Keys)
                        {
                            ShowIVSAlarm(g, di, ivsType);
                        }
                    }
                    if (di.motionEnhancedInfo != null)
                    {
                        foreach (IVSTypes ivsType in di.motionEnhancedInfo.Keys)
                        {
                            ShowMotionEnhancedAlarm(g, di, ivsType);
                        }
                    }
                    g.Dispose();

                    if (picDisplay.IsDisposed == false)
                    {
                        if (BackgroundImage)
                        {
                            if (picDisplay.BackgroundImageLayout != ImageLayout.Stretch)
                            {
                                picDisplay.BackgroundImageLayout = ImageLayout.Stretch;
                            }
                            // The picture box gets its own copy, because the next frame draws over
                            // _diRender.
                            picDisplay.BackgroundImage = (Bitmap)_diRender.bmp.Clone();

                        }
                        else
                        {
                            // A 24-bit row whose width is divisible by 4 needs no padding, so the
                            // LockBits rows line up with the DIB rows the blit expects.
                            if (DisplayWidth % 4 == 0 && DisplayHeight % 4 == 0)
                            {
                                bmpData = _diRender.bmp.LockBits(new Rectangle(0, 0, _diRender.bmp.Width, _diRender.bmp.Height), ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb);

                                try
                                {
                                    if (_RenderMode == RenderModes.D3D)
                                    {
                                        _H264_IPP.VideoRenderFrame(_picHandle, 0, 0, DisplayWidth, DisplayHeight, 0, 0, 0, (uint)DisplayHeight, bmpData.Scan0, _diRender.HdrPtr, 0);
                                    }
                                    else
                                    {
                                        IntPtr hdc = _DisplayGraphic.GetHdc();
                                        CWin32.SetDIBitsToDevice(hdc, 0, 0, DisplayWidth, DisplayHeight, 0, 0, 0, (uint)DisplayHeight, bmpData.Scan0, _diRender.HdrPtr, 0);
                                        _DisplayGraphic.ReleaseHdc(hdc);
                                    }
                                }
                                catch (Exception) { }
                                _diRender.bmp.UnlockBits(bmpData);
                            }
                        }
                        // _diLastRender is reallocated only when the decoded size changes. It then
                        // receives this frame's metadata.
                        if (_diLastRender == null)
                        {
                            _diLastRender = new CDisplayInfo(hdrWidth, hdrHeight);
                        }
                        else
                        {
                            if (hdrWidth != _diLastRender.bmp.Width ||
                                hdrHeight != _diLastRender.bmp.Height)
                            {
                                _diLastRender = new CDisplayInfo(hdrWidth, hdrHeight);
                            }
                        }
                        _diLastRender.RectList = di.RectList;
                        _diLastRender.Tail = di.Tail;
                        _diLastRender.FrameIndex = di.FrameIndex;
                        _diLastRender.Action = di.Action;
                        _diLastRender.SecTick = di.SecTick;
                        _diLastRender.Flag = di.Flag;
                        _diLastRender.ActionSN = di.ActionSN;
                        _diLastRender.CameraTampering = di.CameraTampering;
                        _diLastRender.ivsPoints = di.ivsPoints;
                        _diLastRender.motionEnhancedInfo = di.motionEnhancedInfo;
                        // With a subscriber, the event receives the render buffer itself and
                        // _diLastRender keeps its previous bitmap. Only when there is no
                        // subscriber is a copy of this frame stored for captures.
                        if (OnRenderCompleted != null)
                        {
                            if (frame.microBlocks != null)
                                OnRenderCompleted(this, _diRender.bmp, frame.microBlocks.blockValues, frame.IsKeyFrame, frame.Time);
                            else
                                OnRenderCompleted(this, _diRender.bmp, null, frame.IsKeyFrame, frame.Time);
                        }
                        else
                        {
                            _diLastRender.rc = GetShowRect(DisplayWidth, DisplayHeight);
                            _diLastRender.bmp = (Bitmap)_diRender.bmp.Clone();
                        }

                    }
                Marshal.WriteInt32(_diRender.HdrPtr, 8, Math.Abs(Marshal.ReadInt32(_diRender.HdrPtr, 8)));
                }
            }
        }
        #endregion

        #region void DrawToPictureBox_IPP(CDisplayInfo di)
        /// <summary>
        /// Draws overlays onto a picture that was already stretched and shows it. A copy of a key
        /// frame becomes the last rendered frame used for captures. The buffer is always returned
        /// to the pool afterwards.
        /// </summary>
        public void DrawToPictureBox_IPP(CDisplayInfo di, bool BackgroundImage)
        {
            try
            {
                // Pictures of an earlier action are not drawn.
                if (di != null && di.bmp != null && di.ActionSN == _ActionSN)
                {
                    _IsNoFrame = false;

                    int width = di.bmp.Width;
                    int height = di.bmp.Height;
                    UpdateFPS();

                    Graphics g = Graphics.FromImage(di.bmp);
                    lock (_TextLock) DrawMessage(g, di, width, height);
                    ShowMotionRect(g, di);
                    lock (_TextLock) ShowCardText(g, di);
                    if (di.ivsPoints != null)
                    {
                        foreach (IVSTypes ivsType in di.ivsPoints.Keys)
                        {
                            ShowIVSAlarm(g, di, ivsType);
                        }
                    }
                    if (di.motionEnhancedInfo != null)
                    {
                        foreach (IVSTypes ivsType in di.motionEnhancedInfo.Keys)
                        {
                            ShowMotionEnhancedAlarm(g, di, ivsType);
                        }
                    }
                    g.Dispose();

                    {
                        {
                            if (picDisplay.IsDisposed == false)
                            {
                                if (BackgroundImage)
                                {
                                    if (picDisplay.BackgroundImageLayout != ImageLayout.Stretch)
                                    {
                                        picDisplay.BackgroundImageLayout = ImageLayout.Stretch;
                                    }
                                    picDisplay.BackgroundImage = (Bitmap)di.bmp.Clone();
                                }
                                else
                                {
                                    if (width % 4 == 0 && height % 4 == 0)
                                    {
                                        BitmapData bmpData = di.bmp.LockBits(new Rectangle(0, 0,
                                            width, height), ImageLockMode.ReadOnly,
                                            PixelFormat.Format24bppRgb);

                                        try
                                        {
                                            // D3D is used only for pictures wider than 400 and
                                            // taller than 300. Smaller pictures always go through
                                            // GDI.
                                            if (width > 400 && height > 300)
                                            {
                                                if (_RenderMode == RenderModes.D3D)
                                                {
                                                    _H264_IPP.VideoRenderFrame(_picHandle, 0, 0, width, height, 0, 0, 0, (uint)height, bmpData.Scan0, di.HdrPtr, 0);
                                                }
                                                else
                                                {
                                                    IntPtr hdc = _DisplayGraphic.GetHdc();
                                                    CWin32.SetDIBitsToDevice(hdc, 0, 0, width, height, 0, 0, 0, (uint)height, bmpData.Scan0, di.HdrPtr, 0);
                                                    _DisplayGraphic.ReleaseHdc(hdc);
                                                }
                                            }
                                            else
                                            {
                                                IntPtr hdc = _DisplayGraphic.GetHdc();
                                                CWin32.SetDIBitsToDevice(hdc, 0, 0, width, height, 0, 0, 0, (uint)height, bmpData.Scan0, di.HdrPtr, 0);
                                                _DisplayGraphic.ReleaseHdc(hdc);
                                            }
                                        }
                                        catch (Exception) { }
                                        di.bmp.UnlockBits(bmpData);
                                    }

                                }
                            }
                            // The check reads the key-frame flag from the tail. The copy keeps the
                            // bitmap, the crop rectangle and the metadata, but not the overlay
                            // lists.
                            if (di.Tail.IsKeyFrame == 1)
                            {
                                CDisplayInfo last = new CDisplayInfo();
                                last.bmp = (Bitmap)di.bmp.Clone();
                                last.rc = di.rc;
                                last.Tail = di.Tail;
                                last.Time = di.Time;
                                last.FrameIndex = di.FrameIndex;
                                last.Action = di.Action;
                                last.SecTick = di.SecTick;
                                last.Flag = di.Flag;
                                last.ActionSN = di.ActionSN;
                                last.IsKeyFrame = di.IsKeyFrame;
                                _diLastRender = last;
                            }
                            if (OnRenderCompleted != null)
                            {
                                if (di.microBlocks != null)
                                    OnRenderCompleted(this, di.bmp, di.microBlocks.blockValues, di.IsKeyFrame, di.Time);
                                else
                                    OnRenderCompleted(this, di.bmp, null, di.IsKeyFrame, di.Time);
                            }

                            _DisplayInfoBuffer.Enqueue(di);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                CLog.WriteLine(CLog.LogType.Error, "TxNVRDisplay::DrawToPictureBox msg={0}", e.Message);
            }
        }
        #endregion

        /// <summary>
        /// This is true while reverse-play groups are waiting for GetDisplayList.
        /// </summary>
        public bool HasDisplayData
        {
            get
            {
                return _DisplayList.Count > 0;
            }
        }

        /// <summary>
        /// 取得需擷取的畫面，因 Render 的 buffer有可先大後小，為了等比例而捨棄某些像素。
        /// </summary>
        /// <param name="w"></param>
        /// <param name="h"></param>
        /// <returns></returns>
        private Rectangle GetShowRect(int w, int h)
        {
                // For example, a 720×480 picture gives Rectangle(12, 6, 696, 468): 12 pixels come
                // off each side and 6 off the top and bottom.
                return new Rectangle(12, 6, w - 24, h - 12);
        }



        #region CDisplayInfo DrawToBmp(CDisplayInfo di)
        /// <summary>
        /// This takes a pool buffer at picture-box size and stretches the cropped decoded picture
        /// into it, leaving the header height negative for top-down blits. The caller holds the
        /// result until it goes back through _DisplayInfoBuffer.Enqueue, directly or via
        /// DrawToPictureBox_IPP.
        /// </summary>
        public CDisplayInfo DrawToBmp(CDisplayInfo di)
        {
            lock (_ResetLock)
            {
                int DisplayWidth = picDisplay.Size.Width;
                int DisplayHeight = picDisplay.Size.Height;

                CDisplayInfo bi = _DisplayInfoBuffer.GetDisplayInfo(DisplayWidth, DisplayHeight);
                int w = Marshal.ReadInt32(di.HdrPtr, 4);
                int h = Marshal.ReadInt32(di.HdrPtr, 8);
                Rectangle rc = GetShowRect(w, h);

                bi.rc = rc;

                BitmapData bmpData = bi.bmp.LockBits(new Rectangle(0, 0, bi.bmp.Width, bi.bmp.Height), ImageLockMode.WriteOnly, PixelFormat.Format24bppRgb);

                try
                {
                    CWin32.StretchDIB(bi.HdrPtr, bmpData.Scan0, 0, 0, DisplayWidth, DisplayHeight, di.HdrPtr, di.DataPtr, bi.rc.X, bi.rc.Y, bi.rc.Width, bi.rc.Height);
                }
                catch (Exception) { }
                bi.bmp.UnlockBits(bmpData);

                Marshal.WriteInt32(bi.HdrPtr, 8, -DisplayHeight);

                return bi;
            }
        }

        /// <summary>
        /// This shows a copy of the last drawn frame as a stretched background. When nothing has
        /// been drawn, it clears the background.
        /// </summary>
        public void DrawBackgroundImage()
        {
            if (_diLastRender != null)
            {
                if (picDisplay.BackgroundImageLayout != ImageLayout.Stretch)
                {
                    picDisplay.BackgroundImageLayout = ImageLayout.Stretch;
                }
                if(_diLastRender.bmp != null)
                    picDisplay.BackgroundImage = (Bitmap)_diLastRender.bmp.Clone();
            }
            else
            {
                picDisplay.BackgroundImage = null;
            }
        }

        private delegate void EH_DrawToPictureBox(CDisplayInfo di);

        #endregion

        #region void ClearFrame()

        /// <summary>
        /// This drops everything queued or buffered for display and resets the decoder. With
        /// _ActionSN at 0, any picture still in flight from an older action is skipped until the
        /// next AddVideoFrame sets a new serial.
        /// </summary>
        public void ClearFrame()
        {
            _DroupFrameCount = 0;
            _ActionSN = 0;

            lock (_DecodeFrameQueue)
            {
                _DecodeFrameQueue.Clear();
            }
            lock (_DisplayList)
            {
                _DisplayList.Clear();

                for (int i = 0; i < _DisplayBufferList.Count; i++)
                {
                    _DisplayBufferList[i].Dispose();
                }
            }
            _DisplayBufferList.Clear();

            // The pool is emptied too, and the buffers it creates later are allocated at the
            // current size.
            _DisplayInfoBuffer.Clear();

            lock (_DisplayQueueLock)
            {
                while (_DisplayQueue.Count > 0)
                {
                    CDisplayInfo di = _DisplayQueue.Dequeue();
                    if (di != null)
                        di.Dispose();
                }
            }
            lock (_FrameStack)
            {
                _FrameStack.Clear();
            }
            Reset();
        }
        #endregion

        /// <summary>
        /// This is true only for backward play at X1.
        /// </summary>
        private bool IsRenderReverse()
        {
            return (_Way == TxEnum.PlaybackWay.Backward) && (_Speed == TxEnum.PlaySpeed.X1);
        }

        #region void Reset()

        delegate void EH_Reset();


        int _DroupFrameCount = 0;

        /// <summary>
        /// This is a pool of picture buffers of one size. GetDisplayInfo takes a buffer and Enqueue
        /// returns it. _BufList holds every buffer created, so Clear can dispose them all, and
        /// _BufQueue holds the free ones.
        /// </summary>
        private class CDisplayInfoBuffer : IDisposable
        {
            int Index = 0;

            public int Count { get { return _BufList.Count; } }

            int _BufferSize = 30;
            public List<CDisplayInfo> _BufList = new List<CDisplayInfo>();
            public Queue<CDisplayInfo> _BufQueue = new Queue<CDisplayInfo>();

            private int _BmpWidth = 720;
            private int _BmpHeight = 480;



            public int BmpWidth { get { return _BmpWidth; } }
            public int BmpHeight { get { return _BmpHeight; } }

            public CDisplayInfoBuffer()
            {

            }

           
            /// <summary>
            /// The pool is rebuilt here only when both the width and the height differ.
            /// picDisplay_Resize calls Reset directly, which reacts to a change in either.
            /// </summary>
            public CDisplayInfo GetDisplayInfo(int width, int height)
            {
                CDisplayInfo di = null;

                lock (_BufList)
                {
                    if ((width != _BmpWidth) && (height != _BmpHeight))
                    {
                        Reset(width, height);
                    }

                    // Below 30 buffers, 30 new ones are added at once (30 in all when starting
                    // empty), and one of them is handed out.
                    if (_BufList.Count < _BufferSize)
                    {
                        for (int i = 0; i < _BufferSize; i++)
                        {
                            Index = _BufList.Count;
                            di = new CDisplayInfo(_BmpWidth, _BmpHeight);
                            di.Index = _BufList.Count;
                            di.IsUsed = false;
                            _BufList.Add(di);
                            _BufQueue.Enqueue(di);
                        }
                        di = _BufQueue.Dequeue();
                    }
                    else
                    {
                        // When every buffer is out, a new one is created and handed out directly.
                        // Past 240 buffers, each such allocation also waits 100 ms, which slows
                        // the caller down.
                        if (_BufQueue.Count > 0)
                        {
                            di = _BufQueue.Dequeue();
                        }
                        else
                        {
                            Index = _BufList.Count;
                            di = new CDisplayInfo(_BmpWidth, _BmpHeight);
                            di.Index = _BufList.Count;
                            di.IsUsed = false;
                            _BufList.Add(di);
                            if (_BufList.Count > (240))
                            {
                                Thread.Sleep(100);
                            }
                        }
                    }
                }

                return di;
            }

            public void Enqueue(CDisplayInfo di)
            {
                lock (_BufList)
                {
                    _BufQueue.Enqueue(di);
                }
            }

            /// <summary>
            /// Indexes are positions in _BufList. Out-of-range indexes are ignored.
            /// </summary>
            public void SetFlag(int index, bool flag)
            {
                lock (_BufList)
                {
                    if (index < _BufList.Count)
                    {
                        _BufList[index].IsUsed = flag;
                    }
                }
            }

            /// <summary>
            /// The pool is rebuilt only when the size actually changes. Rebuilding disposes the old
            /// buffers and empties both lists.
            /// </summary>
            public void Reset(int width, int height)
            {
                if (width == _BmpWidth && height == _BmpHeight)
                {
                    return;
                }
                _BmpWidth = width;
                _BmpHeight = height;

                Clear();
            }

            public void Clear()
            {
                lock (_BufList)
                {
                    for (int i = 0; i < _BufList.Count; i++)
                    {
                        _BufList[i].Dispose();
                    }
                    _BufList.Clear();
                    _BufQueue.Clear();
                }
            }

            #region IDisposable 成员

            private bool _disposed = false;
            public void Dispose()
            {
                Dispose(true);
                GC.SuppressFinalize(this);                
            }

            private void Dispose(bool disposing)
            {
                if (!this._disposed)
                {
                    Clear();
                    this._disposed = true;
                }
            }

            ~CDisplayInfoBuffer()
            {
                Dispose(false);
            }

            #endregion
        }

        /// <summary>
        /// This holds one picture: a 24-bit Bitmap for GDI+ drawing, plus Buf, a pinned BMP file
        /// image whose header and pixel pointers go to native code. It also carries the package
        /// metadata that the overlays read.
        /// </summary>
        public class CDisplayInfo : IDisposable
        {
            public Bitmap bmp;
            public int Time;
            public int SecTick;
            public CTxTcp.PlayActionCode Action;

            public int Index;
            public int FrameIndex;
            public TxStruct.FrameTail Tail;

            public List<Rectangle> RectList;
            public Rectangle rc;
            public bool IsUsed;
            public CNVRClientRead.PackageFlag Flag;
            public int ActionSN;

            /// <summary>
            /// HdrPtr points at byte 14 of Buf, the BITMAPINFOHEADER, and DataPtr at byte 54, the
            /// pixels. Both stay valid only while Buf is pinned.
            /// </summary>
            public IntPtr HdrPtr = IntPtr.Zero;
            public IntPtr DataPtr = IntPtr.Zero;
            public int ReUseCount = 10;

            public byte[] Buf;
            GCHandle GCH;
            public bool CameraTampering = false;
            public Dictionary<IVSTypes, List<Point[]>> ivsPoints;

            public Dictionary<IVSTypes, List<CObjectRectInfo>> motionEnhancedInfo;

            public List<TxStruct.CLPRPointsInfo> lprInfos;
            public bool IsKeyFrame;
            public TxStruct.CMicroBlocks microBlocks;

            public YUV420PInfo yuv;

            public string cardText = string.Empty;

            private int _BmpWidth = 720;
            private int _BmpHeight = 480;

            public CDisplayInfo() { }

            public CDisplayInfo(int width, int height)
            {
                _BmpWidth = width;
                _BmpHeight = height;
                InitBmpBuf(width, height);
            }

            public void Reset(int width, int height)
            {
                if (width == _BmpWidth && height == _BmpHeight)
                {
                    return;
                }
                _BmpWidth = width;
                _BmpHeight = height;
                InitBmpBuf(width, height);
            }

            /// <summary>
            /// Saving a blank bitmap as BMP yields the 54 bytes of headers and a pixel area of the
            /// right size. For example, 720×480 has 2,160-byte rows, so Buf is 54 + 2,160 × 480 =
            /// 1,036,854 bytes, and decoders are offered Buf.Length - 54 bytes. Any older pin is
            /// released before the new array is pinned.
            /// </summary>
            private void InitBmpBuf(int width, int height)
            {
                bmp = new Bitmap(width, height, PixelFormat.Format24bppRgb);
                MemoryStream temp = new MemoryStream();
                bmp.Save(temp, ImageFormat.Bmp);
                Buf = temp.ToArray();
                if (GCH.IsAllocated)
                    GCH.Free();
                GCH = GCHandle.Alloc(this.Buf, GCHandleType.Pinned);
                HdrPtr = Marshal.UnsafeAddrOfPinnedArrayElement(this.Buf, 14);
                DataPtr = Marshal.UnsafeAddrOfPinnedArrayElement(this.Buf, 54);
                temp.Dispose();
            }

            #region IDisposable member
            private bool _disposed = false;
            public void Dispose()
            {
                Dispose(true);
                GC.SuppressFinalize(this);
            }

            /// <summary>
            /// Disposing releases the pin, and after that HdrPtr and DataPtr must not be used.
            /// </summary>
            private void Dispose(bool disposing)
            {
                if (!this._disposed)
                {
                    if (GCH.IsAllocated)
                        GCH.Free();
                    this._disposed = true;
                }
            }

            ~CDisplayInfo()
            {
                Dispose(false);
            }
            #endregion
        }


        /// <summary>
        /// This pairs the pen used for outlines with the brush used for labels of one overlay type.
        /// </summary>
        private class CDRAW_PARAMS
        {
            public readonly Pen pen = Pens.Red;
            public readonly Brush brush = Brushes.Red;
            public CDRAW_PARAMS(Pen p, Brush b)
            {
                pen = p;
                brush = b;
            }
            public readonly static CDRAW_PARAMS Default = new CDRAW_PARAMS(Pens.Red, Brushes.Red);
        }
        /// <summary>
        /// This is the shared 14-pixel bold font for overlay labels. DrawMessage builds its own
        /// font, scaled to the picture.
        /// </summary>
        private readonly static Font TEXT_FONT = new Font("Arial", 14, FontStyle.Bold, GraphicsUnit.Pixel, 1);
        /// <summary>
        /// DRAW_PARAM fills this dictionary on first use.
        /// </summary>
        private readonly static Dictionary<IVSTypes, CDRAW_PARAMS> DRAW_PARAMS = new Dictionary<IVSTypes, CDRAW_PARAMS>();
        /// <summary>
        /// Card text is drawn near the top left, at (1, 18).
        /// </summary>
        private void ShowCardText(Graphics g, CDisplayInfo di)
        {
            if (string.IsNullOrEmpty(di.cardText))
                return;
            DrewText(g, TEXT_FONT, 1, 18, Brushes.DarkGray, di.cardText);
        }

        /// <summary>
        /// Plate polygons arrive in 320×240 coordinates. Each is mapped to the frame, then to the
        /// display, and labelled with its plate string.
        /// </summary>
        private void ShowLPR(Graphics g, CDisplayInfo di)
        {
            if (di.lprInfos == null)
                return;
            List<Point[]> lstPts = new List<Point[]>();
            foreach (TxStruct.CLPRPointsInfo lprPt in di.lprInfos)
            {
                lstPts.Add(transPoints(lprPt.LPRPoints, di, 320, 240));
            }
            for (int i = 0; i < di.lprInfos.Count; i++)
            {
                DrawPoints(g, di, lstPts[i], di.lprInfos[i].LPRString, DRAW_PARAM(IVSTypes.LPR));

            }
        }


        /// <summary>
        /// This maps points from a reference picture to the frame size. The 12-pixel left margin
        /// and 5-pixel top margin stay fixed and the area inside is scaled; equal sizes return the
        /// points unchanged. Example: reference 320×240 and frame 616×470 give ratios of 2 and 2,
        /// so (112, 55) becomes (212, 105).
        /// </summary>
        private Point[] transPoints(Point[] pts, CDisplayInfo di, int ref_width, int ref_height)
        {
            if (di.Tail.FrameWidth == ref_width && di.Tail.FrameHeight == ref_height) return pts;
            float xRatio = (float)(di.Tail.FrameWidth - 24) / (float)(ref_width - 24);
            float yRatio = (float)(di.Tail.FrameHeight - 10) / (float)(ref_height - 10);
            List<Point> tmp = new List<Point>();
            for (int i = 0; i < pts.Length; i++)
            {
                tmp.Add(new Point(12 + (int)((pts[i].X - 12) * xRatio), 5 + (int)((pts[i].Y - 5) * yRatio)));
            }
            return tmp.ToArray();
        }

        /// <summary>
        /// This maps frame points into the display. The crop rectangle's corner is subtracted, the
        /// rest is scaled by display size over crop size, and the result is clamped to 0..width-3
        /// and 0..height-2. The array is overwritten with the result, and the label sits 18 pixels
        /// above the first point. Example: display 696×468 with crop (12, 6, 696, 468) scales by 1,
        /// so (212, 105) becomes (200, 99).
        /// </summary>
        private void DrawPoints(Graphics g, CDisplayInfo di, Point[] pts, string txt, CDRAW_PARAMS drawParam)
        {
            int width = this.picDisplay.Width;
            int height = this.picDisplay.Height;
            float DxRatio = (float)width / (float)di.rc.Width;
            float DyRatio = (float)height / (float)di.rc.Height;
            for (int i = 0; i < pts.Length; i++)
            {
                int X = Math.Max((int)((pts[i].X - di.rc.Left) * DxRatio), 0);
                int Y = Math.Max((int)((pts[i].Y - di.rc.Top) * DyRatio), 0);
                X = Math.Min(X, width - 3);
                Y = Math.Min(Y, height - 2);
                pts[i] = new Point(X, Y);
            }
            g.DrawPolygon(drawParam.pen, pts);

            if (!string.IsNullOrEmpty(txt))
                DrewText(g, TEXT_FONT, pts[0].X, pts[0].Y - 18, drawParam.brush, txt);
        }
        /// <summary>
        /// This draws every polygon of one IVS type from 320×240 reference coordinates, in that
        /// type's colour and without labels.
        /// </summary>
        private void ShowIVSAlarm(Graphics g, CDisplayInfo di, IVSTypes type)
        {
            if (di.ivsPoints == null)
                return;
            if (!di.ivsPoints.ContainsKey(type))
                return;
            List<Point[]> list = new List<Point[]>();
            foreach (Point[] pts in di.ivsPoints[type])
            {
                list.Add(transPoints(pts, di, 320, 240));
            }

            int width = this.picDisplay.Width;
            int height = this.picDisplay.Height;
            float DxRatio = (float)width / (float)di.rc.Width;
            float DyRatio = (float)height / (float)di.rc.Height;

            foreach (Point[] pts in list)
            {
                DrawPoints(g, di, pts, string.Empty, DRAW_PARAM(type));

            }
        }


        /// <summary>
        /// Types without an entry get the red default.
        /// </summary>
        private static CDRAW_PARAMS DRAW_PARAM(IVSTypes ivsType)
        {
            if (DRAW_PARAMS.Count <= 0)
            {
                DRAW_PARAMS.Add(IVSTypes.ObjectDetect, new CDRAW_PARAMS(Pens.Red, Brushes.Red));
                DRAW_PARAMS.Add(IVSTypes.Motion, new CDRAW_PARAMS(Pens.Green, Brushes.Green));
                DRAW_PARAMS.Add(IVSTypes.Abandon, new CDRAW_PARAMS(Pens.Blue, Brushes.Blue));
                DRAW_PARAMS.Add(IVSTypes.LPR, new CDRAW_PARAMS(Pens.Red, Brushes.Green));
            }
            if (DRAW_PARAMS.ContainsKey(ivsType))
                return (CDRAW_PARAMS)DRAW_PARAMS[ivsType];
            return CDRAW_PARAMS.Default;
        }

        /// <summary>
        /// This outlines each object of one type from 320×240 coordinates. People-counting objects
        /// flagged isMask are labelled Mask, and flame objects are labelled Flame or Smoke. Objects
        /// without a label are only outlined.
        /// </summary>
        private void ShowMotionEnhancedAlarm(Graphics g, CDisplayInfo di, IVSTypes type)
        {
            if (di.motionEnhancedInfo == null)
                return;
            if (!di.motionEnhancedInfo.ContainsKey(type))
                return;
            List<System.Drawing.Rectangle> rects = new List<Rectangle>();
            List<string> texts = new List<string>();
            foreach (CObjectRectInfo ori in di.motionEnhancedInfo[type])
            {
                rects.Add(transRect(ori.objectRect, di, 320, 240));
                string txt = string.Empty;
                switch (type)
                {
                    case IVSTypes.PeopleCounting:
                        if (ori.isMask) txt = "Mask";
                        break;
                    case IVSTypes.Flame:
                        switch (ori.flameType)
                        {
                            case CObjectRectInfo.FlameROITypes.Flame: txt = "Flame"; break;
                            case CObjectRectInfo.FlameROITypes.Smoke: txt = "Smoke"; break;
                        }
                        break;
                }
                texts.Add(txt);
            }
            CDRAW_PARAMS drawParam = DRAW_PARAM(type);
            g.DrawRectangles(drawParam.pen, rects.ToArray());
            for (int i = 0; i < texts.Count; i++)
            {
                if (string.IsNullOrEmpty(texts[i]))
                    continue;
                DrewText(g, TEXT_FONT, rects[i].X, rects[i].Y, drawParam.brush, texts[i]);
            }
        }
        /// <summary>
        /// This maps a rectangle in two steps: from the reference size to the frame, as in
        /// transPoints, then from the frame into the display with clamping, as in DrawPoints. With
        /// the sizes from those examples, Rectangle.FromLTRB(112, 55, 162, 105) becomes (212, 105,
        /// 312, 205) in the frame and (200, 99, 300, 199) on the display.
        /// </summary>
        private Rectangle transRect(System.Drawing.Rectangle rect, CDisplayInfo di, int ref_width, int ref_height)
        {
            if (di.Tail.FrameWidth == ref_width && di.Tail.FrameHeight == ref_height) return rect;
            float xRatio = (float)(di.Tail.FrameWidth - 24) / (float)(ref_width - 24);
            float yRatio = (float)(di.Tail.FrameHeight - 10) / (float)(ref_height - 10);
            int left = 12 + (int)((rect.Left - 12) * xRatio);
            int top = 5 + (int)((rect.Top - 5) * yRatio);
            int right = 12 + (int)((rect.Right - 12) * xRatio);
            int bottom = 5 + (int)((rect.Bottom - 5) * yRatio);
            Rectangle tmpRect = Rectangle.FromLTRB(left, top, right, bottom);

            int width = this.picDisplay.Width;
            int height = this.picDisplay.Height;
            float DxRatio = (float)width / (float)di.rc.Width;
            float DyRatio = (float)height / (float)di.rc.Height;

            int X = (int)((tmpRect.Left - di.rc.Left) * DxRatio);
            int Y = (int)((tmpRect.Top - di.rc.Top) * DyRatio);
            int Right = (int)((tmpRect.Right - di.rc.Left) * DxRatio);
            int Bottom = (int)((tmpRect.Bottom - di.rc.Top) * DyRatio);
            if (X < 0) X = 0;
            if (X >= width - 2) X = width - 3;
            if (Y < 0) Y = 0;
            if (Y >= height - 1) Y = height - 2;
            if (Right < X) Right = X;
            if (Right >= width - 2) Right = width - 3;
            if (Bottom < 0) Y = 0;
            if (Bottom >= height - 1) Bottom = height - 2;
            return Rectangle.FromLTRB(X, Y, Right, Bottom);
        }
        /// <summary>
        /// Motion rectangles use the tail's MotionRefWidth and MotionRefHeight as their reference
        /// size and are drawn in red.
        /// </summary>
        private void ShowMotionRect(Graphics g, CDisplayInfo di)
        {
            if (di.RectList == null || di.RectList.Count <= 0)
                return;

            List<System.Drawing.Rectangle> rects = new List<Rectangle>();

            foreach (System.Drawing.Rectangle r in di.RectList)
            {
                rects.Add(transRect(r, di, di.Tail.MotionRefWidth, di.Tail.MotionRefHeight));
            }

            g.DrawRectangles(Pens.Red, rects.ToArray());

        }

        /// <summary>
        /// This lays out the text overlays. Left-column lines stack downward from the top, one font
        /// height each; the speed sits at the bottom left and the record time at the bottom right.
        /// The font is 3% of the picture height with a minimum of 12, for example 14 for 480 lines
        /// and 12 for 300.
        /// </summary>
        private void DrawMessage(Graphics g, CDisplayInfo di, int w, int h)
        {
            int y = 0;
            string msg = "";
            int fontSize = (int)(h * 0.03f);
            if (fontSize < 12) fontSize = 12;
            System.Drawing.Font font = new Font("Courier New", fontSize, FontStyle.Bold);
            var fontY = g.MeasureString("A", font);
            int INSET = 4;
            int lineY = INSET;
            var size = g.MeasureString(msg, font);

            {
                // The speed label appears whenever ShowSpeed is on and the speed is not X1,
                // regardless of ShowMessage.
                if (_ShowSpeed & _Speed != TxEnum.PlaySpeed.X1)
                {
                    DrewText(g, font, INSET, h - fontY.ToSize().Height, Brushes.Blue, System.Convert.ToInt32(_Speed).ToString() + "x");
                }

                if (_ShowMessage == true)
                {
                    if (_ShowFPS & _IsDebug)
                    {
                        msg = "#" + _RecNo.ToString("00");
                        size = g.MeasureString(msg, font);
                        DrewText(g, font, w - INSET - (int)size.Width, y * fontY.ToSize().Height + lineY, Brushes.Blue, "#" + di.Tail.RecNo.ToString("00"));
                    }
                    if (_ShowCameraName == true)
                    {
                        // CameraName is a fixed-size char array, so the padding NULs are trimmed.
                        string l = new string(di.Tail.CameraName).TrimEnd('\0');
                        DrewText(g, font, INSET, y * fontY.ToSize().Height + lineY, Brushes.Blue, l);
                        y++;

                    }
                    if (_ShowRecTime == true)
                    {
                        // The tail's UTCTime timestamp is converted to local time for display.
                        DateTime dTime = CNVRTime.TimeStampToDateTime(di.Tail.UTCTime);
                        msg = dTime.ToLocalTime().ToString("yyyy-MM-dd HH:mm:ss");
                        size = g.MeasureString(msg, font);
                        DrewText(g, font, w - INSET - (int)size.Width, h - fontY.ToSize().Height, Brushes.Blue, msg);
                    }

                    if (_ShowFPS & _IsDebug)
                    {
                        msg = "FPS (" + _FPS.ToString("0.0") + ")";
                        DrewText(g, font, INSET, y * fontY.ToSize().Height + lineY, Brushes.Blue, msg);
                        y++;
                    }
                    if (_ShowStream & _IsDebug)
                    {
                        msg = "Resolution " + di.Tail.FrameWidth.ToString() + " * " + di.Tail.FrameHeight.ToString();
                        DrewText(g, font, INSET, y * fontY.ToSize().Height + lineY, Brushes.Blue, msg);
                        y++;
                    }
                    if (_ShowFPS & _IsDebug)
                    {
                        msg = "Frame Index = " + di.FrameIndex.ToString();
                        DrewText(g, font, INSET, y * fontY.ToSize().Height + lineY, Brushes.Blue, msg);
                    }
                }
            }
        }

        /// <summary>
        /// 以四個方位的白色畫字，打底。再於中心處畫出指定要畫的顏色與字句。
        /// </summary>
        /// <param name="g"></param>
        /// <param name="font"></param>
        /// <param name="x"></param>
        /// <param name="y"></param>
        /// <param name="bs"></param>
        /// <param name="msg"></param>
        private void DrewText(System.Drawing.Graphics g, System.Drawing.Font font, int x, int y, Brush bs, string msg)
        {
            g.DrawString(msg, font, System.Drawing.Brushes.White, x - 1, y);
            g.DrawString(msg, font, System.Drawing.Brushes.White, x + 1, y);
            g.DrawString(msg, font, System.Drawing.Brushes.White, x, y - 1);
            g.DrawString(msg, font, System.Drawing.Brushes.White, x, y + 1);
            g.DrawString(msg, font, bs, x, y);
        }


        int _FPSCount = 0;
        double _FPS = 0;
        /// <summary>
        /// This counts drawn frames. Once a second has passed, it sets _FPS and restarts the timer.
        /// For example, 25 frames counted when t reaches 1,040 give 25 × 1000 / 1040 ≈ 24.0.
        /// </summary>
        private void UpdateFPS()
        {
            _FPSCount++;
            double t = _adtFPS.GetElapsedTime(1000);
            if (t >= 1000)
            {
                _adtFPS.Start();
                _FPS = (_FPSCount * 1000) / (t);
                _FPSCount = 0;
            }
        }

        public enum VideoDecodeModes
        {
            IPP,
            FFMPEG
        }

        public struct YUV420PInfo
        {
            public int width;
            public int height;
            public byte[] yData;
            public byte[] uData;
            public byte[] vData;

            public int yline;
            public int uline;
            public int vline;
        }

        /// <summary>
        /// D3D blits through the decoder's VideoRenderFrame into the picture box window. GDI uses
        /// SetDIBitsToDevice on _DisplayGraphic.
        /// </summary>
        public enum RenderModes
        {
            GDI,
            D3D
        }


        #endregion

        #region Cleanup

        /// <summary>
        /// This runs on the UI thread, invoking itself when called from another thread, so a
        /// decode-thread caller blocks until it has run. An existing decoder is reset together with
        /// its renderer. A missing decoder is created and opened, and stays null if that fails.
        /// Finally, _diDecode is resized to the current frame size.
        /// </summary>
        public void Reset()
        {
            if (this.InvokeRequired)
            {
                this.Invoke(new EH_Reset(Reset));
                return;
            }

            if (_H264_IPP != null)
            {
                _H264_IPP.Reset();
                _H264_IPP.VideoRenderReset();
            }
            else
            {
                switch (_VideoDecodeMode)
                {
                    case VideoDecodeModes.FFMPEG:
                        break;
                    case VideoDecodeModes.IPP:
                        try
                        {
                            _H264_IPP = new CH264();
                            _H264_IPP.Open();
                        }
                        catch
                        {
                            _H264_IPP = null;
                        }
                        break;
                }
                  
            }
            if (_diDecode != null)
            {
                _diDecode.Reset(_BmpWidth, _BmpHeight);
            }
        }
        #endregion

        #region Capture & Status

        /// <summary>
        /// The return value is true in both branches. A null bmp with a time of 0 is what signals
        /// that nothing has been drawn. The bitmap is a copy that the caller may keep.
        /// </summary>
        public bool GetCaptureBmp(out Bitmap bmp, out int UTCTime)
        {
            bool result = true;
            if (_diLastRender != null)
            {
                if (_diLastRender.bmp != null)
                    bmp = (Bitmap)_diLastRender.bmp.Clone();
                else
                    bmp = null;
                UTCTime = _diLastRender.Tail.UTCTime;
                result = true;
            }
            else
            {
                bmp = null;
                UTCTime = 0;
            }
            return result;
        }

        private delegate void EH_ShowStatusPic(CDisplayInfo info);

        /// <summary>
        /// This places the alarm icons at the top right: sensor outermost, motion to its left, each
        /// shown only while its tail alarm is 1. Showing the edge moves them 3 pixels in. Example:
        /// width 352 with the edge on and both alarms puts the sensor icon at 325 and the motion
        /// icon at 301, both at top 3.
        /// </summary>
        private void ShowStatusPic(CDisplayInfo info)
        {
            try
            {
                if (this.InvokeRequired)
                {
                    this.Invoke(new EH_ShowStatusPic(ShowStatusPic), info);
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
            catch (Exception e)
            {
                CLog.WriteLine(CLog.LogType.Error, "TXNVRDisplay::ShowStatusPic msg={0}", e.Message);
            }
        }

        /// <summary>
        /// This draws a 3-pixel lime frame, 1 pixel in from the border, while the edge is on.
        /// </summary>
        private void ShowDisplayEdge(Graphics g)
        {
            if (_ShowEdge)
            {
                Pen pen = new Pen(Color.Lime, 3f);
                Rectangle rc = new Rectangle(1, 1, picDisplay.Width - 3, picDisplay.Height - 3);
                g.DrawRectangle(pen, rc);
            }
        }

        #endregion

        #region void Cleanup()

        /// <summary>
        /// Runs once, after Load. The threads are signalled, and the decode thread has left its
        /// loop, before the buffers and the decoder it uses are cleared and disposed.
        /// </summary>
        void Cleanup()
        {
            if (_Cleanup)
                return;

            _TheardAviWriteFlag = false;
            _aviWriteEvent.Set();
           
            _ThreadDecodeFlag = false;
            _DecodeEvent.Set();
            // A frame being decoded may wait on this thread through Reset's Invoke, so messages
            // are pumped while waiting.
            while (!_ThreadDecode.Join(10))
                Application.DoEvents();
            ClearFrame();
            WaveStop();

            if (_diDecode != null)
                _diDecode.Dispose();

            if (_diRender != null)
                _diRender.Dispose();

            if (_diLastRender != null)
                _diLastRender.Dispose();

            switch (_VideoDecodeMode)
            {
                case VideoDecodeModes.IPP:
                    if (_H264_IPP != null)
                    {
                        _H264_IPP.Close();
                    }
                    break;
                case VideoDecodeModes.FFMPEG:
                    break;
            }

            _Cleanup = true;
        }
        #endregion

        #region private void InitLableRegion()
        /// <summary>
        /// This turns lblSelect into a 3-pixel frame. The region is built from the full rectangle
        /// plus one inset by 3, and the path's default alternate fill makes the inner one a hole.
        /// Example: a 176×104 control gives a 173×101 label whose visible part is its outer 3
        /// pixels.
        /// </summary>
        private void InitLableRegion()
        {
            lblSelect.Text = "";
            lblSelect.BackColor = System.Drawing.Color.Lime;

            lblSelect.Location = new System.Drawing.Point(0, 0);
            lblSelect.Size = new System.Drawing.Size(this.Width - 3, this.Height - 3);

            System.Drawing.Drawing2D.GraphicsPath aGP;
            Region Areg;

            aGP = new System.Drawing.Drawing2D.GraphicsPath();
            aGP.Reset();
            aGP.AddRectangle(new System.Drawing.Rectangle(0, 0, lblSelect.Width, lblSelect.Height));
            aGP.AddRectangle(new System.Drawing.Rectangle(3, 3, lblSelect.Width - 6, lblSelect.Height - 6));
            Areg = new Region(aGP);

            lblSelect.Region = Areg;
        }

        #endregion
                      
        #region PictureBox 滑鼠事件
        #region event PB_Focus
        public delegate void EH_PB_Focus(object sender, int RecNo);
        
        public event EH_PB_Focus OnFocus;

        /// <summary>
        /// A click shows the last drawn frame as the background, then raises OnFocus with this
        /// tile's RecNo.
        /// </summary>
        private void picDisplay_Click(object sender, EventArgs e)
        {
            DrawBackgroundImage();
            if (OnFocus != null)
            {
                OnFocus(this, _RecNo);
            }
        }
        #endregion

        #region event PB_DoubleClick
        public delegate void EH_PB_DoubleClick(object sender, int RecNo);

        public event EH_PB_DoubleClick OnDbClick;

        private void picDisplay_DoubleClick(object sender, EventArgs e)
        {
            if (OnDbClick != null)
            {
                OnDbClick(this, _RecNo);
            }
        }
        #endregion

        #region event PB_OnTxMove
        public delegate void EH_PB_OnTxMove(object sender, int RecNo, MouseEventArgs e);

        public event EH_PB_OnTxMove OnTxMove;

        /// <summary>
        /// OnTxMove is raised only while the left button is held.
        /// </summary>
        private void picDisplay_MouseMove(object sender, MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Left)
            {
                if (OnTxMove != null)
                    OnTxMove(this, _RecNo, e);
            }
        }
        #endregion

        #endregion

        #region PictureBox 重設大小事件

        /// <summary>
        /// This keeps the picture box at multiples of 8 pixels; for example, 357×245 becomes
        /// 352×240. Setting Size raises this handler again from inside the lock, which the same
        /// thread can re-enter, and the nested call finds the size already aligned. A non-zero size
        /// then rebuilds _diRender and the pool at that size before the decoder is reset.
        /// </summary>
        private void picDisplay_Resize(object sender, EventArgs e)
        {
            lock (_ResetLock)
            {
                if (picDisplay.Size.Width % 8 != 0 || picDisplay.Size.Height % 8 != 0)
                {
                    picDisplay.Size = new Size(
                        (picDisplay.Size.Width / 8) * 8,
                        (picDisplay.Size.Height / 8) * 8);
                }
                if (picDisplay.Size.Width > 0 && picDisplay.Size.Height > 0)
                {
                    _diRender.Dispose();
                    _diRender = new CDisplayInfo(picDisplay.Size.Width, picDisplay.Size.Height);
                    if (_DisplayInfoBuffer != null)
                    {
                        _DisplayInfoBuffer.Reset(picDisplay.Size.Width, picDisplay.Size.Height);
                    }
                }
            }
            Reset();
            InitLableRegion();
        }

        /// <summary>
        /// In IPP mode the picture box is undocked, sized down to multiples of 4 and centred in the
        /// control. Example: 179×106 leaves remainders of 3 and 2, so the box goes to (1, 1) at
        /// 176×104, which picDisplay_Resize keeps because both are multiples of 8.
        /// </summary>
        private void TxNVRDisplay_Resize(object sender, EventArgs e)
        {
            switch (_VideoDecodeMode)
            {
                case VideoDecodeModes.IPP:
                    if (picDisplay.Dock != DockStyle.None)
                    {
                        picDisplay.Dock = DockStyle.None;
                    }
                    int restWidth = this.Width % 4;
                    int restHeight = this.Height % 4;
                    picDisplay.Location = new Point(restWidth / 2, restHeight / 2);
                    picDisplay.Width = this.Width - restWidth;
                    picDisplay.Height = this.Height - restHeight;
                    break;
                case VideoDecodeModes.FFMPEG:
                    if (picDisplay.Dock != DockStyle.Fill)
                    {
                        picDisplay.Dock = DockStyle.Fill;
                    }
                    break;
                default:
                    return;
            }
        }

        #endregion

        #region private void TxNVRDisplay_Load(object sender, EventArgs e)
        /// <summary>
        /// This blanks the tile and forgets the last drawn frame, so captures and LastFrameTime
        /// report nothing.
        /// </summary>
        public void ShowNoData()
        {
            if (picDisplay.BackgroundImageLayout != ImageLayout.Center)
            {
                picDisplay.BackgroundImageLayout = ImageLayout.Center;
            }
            picDisplay.BackgroundImage = null;
            _diLastRender = null;
        }

        /// <summary>
        /// This arms Cleanup, creates the Graphics used for GDI blits and starts the decode thread.
        /// Packages queued by AddVideoFrame are decoded only once this has run.
        /// </summary>
        private void TxNVRDisplay_Load(object sender, EventArgs e)
        {
            _Cleanup = false;
            this.SetStyle(ControlStyles.SupportsTransparentBackColor, true);

            _DisplayGraphic = picDisplay.CreateGraphics();
            
            // 取得每秒 timer時脈，以供計算 封包 與 頻率 用途。
            CAdvanceTimer.QueryPerformanceFrequency(ref _TicksPerSecond);

            _ThreadDecode = new Thread(DecodeProc);
            _ThreadDecode.Name = "Decode Thead";
            _ThreadDecode.Start();

            picAlarmSensor.Visible = false;
            picAlarmMotion.Visible = false;

            _adtFPS.Start();
        }
        #endregion

        #region Component Designer generated code

        /// <summary>
        /// This is the designer layout: a filling panel holding the selection label, the two 24×24
        /// alarm icons and the black picture box. It also wires the picture box's click,
        /// double-click, mouse-move and resize handlers and the control's Load and Resize handlers.
        /// </summary>
        private void InitializeComponent()
        {
            this.pnlDisplay = new System.Windows.Forms.Panel();
            this.picAlarmMotion = new System.Windows.Forms.PictureBox();
            this.picAlarmSensor = new System.Windows.Forms.PictureBox();
            this.picDisplay = new System.Windows.Forms.PictureBox();
            this.lblSelect = new System.Windows.Forms.Label();
            this.pnlDisplay.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.picAlarmMotion)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picAlarmSensor)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picDisplay)).BeginInit();
            this.SuspendLayout();
            // 
            // pnlDisplay
            // 
            this.pnlDisplay.Controls.Add(this.lblSelect);
            this.pnlDisplay.Controls.Add(this.picAlarmMotion);
            this.pnlDisplay.Controls.Add(this.picAlarmSensor);
            this.pnlDisplay.Controls.Add(this.picDisplay);
            this.pnlDisplay.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pnlDisplay.Location = new System.Drawing.Point(0, 0);
            this.pnlDisplay.Margin = new System.Windows.Forms.Padding(0);
            this.pnlDisplay.Name = "pnlDisplay";
            this.pnlDisplay.Size = new System.Drawing.Size(179, 106);
            this.pnlDisplay.TabIndex = 29;
            // 
            // picAlarmMotion
            // 
            this.picAlarmMotion.BackColor = System.Drawing.Color.FromArgb(227, 239, 255);
            this.picAlarmMotion.BackgroundImage = global::TxComponent.Properties.Resources.alarm_Motion;
            this.picAlarmMotion.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom;
            this.picAlarmMotion.Location = new System.Drawing.Point(0, 0);
            this.picAlarmMotion.Margin = new System.Windows.Forms.Padding(0);
            this.picAlarmMotion.Name = "picAlarmMotion";
            this.picAlarmMotion.Size = new System.Drawing.Size(24, 24);
            this.picAlarmMotion.TabIndex = 38;
            this.picAlarmMotion.TabStop = false;
            // 
            // picAlarmSensor
            // 
            this.picAlarmSensor.BackgroundImage = global::TxComponent.Properties.Resources.alarm_Sensor;
            this.picAlarmSensor.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom;
            this.picAlarmSensor.Location = new System.Drawing.Point(24, 0);
            this.picAlarmSensor.Margin = new System.Windows.Forms.Padding(0);
            this.picAlarmSensor.Name = "picAlarmSensor";
            this.picAlarmSensor.Size = new System.Drawing.Size(24, 24);
            this.picAlarmSensor.TabIndex = 37;
            this.picAlarmSensor.TabStop = false;
            // 
            // picDisplay
            // 
            this.picDisplay.BackColor = System.Drawing.Color.Black;
            this.picDisplay.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.picDisplay.Dock = System.Windows.Forms.DockStyle.Fill;
            this.picDisplay.Location = new System.Drawing.Point(0, 0);
            this.picDisplay.Margin = new System.Windows.Forms.Padding(0);
            this.picDisplay.Name = "picDisplay";
            this.picDisplay.Size = new System.Drawing.Size(179, 106);
            this.picDisplay.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
            this.picDisplay.TabIndex = 32;
            this.picDisplay.TabStop = false;
            this.picDisplay.Tag = "0";
            this.picDisplay.DoubleClick += new System.EventHandler(this.picDisplay_DoubleClick);
            this.picDisplay.MouseMove += new System.Windows.Forms.MouseEventHandler(this.picDisplay_MouseMove);
            this.picDisplay.Click += new System.EventHandler(this.picDisplay_Click);
            this.picDisplay.Resize += new System.EventHandler(this.picDisplay_Resize);
            // 
            // lblSelect
            // 
            this.lblSelect.BackColor = System.Drawing.Color.Lime;
            this.lblSelect.Location = new System.Drawing.Point(39, 33);
            this.lblSelect.Name = "lblSelect";
            this.lblSelect.Size = new System.Drawing.Size(100, 41);
            this.lblSelect.TabIndex = 39;
            this.lblSelect.Text = "選取框框";
            this.lblSelect.Visible = false;
            // 
            // TxNVRDisplay
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.Controls.Add(this.pnlDisplay);
            this.DoubleBuffered = true;
            this.Name = "TxNVRDisplay";
            this.Size = new System.Drawing.Size(179, 106);
            this.Load += new System.EventHandler(this.TxNVRDisplay_Load);
            this.Resize += new System.EventHandler(this.TxNVRDisplay_Resize);
            this.pnlDisplay.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.picAlarmMotion)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picAlarmSensor)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picDisplay)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion
    }
}
