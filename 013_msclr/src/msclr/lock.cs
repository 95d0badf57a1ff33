using System;
using System.Threading;

namespace msclr
{
    /// <summary>
    /// Holds an object's monitor from construction until Dispose, as msclr/lock.h's lock does.
    /// </summary>
    internal sealed class @lock : IDisposable
    {
        private readonly object m_object;
        private bool m_locked;

        public @lock(object _object)
        {
            m_object = _object;
            Monitor.Enter(m_object, ref m_locked);
        }

        public void Dispose()
        {
            if (m_locked)
            {
                m_locked = false;
                Monitor.Exit(m_object);
            }
        }
    }
}
