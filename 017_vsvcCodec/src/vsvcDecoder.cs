// Part of the stand-in codec (see vsvcBase.cs): the compression is plain lossless Deflate.
using System;
using System.Runtime.InteropServices;

namespace vsvcCodec
{
	public class vsvcDecoder : vsvcBase
	{
		private bool _open;
		private byte[] _ref;

		public vsvcERR_E Open()
		{
			_open = true;
			_ref = null;
			return vsvcERR_E.vsvcERR_OK;
		}

		public void Close()
		{
			_open = false;
			_ref = null;
		}

		/// <summary>
		/// Decodes one frame of type frameInfo.FrameType into bmpFrame.data as a whole BMP file and
		/// sets bmpFrame.data_len. A P frame needs the frame before it (else vsvcERR_GOTOKEYFRAME).
		/// </summary>
		public vsvcERR_E Decode(vsvcFrameData vsvcFrame, bmpFrameData bmpFrame, FrameInfo frameInfo)
		{
			if (!_open)
				return vsvcERR_E.vsvcERR_BADHANDLE;
			if (vsvcFrame == null || bmpFrame == null || frameInfo == null || vsvcFrame.data == null || bmpFrame.data == null
				|| vsvcFrame.bmpInfoHeader == IntPtr.Zero || vsvcFrame.data_len > vsvcFrame.data.Length)
				return vsvcERR_E.vsvcERR_BADPARAM;
			byte[] header = new byte[40];
			// The header pointer must reach 40 readable bytes, such as the encoder's header, which
			// stays valid until its next Encode.
			Marshal.Copy(vsvcFrame.bmpInfoHeader, header, 0, 40);
			int width = BitConverter.ToInt32(header, 4), height = BitConverter.ToInt32(header, 8);
			if (BitConverter.ToInt32(header, 16) != FourCC || BitConverter.ToInt16(header, 14) != 24)
				return vsvcERR_E.vsvcERR_BADFORMAT;
			if (width <= 0 || height == 0)
				return vsvcERR_E.vsvcERR_BADIMAGESIZE;
			// A negative height means a top-down image, hence Abs: width 320, height -240 gives
			// stride (960+3)&~3 = 960 and size 230400.
			int size = Stride(width) * Math.Abs(height);
			// 54 is the 14-byte file header plus the 40-byte info header; the long sum cannot
			// overflow.
			if (54L + size > bmpFrame.data.Length)
				return vsvcERR_E.vsvcERR_BADSIZE;
			bool key = frameInfo.FrameType == vsvcFrameType_E.type_iFrame;
			// A P frame after a size change also fails here.
			if (!key && (_ref == null || _ref.Length != size))
				return vsvcERR_E.vsvcERR_GOTOKEYFRAME;
			// Bad data or the wrong length fails as BADFORMAT and leaves _ref as it was.
			byte[] pixels = Inflate(vsvcFrame.data, (int)vsvcFrame.data_len, size);
			if (pixels == null)
				return vsvcERR_E.vsvcERR_BADFORMAT;
			if (!key)
				for (int i = 0; i < size; i++)
					pixels[i] ^= _ref[i];
			// The picture becomes the base for the next P frame before the output is written.
			_ref = pixels;

			byte[] bmp = bmpFrame.data;
			bmp[0] = (byte)'B';
			bmp[1] = (byte)'M';
			BitConverter.GetBytes(54 + size).CopyTo(bmp, 2);
			BitConverter.GetBytes(0).CopyTo(bmp, 6);
			BitConverter.GetBytes(54).CopyTo(bmp, 10);
			PutInfoHeader(bmp, 14, width, height, 0, size);
			Array.Copy(pixels, 0, bmp, 54, size);
			bmpFrame.data_len = (uint)(54 + size);
			return vsvcERR_E.vsvcERR_OK;
		}
	}
}
