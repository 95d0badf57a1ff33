using System;
using System.Runtime.InteropServices;

namespace msclr.interop
{
    internal unsafe class UnmanagedPointerHolder : context_node_base, IDisposable
    {
        private sbyte* _ptr;

        ~UnmanagedPointerHolder()
        {
            Dispose(false);
        }

        //This method just cleans up whatever needs to be cleaned up.
        private void Cleanup()
        {
            // Null means there is nothing to release, so Cleanup does nothing.
            if (_ptr != null)
            {
                Module1.et((void*)_ptr);
            }
        }

        /// <summary>
        /// Cleanup runs on both the explicit and the finalizer path because the memory is unmanaged
        /// and the GC will not reclaim it.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            Cleanup();
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }

    internal class UnmanagedStringHolder : context_node_base, IDisposable
    {
        //Wide character pointer.
        private IntPtr _ip;

        /// <summary>
        /// The caller's *context points into memory owned by this node and stays valid only until
        /// the node is disposed or finalized.
        /// </summary>
        public unsafe UnmanagedStringHolder(char** context, string from_object)
        {
            //Allocate an unmanaged string inside the node and assign
            //the pointer to the context pointer.
            _ip = Marshal.StringToHGlobalUni(from_object);
            (*context) = (char*)_ip.ToPointer();
        }

        /// <summary>
        /// Frees the string copy even when the owner never disposes the node.
        /// </summary>
        ~UnmanagedStringHolder()
        {
            Dispose(false);
        }

        //This method just cleans up whatever needs to be cleaned up.
        private void Cleanup()
        {
            //This just needs to call FreeHGlobal on the unmanaged string
            //node.
            if (_ip != IntPtr.Zero)
            {
                Marshal.FreeHGlobal(_ip);
            }
        }

        protected virtual void Dispose(bool disposing)
        {
            Cleanup();
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
