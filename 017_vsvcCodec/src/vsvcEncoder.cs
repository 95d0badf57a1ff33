// Part of the stand-in codec (see vsvcBase.cs): the compression is plain lossless Deflate.
using System;
using System.Runtime.InteropServices;

namespace vsvcCodec
{
	public class vsvcEncoder : vsvcBase
	{
		public class EncoderInfo : ICodecInfo
		{
			public int dstWidth;
			public int dstHeight;
			/// <summary>Taken and kept; the lossless stand-in has no quality to trade.</summary>
			public uint quality;
			/// <summary>Frames from one I frame to the next.</summary>
			public uint gop;

			public static EncoderInfo Default()
			{
				EncoderInfo info = new EncoderInfo();
				info.Reset();
				return info;
			}

			public void Reset()
			{
				dstWidth = 320;
				dstHeight = 240;
				quality = 9999;
				gop = 30;
			}

			public bool Initialized()
			{
				return dstWidth > 0 && dstHeight > 0 && gop > 0;
			}
		}

		private EncoderInfo _info;
		private IntPtr _header = IntPtr.Zero;
		private byte[] _prev;
		private uint _gopNum;
		private uint _seq;

		public vsvcERR_E Open(EncoderInfo info)
		{
			if (info == null || !info.Initialized())
				return vsvcERR_E.vsvcERR_BADPARAM;
			Close();
			_info = info;
			_header = Marshal.AllocHGlobal(40);
			return vsvcERR_E.vsvcERR_OK;
		}

		public void Close()
		{
			if (_header != IntPtr.Zero)
				Marshal.FreeHGlobal(_header);
			_header = IntPtr.Zero;
			_info = null;
			_prev = null;
		}

		/// <summary>
		/// Codes one BMP of the opened size. FrameType asks for an I frame, a P frame or either
		/// (Auto); a P frame needs a frame before it and the GOP not yet full. On return frameInfo
		/// holds the type made, the GOP number (from 0) and the frame's place in its GOP, and
		/// vsvcFrame.bmpInfoHeader points to the frame's header until the next call.
		/// </summary>
		public vsvcERR_E Encode(bmpFrameData bmpFrame, vsvcFrameData vsvcFrame, FrameInfo frameInfo)
		{
			if (_info == null)
				return vsvcERR_E.vsvcERR_BADHANDLE;
			if (bmpFrame == null || vsvcFrame == null || frameInfo == null || bmpFrame.data == null || vsvcFrame.data == null
				|| bmpFrame.data_len < 54 || bmpFrame.data_len > bmpFrame.data.Length)
				return vsvcERR_E.vsvcERR_BADPARAM;
			byte[] bmp = bmpFrame.data;
			int width = BitConverter.ToInt32(bmp, 18), height = BitConverter.ToInt32(bmp, 22);
			if (bmp[0] != 'B' || bmp[1] != 'M' || BitConverter.ToInt32(bmp, 30) != 0)
				return vsvcERR_E.vsvcERR_BADFORMAT;
			if (BitConverter.ToInt16(bmp, 28) != 24)
				return vsvcERR_E.vsvcERR_BADBITDEPTH;
			if (width != _info.dstWidth || Math.Abs(height) != _info.dstHeight)
				return vsvcERR_E.vsvcERR_BADIMAGESIZE;
			int offset = BitConverter.ToInt32(bmp, 10), size = Stride(width) * Math.Abs(height);
			if (offset < 54 || (long)offset + size > bmpFrame.data_len)
				return vsvcERR_E.vsvcERR_BADSIZE;

			byte[] pixels = new byte[size];
			Array.Copy(bmp, offset, pixels, 0, size);
			bool key = frameInfo.FrameType == vsvcFrameType_E.type_iFrame || _prev == null || _seq + 1 >= _info.gop;
			byte[] coded = pixels;
			if (!key)
			{
				coded = new byte[size];
				for (int i = 0; i < size; i++)
					coded[i] = (byte)(pixels[i] ^ _prev[i]);
			}
			coded = Deflate(coded);
			if (coded.Length > vsvcFrame.data.Length)
				return vsvcERR_E.vsvcERR_BADSIZE;

			if (key)
			{
				_gopNum = _prev == null ? 0 : _gopNum + 1;
				_seq = 0;
			}
			else
				_seq++;
			_prev = pixels;
			Array.Copy(coded, vsvcFrame.data, coded.Length);
			vsvcFrame.data_len = (uint)coded.Length;
			byte[] header = new byte[40];
			PutInfoHeader(header, 0, width, height, FourCC, coded.Length);
			Marshal.Copy(header, 0, _header, 40);
			vsvcFrame.bmpInfoHeader = _header;
			frameInfo.FrameType = key ? vsvcFrameType_E.type_iFrame : vsvcFrameType_E.type_pFrame;
			frameInfo.NumOfGop = _gopNum;
			frameInfo.SeqNum = _seq;
			return vsvcERR_E.vsvcERR_OK;
		}
	}
}
