using System;
using System.Collections.Generic;
using System.Drawing;

namespace RalvoTro.Multimedia.Drawing
{
		public partial class D3DDraw
		{
				/// <summary>
				/// Creates the native renderer for the window.
				/// </summary>
				/// <param name="hWnd">The window handle.</param>
				public unsafe D3DDraw(IntPtr hWnd)
				{
						m_hWnd = (HWND__*)hWnd.ToPointer();
						m_pD3dDraw = NativeD3DDrawClass.ConstructNativeD3DDraw((NativeD3DDraw*)NativeD3DDrawClass.@new((uint)sizeof(NativeD3DDraw)));
				}

				public int Draw(int width, int height, IntPtr y, IntPtr u, IntPtr v, int strideY, int strideU, int strideV, List<DrawTextInfo> dts, List<Rectangle> rects)
				{
						return Draw(width, height, y, u, v, strideY, strideU, strideV, dts, rects, null, null);
				}

				/// <summary>
				/// Draws a YUV 4:2:0 frame and presents it; a negative result is the renderer's error.
				/// The texts, rectangles and source/destination rectangles are overlays of the
				/// renderer, which is a stand-in here (see stubs/cppcli/013).
				/// </summary>
				public unsafe int Draw(int width, int height, IntPtr y, IntPtr u, IntPtr v, int strideY, int strideU, int strideV, List<DrawTextInfo> dts, List<Rectangle> rects, ValueType rectSrc, ValueType rectDest)
				{
						using (new msclr.@lock(this))
						{
								int ret = NativeD3DDrawClass.ata(m_pD3dDraw, width, height, y.ToPointer(), u.ToPointer(), v.ToPointer(), strideY, strideU, strideV, false, 0, 0, 0);
								if (ret < 0)
								{
										return ret;
								}
								return NativeD3DDrawClass.asz(m_pD3dDraw);
						}
				}
		}
}
