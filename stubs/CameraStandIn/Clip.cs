// Part of the camera stand-in: a raw H.264 or H.265 stream (Annex B, start codes) cut into NAL units
// and pictures, with the parameter sets that the SDP announces.
using System;
using System.Collections.Generic;
using System.IO;

namespace CameraStandIn
{
    public class Clip
    {
        public readonly string Codec;                 // H264 or H265
        /// <summary>Each picture: its NAL units (no start codes), parameter sets and SEI first.</summary>
        public readonly List<List<byte[]>> Pictures = new List<List<byte[]>>();
        public byte[] Vps, Sps, Pps;

        /// <summary>A .h265/.hevc file is H.265, any other H.264.</summary>
        public Clip(string path)
        {
            string ext = Path.GetExtension(path).ToLowerInvariant();
            Codec = ext == ".h265" || ext == ".hevc" ? "H265" : "H264";
            byte[] data = File.ReadAllBytes(path);
            List<byte[]> picture = new List<byte[]>();
            bool hasSlice = false;
            foreach (byte[] nal in Split(data))
            {
                int type = Codec == "H264" ? nal[0] & 0x1f : (nal[0] >> 1) & 0x3f;
                bool slice = Codec == "H264" ? type >= 1 && type <= 5 : type < 32;
                // The first slice of a picture has first_mb_in_slice 0 (H.264) or
                // first_slice_segment_in_pic_flag set (H.265): the top bit after the NAL header.
                bool firstSlice = slice && nal.Length > (Codec == "H264" ? 1 : 2) && (nal[Codec == "H264" ? 1 : 2] & 0x80) != 0;
                if (hasSlice && (!slice || firstSlice))
                {
                    Pictures.Add(picture);
                    picture = new List<byte[]>();
                    hasSlice = false;
                }
                picture.Add(nal);
                hasSlice |= slice;
                if (Codec == "H264" && type == 7) Sps = Sps ?? nal;
                if (Codec == "H264" && type == 8) Pps = Pps ?? nal;
                if (Codec == "H265" && type == 32) Vps = Vps ?? nal;
                if (Codec == "H265" && type == 33) Sps = Sps ?? nal;
                if (Codec == "H265" && type == 34) Pps = Pps ?? nal;
            }
            if (hasSlice)
                Pictures.Add(picture);
            if (Sps == null || Pps == null || Pictures.Count == 0)
                throw new InvalidDataException(path + ": no " + Codec + " parameter sets or pictures");
        }

        private static IEnumerable<byte[]> Split(byte[] d)
        {
            int start = -1;
            for (int i = 0; i + 2 < d.Length; i++)
            {
                if (d[i] == 0 && d[i + 1] == 0 && d[i + 2] == 1)
                {
                    if (start >= 0)
                        yield return Slice(d, start, i);
                    start = i + 3;
                    i += 2;
                }
            }
            if (start >= 0 && start < d.Length)
                yield return Slice(d, start, d.Length);
        }

        /// <summary>A NAL unit without the zero bytes that belong to the next start code.</summary>
        private static byte[] Slice(byte[] d, int from, int to)
        {
            while (to > from && d[to - 1] == 0)
                to--;
            byte[] nal = new byte[to - from];
            Buffer.BlockCopy(d, from, nal, 0, nal.Length);
            return nal;
        }
    }
}
