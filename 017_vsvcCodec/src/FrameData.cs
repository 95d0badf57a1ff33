using System;

namespace vsvcCodec
{
	/// <summary>A whole 24-bit BMP file (14-byte file header, 40-byte info header, pixels).</summary>
	public class bmpFrameData
	{
		public byte[] data;
		public uint data_len;

		public bmpFrameData(byte[] data, int data_len)
		{
			this.data = data;
			this.data_len = (uint)data_len;
		}
	}

	/// <summary>One coded frame; bmpInfoHeader points to its 40-byte BITMAPINFOHEADER.</summary>
	public class vsvcFrameData
	{
		public byte[] data;
		public uint data_len;
		public IntPtr bmpInfoHeader;

		public vsvcFrameData(byte[] data, int data_len)
		{
			this.data = data;
			this.data_len = (uint)data_len;
		}
	}
}
