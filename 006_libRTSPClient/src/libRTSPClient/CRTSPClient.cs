/*
 * Runs one RTSP client session on a background thread and turns its traffic into events. Open
 * stores the shared CClientInfo, registers the instance with Module1 and starts Service. Service
 * sends OPTIONS, DESCRIBE, SETUP and PLAY, reporting each answer through Reply and Report. It then
 * passes received frames to DeliverFrame and keeps the session alive. Close only sets the Closed
 * flag, which the receive loop polls.
 */
using System;

namespace libRTSPClient
{
  public class CRTSPClient : System.IDisposable
  {
    #region FIELDS

    /// <summary>
    /// One static table for all clients, with 0x2000 slots.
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

    /// <summary>
    /// Closed starts true and _client_info null until Open. SetPreHeader and UpdateRecvTime need
    /// _client_info, so call them only after Open.
    /// </summary>
    public unsafe CRTSPClient()
    {
      _rtspClient = null;
      Closed = true;
      setting_subsession = null;
      _client_info = null;
      _Authenticator = null;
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
      // The header is cloned, so later edits to the caller's array don't change frames already
      // configured. A null header throws here.
      _client_info.preHeader = (byte[])header.Clone();
    }
    /// <summary>
    /// The flag is the only signal. Service notices it within one 100 ms receive wait, then sends
    /// TEARDOWN. A session closed this way raises no CLOSED event even if it then fails.
    /// </summary>
    public void Close()
    {
      Closed = true;
    }
    private void CloseOnDispose()
    {
      Close();
    }

