using System;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using Microsoft.VisualC;

namespace RalvoTro.Multimedia
{
		/// <summary>
		/// Holds a raw native frame pointer without owning it. The base Cleanup only marks the
		/// object cleaned, so subclasses decide whether the memory is released.
		/// </summary>
		public class NativeFrameHandle : IDisposable
		{
				
				/// <summary>
				/// Flag that is true when we are cleaned up.
				/// </summary>
				protected bool Cleaned = false;

				private unsafe AVFrame * handle;
			

				/// <summary>
				/// Initializes a new instance of the <see cref="NativeFrameHandle"/> class.
				/// </summary>
				/// <param name="ptr">The pointer.</param>

				internal unsafe NativeFrameHandle(AVFrame * ptr)
				{
						// The pointer is stored as given, including null. Accessors that check for
						// null treat it as an empty frame.
						this.@handle = ptr;	
				}
				
				/// <summary>
				/// 新增 destructor。
				/// </summary>
				/// <remarks>
				/// Destructors are implemented using the Finalize method in the
				/// generated MSIL. The body of the generated Finalize method calls
				/// the Dispose(false) method.
				/// </remarks>
				private void FinalizeCore()
				{
						Cleanup(false);
				}

				/// <summary>
				/// Implements the dispose pattern for managed types.
				/// </summary>
				private void DisposeCore()
				{
						// Cleanup runs before finalization is suppressed, so an exception in it
						// leaves the object on the finalization queue.
						Cleanup(true);
						System.GC.SuppressFinalize(this);
				}
				internal unsafe AVFrame * Handle
				{
						get
						{ 
								return handle;
								
						}
				}
				/// <summary>
				/// The cleaned up.
				/// </summary>
				/// <remarks>
				/// Method that gets called when we need to cleanup our managed or unmanaged objects.
				/// The disposing variable is true when being called from IDisposable.Dispose, and false
				/// when being called from the destructor.
				/// </remarks>
				protected virtual void Cleanup([MarshalAs(UnmanagedType.U1)] bool disposing)
				{
						this.Cleaned = true;
				}
				
				/// <summary>
				/// The dispose.
				/// </summary>
				/// <remarks>
				/// This is the method implements our IDisposable pattern.
				/// It will be called by the destructor method (implicit call to Object.Finalize) with a false arg and by the
				/// IDisposable.Dispose method with a true arg.
				/// </remarks>

				protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool b)
				{
						// True takes the disposing path and false the finalizer path. Both end in
						// Cleanup, and only the flag passed to it differs.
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


		/// <summary>
		/// Frame wrapper that reads fields straight from native memory at fixed byte offsets.
		/// Offsets are added to the address as an int, so every accessor assumes a 32-bit process
		/// and the native layout those offsets match.
		/// </summary>
		public class AvFrame : NativeFrameHandle
		{				
				#region   member 
				private bool m_needFree;
				private IntPtr[] m_data;
				private int[] m_linesize;

				#endregion
				


				#region 构造、析构
				/// <summary>
				/// Initializes a new instance of the <see cref="AvFrame"/> class.
				/// </summary>
				internal unsafe AvFrame() : base(NativeD3DDrawClass.avcodec_alloc_frame())
				{
					// Owns the frame allocated in the base initializer, so Cleanup frees it. If
					// anything below throws, the finally block disposes the half-built object
					// before the exception leaves the constructor.
					bool createSuccess = false;
					try
					{
						m_data = new System.IntPtr[4];
						m_linesize = new int[4];
						m_needFree = true;
						createSuccess = true;
				}
				finally
				{
						if (!createSuccess)
						{
							Dispose(true);
						}
				}
				}

				/// <summary>
				/// Initializes a new instance of the <see cref="AvFrame"/> class.
				/// </summary>
				/// <param name="b">The pointer.</param>
				internal unsafe AvFrame(AVFrame * b) : base(b)
				{
					bool createSuccess = false;
					try
					{
						m_data = new System.IntPtr[4];
						m_linesize = new int[4];
						// The caller keeps ownership, and Cleanup never frees a frame passed in
						// here.
						m_needFree = false;
						createSuccess = true;
					}
					finally
					{
							if (!createSuccess)
							{
								Dispose(true);
							}
					}
					
				}

				#endregion








				/// <summary>
				/// Gets the linesize.
				/// </summary>
				/// <value>The linesize.</value>
				public unsafe int[] linesize
				{
						get
						{
								if (Handle != null)
								{
										// Four 32-bit strides start at offset 32. Entry i is at 32
										// + 4*i, so entry 3 is at 44.
										for (int i = 0; i < 4; i++)
										{
												m_linesize[i] = *(int *)((int)Handle + 32 + i * 4);
										}
								}
								// The same cached array is returned on every call and overwritten
								// on the next read, so a caller holding it sees later values. With
								// a null handle the previous contents come back unchanged, which
								// are zeros at first.
								return m_linesize;
						}
						
				}

				/// <summary>
				/// Gets the data.
				/// </summary>
				/// <value>The data.</value>
				public unsafe IntPtr[] data
				{
						get
						{		
								if(Handle != null)
						{ 
							
								// Four plane pointers are read as 32-bit values at offsets 0, 4, 8
								// and 12.
								for(int i = 0 ; i < 4; i++)
								{
							
									IntPtr p = new System.IntPtr( *(int *)((int)Handle + i * 4));
									m_data[i] = p;
								}  
					}
						
								  // Cached and reused like linesize, so copy the array to keep a
								  // snapshot.
								  return m_data;
						}			
				}
				
				/// <summary>
				/// Gets the width.
				/// </summary>
				/// <value>The width.</value>
				public unsafe int Width
				{
						get
						{
								int ret; 
						    // A null handle yields 0 instead of a read.
						    if(Handle != null)
								    {
										    ret = *(int *) ((int) Handle + 328);
								    }
						    else 
						    {
								  ret = 0;
						   }
								    return ret;
								}
				}
				public unsafe int format
				{
						get
						{
								int ret; 
						    if(Handle != null)
								    {
										    ret = *(int *) ((int) Handle + 336);
								    }
						    else
						    {
								  ret = 0;
						   }
								    return ret;
								}
				}
				/// <summary>
				/// Gets the height.
				/// </summary>
				/// <value>The height.</value>
				public unsafe int Height
				{
				get
				{
								return Handle != null ? *(int *)((int)Handle + 332) : 0;
						}
				}
				public unsafe long PresentationTimeStamp
				{
						get
						{
								return Handle != null ? *(Int64 *)((int)Handle + 104) : 0;
						}
				}


				/// <summary>
				/// Reinterprets the frame address as a picture without copying. The result shares
				/// this object's memory, and ownership stays here.
				/// </summary>
				[SpecialName]
				public unsafe AVPicture * op_Explicit()
				{
						return (AVPicture *) this.Handle;
				}
				/// <summary>
				/// 重载Cleanup。
				/// </summary>
				protected override unsafe void Cleanup([MarshalAs(UnmanagedType.U1)] bool disposing)
				{
						// Frees only frames this object allocated, and borrowed frames are left to
						// their owner.
						if (m_needFree && !Cleaned)
						{
								NativeD3DDrawClass.av_free((void *)Handle);
						}
						Cleaned = true;
				}
		}




		/// <summary>
		/// Holds a raw native packet pointer without owning it. Subclasses release memory in
		/// Cleanup.
		/// </summary>
		public class NativePacketHandle : IDisposable
		{				
				/// <summary>
				/// Flag that is true when we are cleaned up.
				/// </summary>
				protected bool Cleaned = false;

				private unsafe AVPacket * handle;
			

				/// <summary>
				/// Initializes a new instance of the <see cref="NativePacketHandle"/> class.
				/// </summary>
				/// <param name="ptr">The pointer.</param>

				internal unsafe NativePacketHandle(AVPacket * ptr)
				{
						this.@handle = ptr;	
				}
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
				private void DisposeCore()
				{
						Cleanup(true);
						System.GC.SuppressFinalize(this);
				}
				internal unsafe AVPacket * Handle
				{
						get
						{ 
								return handle;
								
						}
				}


				/// <summary>
				/// The cleaned up.
				/// </summary>
				/// <remarks>
				/// Method that gets called when we need to cleanup our managed or unmanaged objects.
				/// The disposing variable is true when being called from IDisposable.Dispose, and false
				/// when being called from the destructor.
				/// </remarks>
				protected virtual void Cleanup([MarshalAs(UnmanagedType.U1)] bool disposing)
				{
						this.Cleaned = true;
				}

				
				/// <summary>
				/// The dispose.
				/// </summary>
				/// <remarks>
				/// This is the method implements our IDisposable pattern.
				/// It will be called by the destructor method (implicit call to Object.Finalize) with a false arg and by the
				/// IDisposable.Dispose method with a true arg.
				/// </remarks>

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



		/// <summary>
		/// Packet wrapper over native fields at fixed byte offsets, with the same 32-bit address
		/// assumption as the frame wrapper.
		/// </summary>
		public class AvPacket : NativePacketHandle
		{
				#region   成员变量
				private bool needFree;
				private bool needFreeData;
				private byte[] data;
				private GCHandle dataHandle;
				


				#endregion

				internal unsafe AvPacket(AVPacket * p) : base(p) { }
				



				#region 公共接口
				/// <summary>
				/// Gets the data.
				/// </summary>
				/// <value>The data.</value>
				public unsafe byte[] Data
				{
						get
						{
								// Copied once from the native buffer, with the length at offset 20
								// and the pointer at 16, then cached. Later changes to the native
								// packet are not reflected, and every caller gets the same array.
								if (data == null)
								{
										data = new byte[*(int *)((int)Handle + 20)];
										IntPtr p = new System.IntPtr( *(int *)((int)Handle + 16));
										System.Runtime.InteropServices.Marshal.Copy(p, data, 0, data.Length);
								}
								return data;
						}
				}
				/// <summary>
				/// Gets the index of the stream.
				/// </summary>
				/// <value>The index of the stream.</value>
				public unsafe int StreamIndex
				{
						get
						{
								return *(int *)((int)Handle + 24);
						}
						set
						{
								*(int *)((int)Handle + 24) = value;
						}
				}
				
				/// <summary>
				/// Gets a value indicating whether this instance has destruct.
				/// </summary>
				/// <value>
				/// 	<c>true</c> if this instance has destruct; otherwise, <c>false</c>.
				/// </value>
				public unsafe  bool HasDestruct
				{
						[return: MarshalAs(UnmanagedType.U1)]
						get
						{
								// Reads the same field as Destruct and is true when that pointer
								// is non-null.
								return *(int *)((int)Handle + 44) != 0;
						}
				}
				/// <summary>
				/// Gets the destruct.
				/// </summary>
				/// <value>The destruct.</value>
				public unsafe IntPtr Destruct
				{
						get
						{
								return new System.IntPtr(*((int *)((int) Handle + 44)));
						}
				}
				/// <summary>
				/// Gets the length.
				/// </summary>
				/// <value>The length.</value>
				public int Length
				{
						get
						{
								// Forces the one-time copy of the packet data if it has not
								// happened yet.
								return this.Data.Length;
						}
				}
				/// <summary>
				/// Gets or sets the presentation time.
				/// </summary>
				/// <value>The presentation time.</value>
				public unsafe long PresentationTime
				{
						get
						{
								// Reads and writes the first 64-bit field of the packet in place.
								return *(long *)(Handle);
						}
						set
						{
								*(long *)(Handle) = value;
						}
				}
				#endregion



				/// <summary>
				/// 重载Cleanup。
				/// </summary>
				protected override unsafe void Cleanup([MarshalAs(UnmanagedType.U1)] bool disposing)
				{
						// The order matters. The GC handle is released first, then the packet's
						// contents, and only then the packet itself, so nothing touches memory
						// already deleted. A second dispose finds it cleaned and frees nothing.
						if (Cleaned) return;
						if(dataHandle.IsAllocated)
							dataHandle.Free();

						if (Handle != null)
						{
								NativeD3DDrawClass.av_free_packet(Handle);
						}
						if (needFree)
						{
								NativeD3DDrawClass.delete((void*)Handle);
						}
						Cleaned = true;
				}
				/// <summary>
				/// Gets the data handle.
				/// </summary>
				/// <value>The data handle.</value>
				internal IntPtr DataHandle
				{
						get
						{
								// GCHandle.ToIntPtr throws InvalidOperationException when the
								// handle is not allocated.
								return System.Runtime.InteropServices.GCHandle.ToIntPtr(dataHandle);
						}
				}
		}
}
