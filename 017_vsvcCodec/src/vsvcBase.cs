// Stand-in for the proprietary vsvc codec library, which is not served: the compression is a plain
// lossless one (Deflate of the 24-bit pixels; a P frame deflates its XOR against the frame before).
// Frame types, GOP count, sequence numbers and the error codes for bad parameters are the codec's own.
using System;
using System.IO;
using System.IO.Compression;

namespace vsvcCodec
{
	public abstract class vsvcBase
	{
		/// <summary>biCompression of a vsvc frame's info header: the four characters "VSVC".</summary>
		protected const int FourCC = 'V' | 'S' << 8 | 'V' << 16 | 'C' << 24;

		public class FrameInfo
		{
			public vsvcFrameType_E FrameType;
			public uint NumOfGop;
			public uint SeqNum;
		}

		/// <summary>Sets up the library once a process. The stand-in has no tables to build.</summary>
		public static void Init()
		{
		}

		/// <summary>Bytes of one 24-bit bitmap row, padded to four.</summary>
		protected static int Stride(int width)
		{
			return (width * 3 + 3) & ~3;
		}

		/// <summary>Writes a 40-byte BITMAPINFOHEADER of a 24-bit image at buf[at].</summary>
		protected static void PutInfoHeader(byte[] buf, int at, int width, int height, int compression, int sizeImage)
		{
			Array.Clear(buf, at, 40);
			BitConverter.GetBytes(40).CopyTo(buf, at);
			BitConverter.GetBytes(width).CopyTo(buf, at + 4);
			BitConverter.GetBytes(height).CopyTo(buf, at + 8);
			BitConverter.GetBytes((short)1).CopyTo(buf, at + 12);
			BitConverter.GetBytes((short)24).CopyTo(buf, at + 14);
			BitConverter.GetBytes(compression).CopyTo(buf, at + 16);
			BitConverter.GetBytes(sizeImage).CopyTo(buf, at + 20);
		}

		protected static byte[] Deflate(byte[] src)
		{
			MemoryStream ms = new MemoryStream();
			using (DeflateStream z = new DeflateStream(ms, CompressionMode.Compress))
				z.Write(src, 0, src.Length);
			return ms.ToArray();
		}

		/// <summary>Returns null unless the data inflates to exactly size bytes.</summary>
		protected static byte[] Inflate(byte[] src, int len, int size)
		{
			byte[] dst = new byte[size];
			int n = 0, r = 1;
			try
			{
				using (DeflateStream z = new DeflateStream(new MemoryStream(src, 0, len), CompressionMode.Decompress))
				{
					while (n < size && (r = z.Read(dst, n, size - n)) > 0)
						n += r;
					return n == size && z.ReadByte() < 0 ? dst : null;
				}
			}
			catch (InvalidDataException)
			{
				return null;
			}
		}
	}
}
