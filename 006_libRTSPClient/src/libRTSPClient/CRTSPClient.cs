using System;

namespace libRTSPClient
{
  public class CRTSPClient : System.IDisposable
  {
    #region FIELDS

    /// <summary>
    /// Fixed table of 8192 slots shared by every client.
    /// </summary>
    internal static CRTSPClient[] Instances = new CRTSPClient[0x2000];
    public delegate void RTPEventDelegate(CRTSPClient sender, RTPEventArgs e);
    private unsafe RTSPCustomClient* _rtspClient;
    public delegate void RTSPEventDelegate(CRTSPClient sender, RTSPEventArgs e);
    public delegate void SDPEventDelegate(CRTSPClient sender, SDPEventArgs e);

    public class CClientInfo
    {
      public string username;
      public string password;
      public string url;
      public byte[] preHeader;
      public bool tcpInterleaved;
      public int timeout_msec;
      public DateTime lastRecvTime;
      public DateTime lastAckTime;
      public uint bufferSize;
      public bool keepAlive;

    }
    private bool Closed;
    private System.Threading.Thread _service_thread;
    private unsafe BasicTaskScheduler* scheduler;
    internal unsafe MediaSession* session;
    internal unsafe MediaSubsession* setting_subsession;
    internal CClientInfo _client_info;
    internal unsafe Authenticator* _Authenticator;
    internal int _index;
    internal unsafe sbyte* stop_ptr;
    internal unsafe BasicUsageEnvironment* env;
    internal double pts_offset;
    internal unsafe void* _stop_task;
    internal bool SupportGetParameter;
    internal unsafe MediaSubsessionIterator* _subsessionIterator;

    #endregion FIELDS

    #region EVENTS

    public event RTSPEventDelegate RTSPEvent;
    protected void raise_RTSPEvent(CRTSPClient value0, RTSPEventArgs value1)
    {
      RTSPEventDelegate e = null;
      // Copying the event to a local first means a handler removed by another thread between the
      // check and the call cannot leave a null delegate to invoke.
      e = RTSPEvent;
      if (e != null)
      {
        e(value0, value1);
      }
    }

    public event RTPEventDelegate RTPEvent;
    protected void raise_RTPEvent(CRTSPClient value0, RTPEventArgs value1)
    {
      RTPEventDelegate e = null;
      e = RTPEvent;
      if (e != null)
      {
        e(value0, value1);
      }
    }

    public event SDPEventDelegate SDPEvent;
    protected void raise_SDPEvent(CRTSPClient value0, SDPEventArgs value1)
    {
      SDPEventDelegate e = null;
      e = SDPEvent;
      if (e != null)
      {
        e(value0, value1);
      }
    }

    #endregion EVENTS

    #region CONSTRUCTORS

    public unsafe CRTSPClient()
    {
      _rtspClient = null;
      Closed = true;
      setting_subsession = null;
      _client_info = null;
      _Authenticator = null;
      // -1 while the client holds no slot.
      _index = -1;
      pts_offset = 0.0;
      _stop_task = null;
      SupportGetParameter = false;
      _subsessionIterator = null;
    }

    #endregion CONSTRUCTORS

    #region METHODS

    public void SetPreHeader(byte[] header)
    {
      // The clone keeps later changes to the caller's array from reaching the stored header. A
      // null header throws.
      _client_info.preHeader = (byte[])header.Clone();
    }
    public void Close()
    {
      Closed = true;
    }
    private void CloseOnDispose()
    {
      Close();
    }

    /// <summary>
    /// The receive time is stamped before handlers run, so they already see it updated. Throws if
    /// no client info has been set, as the constructor leaves it null.
    /// </summary>
    internal void RaiseRTSPEvent(RTSPEventArgs e)
    {
      UpdateRecvTime();
      raise_RTSPEvent(this, e);
    }
    internal void RaiseSDPEvent(SDPEventArgs e)
    {
      raise_SDPEvent(this, e);
    }
    internal void UpdateRecvTime()
    {
      DateTime now = DateTime.Now;
      _client_info.lastRecvTime = now;
    }
    protected virtual void Dispose(bool e)
    {
      if (e)
      {
        CloseOnDispose();
      }
    }
    /// <summary>
    /// Only sets the closed flag; calling it more than once is harmless.
    /// </summary>
    public void Dispose()
    {
      Dispose(true);
      System.GC.SuppressFinalize(this);
    }

    #endregion METHODS
  }

}
