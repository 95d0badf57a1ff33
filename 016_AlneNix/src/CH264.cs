/*
 * Wraps one native video decoder handle and one native render handle, both obtained through
 * CWin32, each guarded by its own lock so a call on one handle doesn't wait on the other. Open
 * creates the decoder first and the renderer only if that worked. Decode, Decompress and GetFormat
 * use the decoder handle, VideoRenderFrame uses the render handle, and Close releases both and
 * zeroes them. Decode reopens a missing decoder by itself, and Reset reopens both after a failed
 * reset. GetShowRect is a pure helper that picks the visible part of a frame from its width.
 */
using System;
using System.Threading;
using System.Drawing;

namespace AlneNix
{
    /// <summary>
    /// 用來 Wrap H264 C++ 函式的 wrap class 
    /// </summary>
    public class CH264
    {
        /// <summary>
        /// Decode results that give no new picture but need no decoder reset: H264LIB's codes,
        /// libavcodec's AVERROR values under the Linux stand-in.
        /// </summary>
        public enum DecodeErrCode
        {
            NeedData = -11,             // AVERROR(EAGAIN): no new picture yet
            DisplayOut = -541478725,    // AVERROR_EOF: every picture handed out
            NeedSync = -1094995529,     // AVERROR_INVALIDDATA: no key frame to start from yet
        }

        public IntPtr H264ID
        {
            get { return _H264ID; }
        }
        /// <summary>
        /// H264 Object Lock
        /// </summary>
        private object lockH264Obj = new object();
        /// <summary>
        /// Render Lock
        /// </summary>
        private object lockRanderObj = new object();

        private IntPtr _H264ID = IntPtr.Zero;
        private IntPtr _RenderID = IntPtr.Zero;
        public CH264() { }
        ~CH264() { }

        /// <summary>
        /// Open the H264 codec and, if that succeeds, the H264 Render
        /// bool is true : render open success , false : open fail
        /// </summary>
        public bool Open()
        {
            // The renderer lock is taken inside the decoder lock, and when the codec open returns
            // zero the render open is skipped.
            lock(lockH264Obj)
            {
                _H264ID = CWin32.H264CodecOpen();
                if (!_H264ID.Equals(IntPtr.Zero))
                {
                    lock (lockRanderObj)
                    {
                        _RenderID = CWin32.VideoRenderOpen();
                    }
                }
            }
            // The result comes only from _RenderID, read after both locks are released.
            return (!_RenderID.Equals(IntPtr.Zero));
        }

        /// <summary>
        /// Resets the existing decoder in place and does nothing when no decoder is open.
        /// </summary>
        public void Reset()
        {
            try
            {
                lock (lockH264Obj) 
                { 
                    if (!_H264ID.Equals(IntPtr.Zero)) 
                    {
                        CWin32.H264CodecReset(_H264ID);
                    } 
                }
            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Execption, "H264 Warring Close Exception! Message = {0}", ex.Message);
                // If the reset throws, the handle is zeroed before Open runs so no later call uses
                // it. Open then also opens a fresh render handle.
                lock (lockH264Obj) { _H264ID = IntPtr.Zero; }
                Open();
            }
        }

        public void VideoRenderReset()
        {
            // A renderer that was never opened is left alone, so this never creates the first
            // render handle.
            if (_RenderID.Equals(IntPtr.Zero)) { return; }
            lock (lockRanderObj)
            {
                CWin32.VideoRenderClose(_RenderID);
                _RenderID = CWin32.VideoRenderOpen();
            }
        }
        public int VideoRenderFrame(IntPtr hWnd, int XDest, int YDest, int dwWidth, int dwHeight, int XSrc, int YSrc, uint uStartScan, uint cScanLines, IntPtr lpvBits, IntPtr BITMAPINFO, uint fuColorUse)
        {
            // -999 is returned when there is no render handle; otherwise the native call's own
            // result is returned.
            int result = -999;
            lock (lockRanderObj)
            {
                if (!_RenderID.Equals(IntPtr.Zero))
                {
                    result = CWin32.VideoRenderFrame(hWnd, XDest, YDest, dwWidth, dwHeight, XSrc, YSrc, uStartScan, cScanLines, lpvBits, BITMAPINFO, fuColorUse, _RenderID);
                }
            }
            return result;
        }
        /// <summary>
        /// 設定 H264 的 AVCCodecContext 資訊
        /// </summary>
        public void GetFormat(ref byte lpbi)
        {
            lock (lockH264Obj)
            {
                CWin32.H264CodecGetFormat(_H264ID, ref lpbi);
            }
        }

