using System;
using System.IO;
using System.Runtime.InteropServices;
using AlneNix;
using static AlneNix.TxStruct.CMS_REC_Structures;

namespace TxComponent
{
    /// <summary>
    /// Writes exported frames into an AVI file through CAvi (avifil32): one video stream with the
    /// codec, size and rate of the first key frame, named by the camera's MAC. A frame is stored
    /// as the NVR records it (payload, FrameTail, then the Int32 count of what follows the
    /// payload), so CAviRead reads it back; a spot-filtered camera's frames also carry the
    /// video-filter block. A privacy export stores each frame with the CMS sample header instead
    /// and, when closed, enters the file in RecLog.db beside it.
    /// </summary>
    public class CAviExport : IDisposable
    {
        private readonly string _FileName;
        private IntPtr _pAviFile = IntPtr.Zero;
        private IntPtr _pStream = IntPtr.Zero;
        private bool _Init;
        private int _FrameCount;
        private readonly CMacInFile _MacInFile = new CMacInFile();

        public bool isPrivacy;
        public bool isSpot;
        /// <summary>Bytes written so far, counted by the caller.</summary>
        public long UseSpace;
        /// <summary>The free space on the file's drive when the export began.</summary>
        public long AviExportAllowSpace;

        public CAviExport(string FileName)
        {
            _FileName = FileName;
            AviExportAllowSpace = new DriveInfo(Path.GetPathRoot(Path.GetFullPath(FileName))).AvailableFreeSpace;
        }

        public bool IsOpen { get { return _pStream != IntPtr.Zero; } }

        public CAvi.AVIErrCodes Open(string mac, int fps, int width, int height, CAvi.fccCodec codec)
        {
            CAvi.AVIFileInit();
            _Init = true;
            CAvi.AVIErrCodes err = CAvi.AVIFileOpen(ref _pAviFile, _FileName, CAvi.OpenModes.OF_WRITE | CAvi.OpenModes.OF_CREATE, 0);
            if (err == CAvi.AVIErrCodes.AVIERR_OK)
            {
                CAvi.AVI_STREAM_INFO info = new CAvi.AVI_STREAM_INFO { fccType = CAvi.StreamTypes.streamtypeVIDEO, fccHandler = codec, dwScale = 1, dwRate = Math.Max(fps, 1), dwQuality = -1, szName = new ushort[64] };
                info.rcFrame.right = width;
                info.rcFrame.bottom = height;
                for (int i = 0; mac != null && i < mac.Length && i < 63; i++)
                    info.szName[i] = mac[i];
                err = CAvi.AVIFileCreateStream(_pAviFile, ref _pStream, ref info);
                if (err == CAvi.AVIErrCodes.AVIERR_OK)
                {
                    CAvi.BITMAPINFOHEADER bi = new CAvi.BITMAPINFOHEADER { biSize = 40, biWidth = width, biHeight = height, biPlanes = 1, biBitCount = 24, biCompression = codec, biSizeImage = width * height * 3 };
                    err = CAvi.AVIStreamSetFormat(_pStream, 0, ref bi, 40);
                }
            }
            if (err != CAvi.AVIErrCodes.AVIERR_OK)
                Close();
            return err;
        }

        public CAvi.AVIErrCodes Write(TxStruct.FramePackage frame)
        {
            byte[] buf = isPrivacy ? GetFrameData(frame, GetHeader(frame)) : RecordedFrame(frame);
            CAvi.AVIErrCodes err = CAvi.AVIStreamWrite(_pStream, _FrameCount, 1, buf, buf.Length,
                frame.IsKeyFrame ? CAvi.SampleFlags.AVIIF_KEYFRAME : CAvi.SampleFlags.NONE, 0, 0);
            if (err == CAvi.AVIErrCodes.AVIERR_OK)
            {
                _FrameCount++;
                if (isPrivacy)
                    CountSample(frame);
            }
            return err;
        }

        private byte[] RecordedFrame(TxStruct.FramePackage frame)
        {
            int tailLen = Marshal.SizeOf(typeof(TxStruct.FrameTail));
            int extLen = isSpot ? 6 : 0;
            byte[] buf = new byte[frame.data.Length + tailLen + extLen + 4];
            Buffer.BlockCopy(frame.data, 0, buf, 0, frame.data.Length);
            GCHandle h = GCHandle.Alloc(buf, GCHandleType.Pinned);
            Marshal.StructureToPtr(frame.Tail, Marshal.UnsafeAddrOfPinnedArrayElement(buf, frame.data.Length), false);
            h.Free();
            int pos = frame.data.Length + tailLen;
            if (isSpot)
            {
                buf[pos] = (byte)TxEnum.TailExtendType.VideoFilter;
                BitConverter.GetBytes(1).CopyTo(buf, pos + 1);
                buf[pos + 5] = 1;
            }
            BitConverter.GetBytes(tailLen + extLen + 4).CopyTo(buf, buf.Length - 4);
            return buf;
        }

        private void CountSample(TxStruct.FramePackage frame)
        {
            PackTypes type = GetPackType(frame);
            _MacInFile.sampleCount[type]++;
            uint time = (uint)frame.Time;
            if (_MacInFile.fileStartTime == 0)
                _MacInFile.fileStartTime = time;
            _MacInFile.fileEndTime = time;
            CMacInFile.CMacInfo info = _MacInFile.GetValue(frame.mac, type);
            if (info == null)
                _MacInFile.Add(frame.mac, type, info = new CMacInFile.CMacInfo { CamNo = frame.Tail.CamNo, CameraName = new string(frame.Tail.CameraName).TrimEnd('\0'), StartTime = time });
            info.EndTime = time;
        }

        /// <summary>
        /// Writes the index and headers. A privacy export then enters the file (numbered by its
        /// name) in RecLog.db.
        /// </summary>
        public void Close()
        {
            if (_pStream != IntPtr.Zero)
            {
                CAvi.AVIStreamRelease(_pStream);
                _pStream = IntPtr.Zero;
            }
            if (_pAviFile != IntPtr.Zero)
            {
                CAvi.AVIFileRelease(_pAviFile);
                _pAviFile = IntPtr.Zero;
            }
            if (_Init)
            {
                CAvi.AVIFileExit();
                _Init = false;
                if (isPrivacy && _FrameCount > 0)
                {
                    int fileNo;
                    int.TryParse(Path.GetFileNameWithoutExtension(_FileName), out fileNo);
                    CPrivacyExportDB.AddFileLog(Path.GetDirectoryName(Path.GetFullPath(_FileName)), new CPrivacyExportDB.LogData
                    {
                        fileNo = fileNo,
                        startTime = CNVRTime.TimeStampToDateTime(_MacInFile.fileStartTime),
                        endTime = CNVRTime.TimeStampToDateTime(_MacInFile.fileEndTime),
                        b_count = _MacInFile.sampleCount[PackTypes.BStrm],
                        l_count = _MacInFile.sampleCount[PackTypes.LStrm],
                        a_count = _MacInFile.sampleCount[PackTypes.AUDIO],
                        mif = _MacInFile.MacInFileToArray(),
                    });
                }
            }
        }

        public void Dispose()
        {
            Close();
        }
    }
}
