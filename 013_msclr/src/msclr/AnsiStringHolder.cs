using System;
using System.Runtime.InteropServices;

namespace msclr
{
    namespace interop
    {




				//////////////////////////////////////////////////////////////////////////
				// char*-to-native context node.
				//
				// Automatically converts the given String^ into a native character pointer.
				internal class AnsiStringHolder : context_node_base, IDisposable
				{
						#region not-exported

						private unsafe sbyte* _ptr;

						// cleanup
						private void DisposeCore() { FinalizeCore(); }
						/// <summary>
						/// Releases through the native call only for a non-null pointer, whichever
						/// dispose path runs.
						/// </summary>
						private unsafe void FinalizeCore ()
						{
								if (_ptr != null)
								{
										NativeD3DDrawClass.auo(_ptr);
								}
						}
						#endregion
						/// <summary>
						/// Both paths do the same work, so the finalizer path also releases native
						/// memory.
						/// </summary>
						protected virtual void Dispose(bool b)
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
						public void Dispose()
						{
								this.Dispose(true);
								// This object will be cleaned up by the Dispose method.
								// Therefore, you should call GC.SupressFinalize to
								// take this object off the finalization queue
								// and prevent finalization code for this object
								// from executing a second time.
								GC.SuppressFinalize(this);
						}
				}
				// wchar_t*-to-native conversion context
				// Automatically converts the given String^ into a native character pointer.
				internal class UnicodeStringHolder : context_node_base, IDisposable
				{
						#region not-exported

						// cleanup
						private void DisposeCore() { FinalizeCore(); }
						private void FinalizeCore ()
						{
								if (_ip !=  IntPtr.Zero)
								{
										Marshal.FreeHGlobal(_ip);
										_ip = IntPtr.Zero;
								}
						}
						#endregion
						protected virtual void Dispose(bool b)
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

						public void Dispose()
						{
								this.Dispose(true);
								// This object will be cleaned up by the Dispose method.
								// Therefore, you should call GC.SupressFinalize to
								// take this object off the finalization queue
								// and prevent finalization code for this object
								// from executing a second time.
								GC.SuppressFinalize(this);
						}
						private IntPtr _ip;
		/// <summary>
		/// Copies the string to unmanaged memory and writes its address through _to_object. That
		/// address stays valid until this holder is disposed, and the caller must not free it. A
		/// null string gives IntPtr.Zero, so the target gets null and cleanup frees nothing.
		/// </summary>
		public unsafe UnicodeStringHolder (char** _to_object, string _from_object ) { IntPtr _ip = (  Marshal.StringToHGlobalUni( _from_object )); this._ip = (  _ip ) ; 
			*_to_object = (char*) _ip.ToPointer();
						}
				}

    }
}