        /// <summary>
        /// H264 解碼
        /// </summary>
        public void Decompress(IntPtr lpH264Data, int DataSize, IntPtr lpBmpInfo, IntPtr lpBmpData, int sz, int Interlace)
        {
            lock (lockH264Obj)
            {
                CWin32.H264CodecDecompress(_H264ID, lpH264Data, DataSize, lpBmpInfo, lpBmpData, sz, Interlace);
            }

        }
        /// <summary>
        /// 做關閉的動作
        /// </summary>
        public void Close()
        {
            // The two handles are released one after the other under their own locks, and each is
            // zeroed only after its close call returns. On any exception both are zeroed, so a
            // later Open starts from nothing.
            try
            {
                lock (lockH264Obj) 
                { 
                    if (!_H264ID.Equals(IntPtr.Zero)) 
                    {
                        CWin32.H264CodecClose(_H264ID);
                        _H264ID = IntPtr.Zero;
                    } 
                }
                lock (lockRanderObj) 
                { 
                    if (!_RenderID.Equals(IntPtr.Zero)) 
                    {
                        CWin32.VideoRenderClose(_RenderID);
                        _RenderID = IntPtr.Zero;
                    } 
                }
            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Execption, "H264 Warring Close Exception! Message = {0}", ex.Message);
                lock (lockH264Obj) { _H264ID = IntPtr.Zero; }
                lock (lockRanderObj) { _RenderID = IntPtr.Zero; }
            }
        }
        /// <summary>
        /// 進行圖像的解碼, 回傳為 Decode 的結果為何 
        /// </summary>
        public int Decode(IntPtr ptrFrame, int FrameSize, IntPtr bmpHdrPtr, IntPtr bmpDataPtr, int bmpDataSize,int DeInterlace,bool NeedFilter, TxEnum.RecVideoCodec codec,CWin32.SetBufferCallback callback)
        {
            // The result stays -999 whenever no decode call completes, either because there is no
            // decoder or because the native call threw.
            int result = -999;
             lock (lockH264Obj)
             {
                 // With no decoder, a new one is opened and this frame is dropped. The next call
                 // decodes with the new handle.
                 if (_H264ID.Equals(IntPtr.Zero)) 
                 {
                     _H264ID = CWin32.H264CodecOpen();
                     return result;
                 }
             }

            int Ilace = 0;
            // Only DeInterlace == 1 turns on deinterlacing, which is passed on as 2; every other
            // value passes 0.
            if (DeInterlace == 1)
            {
                Ilace = 2;//Deinterlace
            }

            try
            {
                lock (lockH264Obj)
                {
                    // The callback is registered for this one call and cleared again after
                    // decoding. A failure to set or clear it is ignored.
                    CWin32.H264CodecSetCallback(_H264ID, callback);
                }
            }
            catch (Exception) { }

            // HEVC frames use the H.265 decompress entry on the same handle. Any other codec goes
            // through the H.264 path, where NeedFilter picks the median-filtered variant.
            if (codec == TxEnum.RecVideoCodec.HEVC)
            {
                try
                {
                    lock (lockH264Obj)
                    {
                        result = CWin32.H265CodecDecompress(_H264ID, ptrFrame, FrameSize, bmpHdrPtr, bmpDataPtr, bmpDataSize, Ilace);
                    }
                }
                catch (Exception) { CLog.WriteLine("Decode Fault! Return Code = {0}", result); }
            }
            else
            {
                //https://github.com/mpc-hc/mpc-hc/blob/master/Filters/Transform/MPCVideoDec/MPCVideoDecFilter.cpp
                try
                {
                    lock (lockH264Obj)
                    {
                        if (!NeedFilter)
                        {
                            result = CWin32.H264CodecDecompress(_H264ID, ptrFrame, FrameSize, bmpHdrPtr, bmpDataPtr, bmpDataSize, Ilace);
                        }
                        else
                        {
                            result = CWin32.H264CodecDecompressMedian(_H264ID, ptrFrame, FrameSize, bmpHdrPtr, bmpDataPtr, bmpDataSize, Ilace);
                        }
                    }
                }
                catch (Exception) { CLog.WriteLine("Decode Fault! Return Code = {0}", result); }
            }

            try
            {
                lock (lockH264Obj) { CWin32.H264CodecSetCallback(_H264ID, null); }
            }
            catch (Exception) { }
            return result;
        }
        /// <summary>
        /// 取得 LF Device 顯示的範圍( for TxNetwork )
        /// </summary>
        /// <param name="w">影格的 Width(不是顯示的取很) </param>
        /// <param name="h">影格的 Height(不是顯示的取很) </param>
        public Rectangle GetShowRect(int w, int h)
        {
            // Only widths 352 and 720 are cropped, and h is ignored for them. 352 gives a 320x240
            // area starting 17 pixels in, which leaves 15 on the right. 720 gives 640x480 starting
            // 40 pixels in, with 40 on each side. Any other width shows the full w by h frame.
            switch (w)
            {
                case 352:
                    return new Rectangle(17, 0, 320, 240);
                case 720:
                    return new Rectangle(40, 0, 640, 480);
                default:
                    return new Rectangle(0, 0, w, h);
            }
        }
    }
}
