using System;
using System.Collections.Generic;

namespace msclr.interop
{
    /// <summary>This class manages a context which can be used to automatically
    /// free memory allocated during a marshalling process.
    /// </summary>
    internal class marshal_context : IDisposable
    {
        /// <summary>
        /// Holds every node this context must release; entries that are not IDisposable stay in the
        /// list but are never freed.
        /// </summary>
        internal readonly LinkedList<object> _clean_up_list = new LinkedList<object>();

        public marshal_context()
        {
        }

        //This method will iterate all the nodes in the list and free the
        //memory allocated for each node.
        private void FreeAll()
        {
            IDisposable ep;
            foreach (object node in _clean_up_list)
            {
                ep = node as IDisposable;
                if (ep != null)
                {
                    ep.Dispose();
                }
            }
        }

        //This method is called to free anything allocated by the context.
        protected virtual void Dispose(bool explicitlyDisposing)
        {
            // Only an explicit Dispose frees the nodes. This class has no finalizer, so an
            // undisposed context releases nothing itself.
            if (explicitlyDisposing == true)
            {
                FreeAll();
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
