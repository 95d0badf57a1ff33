// Part of the live555 stand-in (stubs/Rtsp): turns RTP packets of one stream back into frames:
// H.264 (RFC 6184: single NAL unit, STAP-A, FU-A) and H.265 (RFC 7798: single, AP, FU) give NAL
// units without start codes; PCMU/PCMA give the payload as it is.
using System;
using System.IO;

namespace Rtsp
{
    public delegate void FrameHandler(byte[] frame, int offset, int count, uint rtpTimestamp);

    public class RtpDepacketizer
    {
        private readonly string _codec;
        private readonly MemoryStream _fragment = new MemoryStream();
        private bool _inFragment;
        private int _lastSeq = -1;

        public RtpDepacketizer(string codec)
        {
            _codec = codec;
        }

        public void Push(byte[] p, int length, FrameHandler onFrame)
        {
            if (length < 12 || (p[0] >> 6) != 2)
                return;
            int cc = p[0] & 0x0f;
            int off = 12 + 4 * cc;
            if ((p[0] & 0x10) != 0)
            {
                if (off + 4 > length)
                    return;
                off += 4 + 4 * ((p[off + 2] << 8) | p[off + 3]);
            }
            int end = length;
            if ((p[0] & 0x20) != 0)
                end -= p[length - 1];
            if (off >= end)
                return;
            int seq = (p[2] << 8) | p[3];
            if (_lastSeq >= 0 && seq != ((_lastSeq + 1) & 0xffff))
                _inFragment = false; // a lost packet spoils the fragmented NAL unit in progress
            _lastSeq = seq;
            uint ts = (uint)((p[4] << 24) | (p[5] << 16) | (p[6] << 8) | p[7]);
            switch (_codec)
            {
                case "H264": H264(p, off, end, ts, onFrame); break;
                case "H265": H265(p, off, end, ts, onFrame); break;
                default: onFrame(p, off, end - off, ts); break;
            }
        }

        private void H264(byte[] p, int off, int end, uint ts, FrameHandler onFrame)
        {
            // In this stub, types 25 to 27 and 29 (the STAP-B, MTAP and FU-B packets of RFC 6184)
            // fall through every branch and are dropped.
            int type = p[off] & 0x1f;
            if (type == 24)
                Aggregated(p, off + 1, end, ts, onFrame);
            else if (type == 28 && off + 2 <= end)
                Fragment(p[off + 1] & 0x80, p[off + 1] & 0x40, new[] { (byte)((p[off] & 0xe0) | (p[off + 1] & 0x1f)) }, p, off + 2, end, ts, onFrame);
            else if (type >= 1 && type <= 23)
                onFrame(p, off, end - off, ts);
        }

        private void H265(byte[] p, int off, int end, uint ts, FrameHandler onFrame)
        {
            if (off + 2 > end)
                return;
            int type = (p[off] >> 1) & 0x3f;
            // This stub drops PACI packets (type 50). It also reads aggregation and fragmentation
            // units as if no DONL field were present, which RFC 7798 allows only when
            // sprop-max-don-diff is 0.
            if (type == 48)
                Aggregated(p, off + 2, end, ts, onFrame);
            else if (type == 49 && off + 3 <= end)
                Fragment(p[off + 2] & 0x80, p[off + 2] & 0x40, new[] { (byte)((p[off] & 0x81) | ((p[off + 2] & 0x3f) << 1)), p[off + 1] }, p, off + 3, end, ts, onFrame);
            else if (type < 48)
                onFrame(p, off, end - off, ts);
        }

        private void Aggregated(byte[] p, int off, int end, uint ts, FrameHandler onFrame)
        {
            while (off + 2 <= end)
            {
                int size = (p[off] << 8) | p[off + 1];
                off += 2;
                if (size == 0 || off + size > end)
                    return;
                onFrame(p, off, size, ts);
                off += size;
            }
        }

        private void Fragment(int start, int last, byte[] header, byte[] p, int off, int end, uint ts, FrameHandler onFrame)
        {
            if (start != 0)
            {
                _fragment.SetLength(0);
                _fragment.Write(header, 0, header.Length);
                _inFragment = true;
            }
            if (!_inFragment)
                return;
            _fragment.Write(p, off, end - off);
            if (last != 0)
            {
                _inFragment = false;
                onFrame(_fragment.GetBuffer(), 0, (int)_fragment.Length, ts);
            }
        }
    }
}
