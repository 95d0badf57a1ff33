using System;
using System.Runtime.InteropServices;
using System.Collections.Generic;
using System.Drawing;

namespace RalvoTro.Multimedia.Drawing
{
		public partial class D3DDraw : IDisposable
		{

				private bool m_Cleaned;

				private unsafe HWND__* m_hWnd;
				
				private unsafe NativeD3DDraw* m_pD3dDraw; 


#region 构造、析构

				/// <summary>
				/// 新增 destructor。
				/// </summary>
				/// <remarks>
				/// Destructors are implemented using the Finalize method in the
				/// generated MSIL. The body of the generated Finalize method calls
				/// the Dispose(false) method.
				/// </remarks>
				private void FinalizeCore() { Cleanup(false); }
				/// <summary>
				/// 新增 dispose-begin。
				/// </summary>
				private unsafe void DisposeCore()
				{
						Cleanup(true);
						System.GC.SuppressFinalize(this);
				}

#endregion


				#region 公共接口
				/// <summary>
				/// Draws the specified av frame.
				/// </summary>
				/// <param name="avFrame">The av frame.</param>
				/// <param name="dts">The texts.</param>
				/// <param name="rects">The rects.</param>
				public  int Draw(AvFrame avFrame,List<DrawTextInfo> dts,List<Rectangle> rects, System.ValueType rectSrc,System.ValueType rectDest)
				{
						// Plane 2 is passed before plane 1, and the strides follow the same order,
						// so each plane stays paired with its own stride.
						return this.Draw(avFrame.Width, avFrame.Height, avFrame.data[0], avFrame.data[2], avFrame.data[1], avFrame.linesize[0], avFrame.linesize[2], avFrame.linesize[1],dts,rects,rectSrc,rectDest);
				}		
				
				public  int Draw(AvFrame avFrame, List<DrawTextInfo> dts, List<Rectangle> rects)
				{
						return this.Draw(avFrame.Width, avFrame.Height, avFrame.data[0], avFrame.data[2], avFrame.data[1], avFrame.linesize[0], avFrame.linesize[2], avFrame.linesize[1],dts,rects);

				}
				
				/// <summary>
				/// Draws the specified av frame.
				/// </summary>
				/// <param name="avFrame">The av frame.</param>
				public unsafe int Draw(AvFrame avFrame)
				{
						// A negative result from the first native call is returned at once, and
						// the second call is skipped. Planes and strides keep the same 0, 2, 1
						// order as above.
						int ret = NativeD3DDrawClass.ata(m_pD3dDraw,avFrame.Width, avFrame.Height,avFrame.data[0].ToPointer(), avFrame.data[2].ToPointer(), avFrame.data[1].ToPointer(), avFrame.linesize[0], avFrame.linesize[2], avFrame.linesize[1], false,  0, 0, 0);
						if (ret < 0)
						{
								return ret;
						}
						return NativeD3DDrawClass.asz(m_pD3dDraw);
				}


				#endregion
				/// <summary>
				/// The cleaned up.
				/// </summary>
				/// <remarks>
				/// Method that gets called when we need to cleanup our managed or unmanaged objects.
				/// The disposing variable is true when being called from IDisposable.Dispose, and false
				/// when being called from the destructor.
				/// </remarks>
				private unsafe void Cleanup([MarshalAs(UnmanagedType.U1)] bool disposing)
				{
						msclr.@lock Lock_this = null;
				    // The flag makes every call after the first completed one do nothing. The
				    // native object is released once and its pointer nulled so it is never passed
				    // again.
				    if (!m_Cleaned)
						    {
								    // Locks on this instance, so cleanup waits for any other code
								    // holding the same lock.
								    Lock_this = new msclr.@lock(this);
								    try
								    {
								    if (m_pD3dDraw != null && m_pD3dDraw != null)
								    {
											NativeD3DDrawClass.asx(m_pD3dDraw);
								      m_pD3dDraw = null;
											

								    }
												m_hWnd = null;
								    m_Cleaned = true;
								    }
								    finally
								    {
											Lock_this.Dispose();
								    }
								}
				}

				private unsafe void ConvertString(string s, std.nt* os)
				{
						IntPtr str;
						char* uintPtr;
						// The unmanaged copy is freed as soon as the native call returns, so the
						// callee must copy the characters it needs.
						str = Marshal.StringToHGlobalUni(s);
						uintPtr = (char*) str.ToPointer();

						NativeD3DDrawClass.auy(os, uintPtr);
						IntPtr _native = new System.IntPtr((void*)uintPtr);
						Marshal.FreeHGlobal(_native);
				}

				private unsafe void ConvertString(string s, std.ag* os)
				{
						IntPtr str ;
						SByte* uintPtr;
						// Converted with the system ANSI code page, so characters outside it may
						// not survive.
						str =	Marshal.StringToHGlobalAnsi(s);
						uintPtr = (SByte*)str.ToPointer();

						NativeD3DDrawClass.auv(os, uintPtr);
						IntPtr _native = new System.IntPtr((void*)uintPtr);
						Marshal.FreeHGlobal(_native);
				}


				protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool b)
				{
						if (b)
						{
								this.DisposeCore();
						}
						else
						{
								// Destructors are implemented using the Finalize method in the generated
								// MSIL. See the documentation on Object.Finalize for all additional
								// information regarding your version of the compiler.
								this.FinalizeCore();
						}
				}
				/// <summary>
				/// The dispose.
				/// </summary>
				public void Dispose()
				{
						Dispose(true);
						// This object will be cleaned up by the Dispose method.
						// Therefore, you should call GC.SupressFinalize to
						// take this object off the finalization queue
						// and prevent finalization code for this object
						// from executing a second time.
						GC.SuppressFinalize(this);
				}
		}

}
