/*
 * Wraps the AVIFile functions exposed by CAvi so that a video AVI file can be created or reopened
 * for writing. Open either creates a file with one H.264 video stream fixed at 1600x1200 and 25
 * fps, or opens an existing file and takes its first video stream and frame count. The file and
 * stream handles stay in fields until Close releases them and calls AVIFileExit. Dispose runs
 * Close once.
 */
using System;

namespace AlneNix
{
    public class CAviWrite
    {
        /// <summary>
        /// Create builds a new file with a fresh stream and format; Write reopens an existing file
        /// and reads its frame count.
        /// </summary>
        public enum OpenType
        {
            Create,
            Write,
        }
        //用于视频源用于存储视频数据的文件类
        private IntPtr _pAviFile = IntPtr.Zero;
        //用于视频源用于存储视频数据的文件句柄
        private IntPtr _pVideoStream = IntPtr.Zero;
        /// <summary>
        /// Set at the start of Open, before any call that can fail.
        /// </summary>
        private string _FullFileName;
        /// <summary>
        /// Makes sure that Close runs at most once through Dispose.
        /// </summary>
        bool _disposed = false;
        /// <summary>
        /// 用于视频源用于存储视频数据的文件类
        /// </summary>
        public IntPtr ptrAviFile
        {
            get { return _pAviFile; }
        }
        /// <summary>
        /// 用于视频源用于存储视频数据的文件句柄
        /// </summary>
        public IntPtr ptrVideoStream
        {
            get { return _pVideoStream; }
        }
        /// <summary>
        /// 文件全名
        /// </summary>
        public string FileName
        {
            get { return _FullFileName; }
        }
        //追帧数，用于文件创建时记录帧的位置
        int _VideoStreamLength = -1;
        /// <summary>
        /// 追帧数  
        /// </summary>
        public int VideoStreamLength
        {
            set { _VideoStreamLength = value; }
            get { return _VideoStreamLength; }
        }
        /// <summary>
        /// 构造
        /// </summary>
        public CAviWrite()
        { }
        /// <summary>
        /// 打开
        /// </summary>
        public bool Open(string FullFileName, OpenType type)
        {
            _FullFileName = FullFileName;
            // Each Open calls AVIFileInit and Close calls AVIFileExit, so the two calls come in
            // pairs.
            CAvi.AVIFileInit();
            CAvi.AVIErrCodes nErrCode = CAvi.AVIErrCodes.AVIERR_OK;
            switch (type)
            { 
                //新建Avi文件
                case  OpenType.Create:
                    {
                        nErrCode = CAvi.AVIFileOpen(ref _pAviFile, _FullFileName, CAvi.OpenModes.OF_WRITE | CAvi.OpenModes.OF_CREATE, 0);
                        //创建视频流
                        if (nErrCode == CAvi.AVIErrCodes.AVIERR_OK)
                        {
                            // Each step runs only if the one before returned AVIERR_OK, so the
                            // first error code is the one Open reports.
                            nErrCode = CreateStream(_pAviFile, ref _pVideoStream);
                            if (nErrCode == CAvi.AVIErrCodes.AVIERR_OK)
                            {
                                //设置数据流格式
                                nErrCode = SetStreamFormat(_pVideoStream);
                            }
                        }
                        break;
                    }
                //打开视频文件
                case OpenType.Write :
                    {
                        nErrCode = CAvi.AVIFileOpen(ref _pAviFile, _FullFileName, CAvi.OpenModes.OF_WRITE, 0);
                        if (nErrCode == CAvi.AVIErrCodes.AVIERR_OK)
                        {
                            //获取视频流
                            nErrCode = CAvi.AVIFileGetStream(_pAviFile, ref _pVideoStream, CAvi.fccType.vids, 0);
                            if (nErrCode == CAvi.AVIErrCodes.AVIERR_OK)
                            {
                                //获取视频流的视频帧数
                                _VideoStreamLength = CAvi.AVIStreamLength(_pVideoStream);
                            }
                        }
                        break;
                    
                    }
            }
            // On failure, any handle already obtained stays in its field and is released later by
            // Close.
            return (nErrCode == CAvi.AVIErrCodes.AVIERR_OK);
        }
        /// <summary>
        /// close file
        /// </summary>
        public void Close()
        {
            // The stream is released before the file it came from. Zeroing each handle makes a
            // second Close skip its release.
            if (_pVideoStream != IntPtr.Zero)
            {
                CAvi.AVIStreamRelease(_pVideoStream);
                _pVideoStream = IntPtr.Zero;
            }
            if (_pAviFile != IntPtr.Zero)
            {
                CAvi.AVIFileRelease(_pAviFile);
                _pAviFile = IntPtr.Zero;
            }
            CAvi.AVIFileExit();
        }
        private CAvi.AVIErrCodes CreateStream(IntPtr pAviFile, ref IntPtr pVideoStream)
        {
            // The stream rate is dwRate/dwScale = 25/1, which gives 25 frames per second.
            int frameDuration = 1;
            double frameRate = 25;
            int frameWidth = 1600;
            int frameHeight = 1200;
            CAvi.AVI_STREAM_INFO pSourceInfo = new CAvi.AVI_STREAM_INFO();
            pSourceInfo.fccType = CAvi.StreamTypes.streamtypeVIDEO;
            pSourceInfo.fccHandler = CAvi.fccCodec.H264;
            pSourceInfo.dwFlags = 0;
            pSourceInfo.dwCaps = 0;
            pSourceInfo.wPriority = 0;
            pSourceInfo.wLanguage = 0;
            pSourceInfo.dwScale = frameDuration;
            pSourceInfo.dwRate = (int)frameRate;
            pSourceInfo.dwStart = 0;
            pSourceInfo.dwLength = 0;
            pSourceInfo.dwInitialFrames = 0;
            pSourceInfo.dwSuggestedBufferSize = 0;
            pSourceInfo.dwQuality = -1;
            pSourceInfo.dwSampleSize = 0;
            pSourceInfo.rcFrame.top = 0;
            pSourceInfo.rcFrame.left = 0;
            pSourceInfo.rcFrame.bottom = frameHeight;
            pSourceInfo.rcFrame.right = frameWidth;
            pSourceInfo.dwEditCount = 0;
            pSourceInfo.dwFormatChangeCount = 0;
            // The name buffer has 64 UTF-16 units; entries that are not filled stay zero.
            pSourceInfo.szName = new UInt16[64];
            string MacStr = CGlobal.Config.Redundant_MonitorMac;
            Int64 FileNo = CGlobal.Config.Redundant_FileNo;
            // Fourteen zeros are used when the MAC is empty or FileNo is negative. Otherwise the
            // name is "1", then the MAC, then FileNo: for example, MAC "AABBCCDDEEFF" with FileNo
            // 7 gives "1AABBCCDDEEFF7".
            string sErrCode = "00000000000000";
            if (!string.IsNullOrEmpty(MacStr) && FileNo >= 0)
            {
                sErrCode = string.Format("1{0}{1}", MacStr, FileNo.ToString());
            }
            Char[] sErrCodeChar = sErrCode.ToCharArray();
            for (int i = 0; i < sErrCodeChar.Length; i++)
            {
                // Each char is stored as its UTF-16 code unit.
                pSourceInfo.szName[i] = Convert.ToUInt16(sErrCodeChar[i]);
            }


            CAvi.AVIErrCodes res = CAvi.AVIFileCreateStream(pAviFile, ref pVideoStream, ref pSourceInfo);
            return res;
        }
        /// <summary>
        /// 设置数据流格式
        /// </summary>
        private CAvi.AVIErrCodes SetStreamFormat(IntPtr pVideoStream)
        {
            CAvi.BITMAPINFOHEADER bi = new CAvi.BITMAPINFOHEADER();
            bi.biBitCount = 24;
            bi.biCompression = CAvi.fccCodec.H264;
            bi.biWidth = 1600;
            bi.biHeight = 1200;
            // 40 is the size of BITMAPINFOHEADER, and the same value is passed as the format size
            // below.
            bi.biSize = 40;
            // 1600 × 1200 × 3 bytes per pixel = 5,760,000 bytes for one 24-bit frame.
            bi.biSizeImage = bi.biWidth * bi.biHeight * 3;
            CAvi.AVIErrCodes res =  CAvi.AVIStreamSetFormat(pVideoStream, 0, ref bi, 40);
            return res;
        }
        #region  资源释放相关函数
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        /// <summary>
        /// 类的主要资源释放函数
        /// </summary>
        private void Dispose(bool disposing)
        {
            if (!_disposed)
            {
                // Only an explicit Dispose call reaches Close; the finalizer passes false.
                if (disposing)
                {
                    Close();
                }
                _disposed = true;
            }
        }
        /// <summary>
        /// 析构
        /// </summary>
        ~CAviWrite()
        {
            // Marks the object disposed without releasing the AVI handles.
            Dispose(false);
        }
        #endregion
    }
}
