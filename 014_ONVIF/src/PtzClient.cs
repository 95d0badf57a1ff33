/*
 * Exposes pan and tilt control of a camera through the IPTZControl interface, and keeps the
 * connection arguments as native ANSI strings for as long as the object lives. Each explicit
 * interface method forwards to a protected virtual method of the same name, so a subclass can
 * change the behaviour while callers see only the interface. Pan and tilt requests become a signed
 * pair of speeds that PanTilt passes on: it either starts a continuous move with the speeds scaled
 * to hundredths or it stops. The native strings are freed when Dispose or the finalizer goes
 * through Dispose(bool) to ReleaseResources.
 */
using System;
using System.Runtime.InteropServices;
namespace ONVIF
{
    public partial class PtzClient : PTZInterface.IPTZControl, IDisposable
    {
        /// <summary>
        /// Native ANSI copies of the constructor arguments, allocated with
        /// Marshal.StringToHGlobalAnsi; each is released with Marshal.FreeHGlobal in
        /// ReleaseResources.
        /// </summary>
        unsafe SByte* m_pUser, m_pPassword, m_pURI, m_pProfileToken;
        /// <summary>
        /// Allocates one unmanaged ANSI block per argument and keeps only the raw pointer. The
        /// IntPtr locals are not stored, so these fields are the only handles left to free the
        /// blocks later.
        /// </summary>
        public unsafe PtzClient(string user, string password,
             string uri , string ProfileToken)
        {
            IntPtr pUnUser = Marshal.StringToHGlobalAnsi(user);
            m_pUser = (SByte*)pUnUser.ToPointer();
            IntPtr pUnPassword = Marshal.StringToHGlobalAnsi(password);
            m_pPassword = (SByte*)pUnPassword.ToPointer();
            IntPtr pUnURI = Marshal.StringToHGlobalAnsi(uri);
            m_pURI = (SByte*)pUnURI.ToPointer();
            IntPtr pUnProfileToken = Marshal.StringToHGlobalAnsi(ProfileToken);
            m_pProfileToken = (SByte*)pUnProfileToken.ToPointer();
        }
        /// <summary>
        /// Negates the speed so that panning left uses the negative pan axis; for example, Speed 30
        /// gives a panSpeed of -30, which PanTilt turns into -0.3f.
        /// </summary>
        protected virtual void PanLeft(bool bStart, int Speed)
        {
            PanTilt(bStart, -Speed, 0);
        }

        /// <summary>
        /// An explicit implementation like this one hides the virtual method from interface callers
        /// while still letting a subclass replace what it does.
        /// </summary>
        void PTZInterface.IPTZControl.PanLeft(bool bStart, int Speed)
        {
            PanLeft(bStart, Speed);
        }

        /// <summary>
        /// Uses a positive pan speed and zero tilt, so only the horizontal axis moves.
        /// </summary>
        protected virtual void PanRight(bool bStart, int Speed)
        {
            PanTilt(bStart, Speed, 0);
        }

        void PTZInterface.IPTZControl.PanRight(bool bStart, int Speed)
        {
            PanRight(bStart, Speed);
        }

        /// <summary>
        /// Tilting up maps to a positive tilt speed with zero pan.
        /// </summary>
        protected virtual void TiltUp(bool bStart, int Speed)
        {
            PanTilt(bStart, 0, Speed);
        }

        void PTZInterface.IPTZControl.TiltUp(bool bStart, int Speed)
        {
            TiltUp(bStart, Speed);
        }

        /// <summary>
        /// Negates the speed so that tilting down uses the negative tilt axis.
        /// </summary>
        protected virtual void TiltDown(bool bStart, int Speed)
        {
            PanTilt(bStart, 0, -Speed);
        }

        void PTZInterface.IPTZControl.TiltDown(bool bStart, int Speed)
        {
            TiltDown(bStart, Speed);
        }

        protected virtual void ZoomIn(bool bStart, int Speed)
        {
            System.Console.WriteLine("NotImplemented");
        }

        void PTZInterface.IPTZControl.ZoomIn(bool bStart, int Speed)
        {
            ZoomIn(bStart, Speed);
        }

