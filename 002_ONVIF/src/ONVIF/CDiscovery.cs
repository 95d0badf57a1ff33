/*
 * Hands out one shared discovery object that reports found device URIs to OnFindDevice subscribers
 * and closes its UDP socket when disposed. Internal callers pass a URI to raiseOnFindDevice, which
 * goes through the protected raiser to invoke the combined handlers.
 */
using System;
using System.Net.Sockets;

namespace ONVIF
{
    public partial class CDiscovery : IDisposable
    {
        public static CDiscovery Instance = new CDiscovery();

        public delegate void EH_FindDevice(string uri);

        [System.Runtime.CompilerServices.SpecialName]
        protected void raise_OnFindDevice(string value0)
        {
            EH_FindDevice eh_FindDevice = null;
            // Copying the field into a local first means a concurrent remove that empties the list
            // can't null it between the check and the call.
            eh_FindDevice = findDeviceHandlers;
            if (eh_FindDevice != null)
            {
                eh_FindDevice(value0);
            }
        }

        internal void raiseOnFindDevice(string uri)
        {
            raise_OnFindDevice(uri);
        }

        public event EH_FindDevice OnFindDevice
        {
            // Synchronized locks the instance, so concurrent add and remove calls don't overwrite
            // each other's combined delegate.
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add
            {
                findDeviceHandlers = (EH_FindDevice)Delegate.Combine(findDeviceHandlers, value);
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove
            {
                findDeviceHandlers = (EH_FindDevice)Delegate.Remove(findDeviceHandlers, value);
            }
        }

        private void ReleaseManagedResources()
        {
            _udp.Close();
        }

        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                ReleaseManagedResources();
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        private EH_FindDevice findDeviceHandlers;
    }
}