    internal void RaiseRTSPEvent(RTSPEventArgs e)
    {
      UpdateRecvTime();
      raise_RTSPEvent(this, e);
    }
    /// <summary>
    /// Hands one received frame (preHeader already in front) to the RTPEvent handlers; pts counts
    /// from the first frame's presentation time.
    /// </summary>
    internal unsafe void RaiseRTPEvent(uint frameSize, timeval presentationTime, byte* data, MediaSubsession* subsession)
    {
      // For example, tv_sec 10 and tv_usec 500000 give t = 10.5.
      double t = presentationTime.tv_sec + presentationTime.tv_usec / 1000000.0;
      // 0.0 means the first frame is still to come, so that frame's pts is 0. A later frame at
      // 10.54 then gets 0.04 s.
      if (pts_offset == 0.0)
      {
        pts_offset = t;
      }
      UpdateRecvTime();
      raise_RTPEvent(this, new RTPEventArgs(data, frameSize, TimeSpan.FromSeconds(t - pts_offset), subsession));
    }
    /// <summary>
    /// Starts the session on its own thread: OPTIONS, DESCRIBE, an SDPEvent for each stream and
    /// SETUP for those a handler marks Receive, PLAY, then frames as RTPEvent until Close. Each
    /// command's answer is an RTSPEvent (0 on success, else the RTSP status); a session that ends
    /// by itself (connection lost, no data for timeout_msec) ends with CLOSED.
    /// </summary>
    public void Open(CClientInfo info)
    {
      _client_info = info;
      Closed = false;
      pts_offset = 0.0;
      Module1.RegisterClientInstance(this);
      _service_thread = new System.Threading.Thread(Service);
      _service_thread.IsBackground = true;
      _service_thread.Start();
    }
    private unsafe void Service()
    {
      CClientInfo info = _client_info;
      var subsessions = new System.Collections.Generic.Dictionary<Rtsp.SdpMedia, IntPtr>();
      Rtsp.RtspClient rtsp = null;
      try
      {
        // A timeout of zero or less falls back to 10000 ms.
        int timeout = info.timeout_msec > 0 ? info.timeout_msec : 10000;
        System.Collections.Generic.List<Rtsp.SdpMedia> media;
        rtsp = new Rtsp.RtspClient(info.url, info.username, info.password, timeout);
        // DESCRIBE is sent only if OPTIONS succeeded. On any failed command Reply has already
        // raised the status, and finally still cleans up.
        if (!Reply(RTSPEventArgs.RTSPCommands.OPTIONS, rtsp.Options()) || !Reply(RTSPEventArgs.RTSPCommands.DESCRIBE, rtsp.Describe(out media)))
        {
          return;
        }
        SupportGetParameter = rtsp.SupportsGetParameter;
        foreach (Rtsp.SdpMedia m in media)
        {
          // A subsession is made for every medium, received or not. Each is stored so the finally
          // block can delete them all.
          MediaSubsession* s = MediaSubsession.Create(m.Medium, m.Codec, m.FmtpValue("sprop-parameter-sets"), m.FmtpValue("config"), m.Fps, m.Width, m.Height, m.ClockRate);
          subsessions[m] = (IntPtr)s;
          SDPEventArgs e = new SDPEventArgs(s);
          RaiseSDPEvent(e);
          // Only media whose SDPEvent handler set Receive get SETUP. One failed SETUP ends the
          // whole session.
          if (e.Receive && !Reply(RTSPEventArgs.RTSPCommands.SETUP, rtsp.Setup(m, info.tcpInterleaved)))
          {
            return;
          }
        }
        // The handler is set after SETUP and before PLAY. Each frame finds its subsession by its
        // SdpMedia key.
        rtsp.OnFrame = (m, frame, offset, count, time) => DeliverFrame((MediaSubsession*)subsessions[m], frame, offset, count, time);
        if (!Reply(RTSPEventArgs.RTSPCommands.PLAY, rtsp.Play()))
        {
          return;
        }
        // Keep-alives go out at half the server's session timeout, e.g. every 30 s for a 60 s
        // session.
        DateTime keepAlive = DateTime.Now.AddSeconds(rtsp.SessionTimeout / 2.0);
        while (!Closed)
        {
          // lastRecvTime is refreshed by every raised RTSP or RTP event. A quiet 100 ms wait only
          // fails once nothing at all has arrived for the whole timeout.
          if (!rtsp.Receive(100) && (DateTime.Now - info.lastRecvTime).TotalMilliseconds > timeout)
          {
            // The catch block turns this into a CLOSED event with code -1 and this message.
            throw new TimeoutException("No data from " + info.url);
          }
          // Over UDP the server hears nothing else from the client, so it always gets keep-alives.
          if ((info.keepAlive || !info.tcpInterleaved) && DateTime.Now >= keepAlive)
          {
            // The keep-alive is reported as GETPARAMETER when the server supports it, otherwise as
            // OPTIONS. A failed keep-alive ends the session.
            if (!Reply(SupportGetParameter ? RTSPEventArgs.RTSPCommands.GETPARAMETER : RTSPEventArgs.RTSPCommands.OPTIONS, rtsp.KeepAlive()))
            {
              return;
            }
            info.lastAckTime = DateTime.Now;
            keepAlive = info.lastAckTime.AddSeconds(rtsp.SessionTimeout / 2.0);
          }
        }
        // Only reached when Close ended the loop. Failures and early returns skip TEARDOWN.
        rtsp.Teardown();
      }
      catch (Exception ex)
      {
        if (!Closed)
        {
          Report(RTSPEventArgs.RTSPCommands.CLOSED, -1, ex.Message);
        }
      }
      finally
      {
        if (rtsp != null)
        {
          rtsp.Dispose();
        }
        // The subsessions are deleted last, after the RTSP client is disposed and the instance
        // unregistered.
        Module1.UnregisterClientInstance(this);
        foreach (IntPtr s in subsessions.Values)
        {
          MediaSubsession.Delete((MediaSubsession*)s);
        }
      }
    }
    private bool Reply(RTSPEventArgs.RTSPCommands command, Rtsp.RtspMessage response)
    {
      // Any 2xx status counts as success and is reported as code 0 with the body text. For
      // example, 200 gives 0, while 454 gives 454 with the reason phrase.
      bool ok = response.StatusCode / 100 == 2;
      Report(command, ok ? 0 : response.StatusCode, ok ? response.BodyText : response.Reason);
      return ok;
    }
    private unsafe void Report(RTSPEventArgs.RTSPCommands command, int code, string text)
    {
      // The ANSI copy is freed as soon as the handlers return. A handler that keeps the text must
      // copy it.
      IntPtr s = System.Runtime.InteropServices.Marshal.StringToHGlobalAnsi(text);
      try
      {
        RaiseRTSPEvent(new RTSPEventArgs(command, code, (sbyte*)s));
      }
      finally
      {
        System.Runtime.InteropServices.Marshal.FreeHGlobal(s);
      }
    }
    /// <summary>Puts preHeader in front of the frame and hands it on through Module1's dispatcher.</summary>
    private unsafe void DeliverFrame(MediaSubsession* subsession, byte[] frame, int offset, int count, double time)
    {
      // A null preHeader adds nothing. A 4-byte header and a 1000-byte frame give a 1004-byte
      // buffer.
      byte[] pre = _client_info.preHeader ?? new byte[0];
      byte[] buf = new byte[pre.Length + count];
      Buffer.BlockCopy(pre, 0, buf, 0, pre.Length);
      Buffer.BlockCopy(frame, offset, buf, pre.Length, count);
      timeval tv;
      // The cast truncates: time 12.25 gives tv_sec 12 and tv_usec 250000.
      tv.tv_sec = (int)time;
      tv.tv_usec = (int)((time - tv.tv_sec) * 1000000.0);
      // buf is pinned only for the dispatch call. The pointer must not be kept after it returns.
      fixed (byte* p = buf)
      {
        Module1.DispatchRtpFrame((uint)buf.Length, tv, p, subsession, _index);
      }
    }
    internal void RaiseSDPEvent(SDPEventArgs e)
    {
      raise_SDPEvent(this, e);
    }
    internal void UpdateRecvTime()
    {
      // This writes into the CClientInfo the caller passed to Open, so the caller sees it too.
      DateTime now = DateTime.Now;
      _client_info.lastRecvTime = now;
    }
    protected virtual void Dispose(bool e)
    {
      // Dispose only asks the session to close; it doesn't wait for the service thread.
      // Dispose(false) does nothing.
      if (e)
      {
        CloseOnDispose();
      }
    }
    public void Dispose()
    {
      Dispose(true);
      System.GC.SuppressFinalize(this);
    }

    #endregion METHODS
  }

}