        protected virtual void ZoomOut(bool bStart, int Speed)
        {
            System.Console.WriteLine("NotImplemented");
        }

        void PTZInterface.IPTZControl.ZoomOut(bool bStart, int Speed)
        {
            ZoomOut(bStart, Speed);
        }

        protected virtual void FocusNear(bool bStart, int Speed)
        {
            System.Console.WriteLine("NotImplemented");
        }

        void PTZInterface.IPTZControl.FocusNear(bool bStart, int Speed)
        {
            FocusNear(bStart, Speed);
        }

        protected virtual void FocusFar(bool bStart, int Speed)
        {
            System.Console.WriteLine("NotImplemented");
        }

        void PTZInterface.IPTZControl.FocusFar(bool bStart, int Speed)
        {
            FocusFar(bStart, Speed);
        }

        protected virtual void IrisClose(bool bStart, int Speed)
        {
            System.Console.WriteLine("NotImplemented");
        }

        void PTZInterface.IPTZControl.IrisClose(bool bStart, int Speed)
        {
            IrisClose(bStart, Speed);
        }

        protected virtual void IrisOpen(bool bStart, int Speed)
        {
            System.Console.WriteLine("NotImplemented");
        }

        void PTZInterface.IPTZControl.IrisOpen(bool bStart, int Speed)
        {
            IrisOpen(bStart, Speed);
        }

        protected virtual void SetPreset(int PresetID)
        {
            System.Console.WriteLine("NotImplemented");
        }

        void PTZInterface.IPTZControl.SetPreset(int PresetID)
        {
            SetPreset(PresetID);
        }

        protected virtual void GoPreset(int PresetID)
        {
        }

        void PTZInterface.IPTZControl.GoPreset(int PresetID)
        {
            GoPreset(PresetID);
        }

        protected virtual void AutoFocus(bool bEnabled)
        {
            System.Console.WriteLine("NotImplemented");
        }

        void PTZInterface.IPTZControl.AutoFocus(bool bEnabled)
        {
            AutoFocus(bEnabled);
        }

        protected virtual void AutoIris(bool bEnabled)
        {
            System.Console.WriteLine("NotImplemented");
        }

        void PTZInterface.IPTZControl.AutoIris(bool bEnabled)
        {
            AutoIris(bEnabled);
        }

        #region

        /// <summary>
        /// When bStart is true, the integer speeds are divided by 100.0f, so Speed 100 becomes 1.0f
        /// and 25 becomes 0.25f. When bStart is false, the speeds are ignored and Stop is called,
        /// so the same call shape both starts and ends a movement.
        /// </summary>
        private void PanTilt(bool bStart, int panSpeed, int tiltSpeed)
        {
            if (bStart)
            {
                ContinuousMove(panSpeed / 100.0f, tiltSpeed / 100.0f);
            }
            else
            {
                Stop();
            }
        }

        #endregion
        #region IDisposable 成员
        #region ReleaseResources
        /// <summary>
        /// Wraps each pointer back into an IntPtr to free the block that
        /// Marshal.StringToHGlobalAnsi allocated, then sets the field to null so it no longer
        /// points at released memory.
        /// </summary>
        private void ReleaseResources()
        {
            unsafe
            {
                Marshal.FreeHGlobal(new IntPtr(m_pUser));
                m_pUser = null;
                Marshal.FreeHGlobal(new IntPtr(m_pPassword));
                m_pPassword = null;
                Marshal.FreeHGlobal(new IntPtr(m_pURI));
                m_pURI = null;
                Marshal.FreeHGlobal(new IntPtr(m_pProfileToken));
                m_pProfileToken = null;
            }
        }
        #endregion
        /// <summary>
        /// The flag is not consulted, so the explicit Dispose and the finalizer end in the same
        /// release of the native strings.
        /// </summary>
        protected virtual void Dispose(bool t)
        {
            ReleaseResources();
        }

        public void Dispose()
        {
            Dispose(true);
            // Suppressing finalization after the explicit release stops the finalizer from running
            // ReleaseResources a second time.
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Covers the case where Dispose is never called, so the unmanaged strings are still
        /// released when the object is collected.
        /// </summary>
        ~PtzClient()
        {
            Dispose(false);
        }
        #endregion
    }
}
