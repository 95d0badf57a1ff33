// Part of the live555 stand-in (stubs/Rtsp): one RTSP client session. OPTIONS, DESCRIBE, SETUP,
// PLAY, keep-alive (GET_PARAMETER, or OPTIONS where the server lacks it) and TEARDOWN; Basic and
// Digest authentication; RTP over the RTSP connection (interleaved) or over UDP.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace Rtsp
{
    /// <summary>A frame and its presentation time in seconds since 1970, worked out from the RTP timestamps.</summary>
    public delegate void MediaFrameHandler(SdpMedia media, byte[] frame, int offset, int count, double presentationTime);

    public class RtspClient : IDisposable
    {
        private class Track
        {
            public SdpMedia Media;
            public RtpDepacketizer Depacketizer;
            public int Channel;
            public Socket Rtp, Rtcp;
            public uint LastTimestamp;
            public double Time = -1;
        }

        private readonly string _url, _user, _password;
        private readonly TcpClient _tcp;
        private readonly NetworkStream _stream;
        private readonly RtspReader _reader;
        private readonly List<Track> _tracks = new List<Track>();
        private readonly byte[] _udpBuf = new byte[65536];
        private int _cseq;
        private string _session, _baseUrl, _authScheme, _realm, _nonce;

        public MediaFrameHandler OnFrame;
        public bool SupportsGetParameter;
        /// <summary>Seconds the server keeps an idle session (Session header's timeout).</summary>
        public int SessionTimeout = 60;

        /// <summary>Connects to the url's host; credentials in the url serve when none are given.</summary>
        public RtspClient(string url, string user, string password, int timeoutMsec)
        {
            var uri = new Uri(url);
            if (string.IsNullOrEmpty(user) && !string.IsNullOrEmpty(uri.UserInfo))
            {
                string[] ui = Uri.UnescapeDataString(uri.UserInfo).Split(new[] { ':' }, 2);
                user = ui[0];
                password = ui.Length > 1 ? ui[1] : "";
            }
            _user = user;
            _password = password ?? "";
            _url = uri.GetComponents(UriComponents.AbsoluteUri & ~UriComponents.UserInfo, UriFormat.UriEscaped);
            _baseUrl = _url;
            _tcp = new TcpClient(uri.Host, uri.Port < 0 ? 554 : uri.Port);
            _stream = _tcp.GetStream();
            _stream.ReadTimeout = timeoutMsec;
            _reader = new RtspReader(_stream);
        }

        public RtspMessage Options()
        {
            RtspMessage r = Send("OPTIONS", _url, null);
            string pub = r["Public"];
            SupportsGetParameter = pub != null && pub.IndexOf("GET_PARAMETER", StringComparison.OrdinalIgnoreCase) >= 0;
            return r;
        }

        public RtspMessage Describe(out List<SdpMedia> media)
        {
            RtspMessage r = Send("DESCRIBE", _url, new[] { "Accept", "application/sdp" });
            media = r.StatusCode == 200 ? SdpMedia.Parse(r.BodyText) : new List<SdpMedia>();
            _baseUrl = r["Content-Base"] ?? r["Content-Location"] ?? _url;
            return r;
        }

        public RtspMessage Setup(SdpMedia media, bool tcpInterleaved)
        {
            var t = new Track { Media = media, Depacketizer = new RtpDepacketizer(media.Codec), Channel = 2 * _tracks.Count };
            string transport;
            if (tcpInterleaved)
                transport = string.Format("RTP/AVP/TCP;unicast;interleaved={0}-{1}", t.Channel, t.Channel + 1);
            else
            {
                BindPair(t);
                transport = string.Format("RTP/AVP;unicast;client_port={0}-{1}", ((IPEndPoint)t.Rtp.LocalEndPoint).Port, ((IPEndPoint)t.Rtcp.LocalEndPoint).Port);
            }
            RtspMessage r = Send("SETUP", ControlUrl(media.Control), new[] { "Transport", transport });
            if (r.StatusCode == 200)
            {
                string session = r["Session"];
                if (session != null)
                {
                    _session = session.Split(';')[0].Trim();
                    string timeout = RtspMessage.Param(session, "timeout");
                    if (timeout != null)
                        SessionTimeout = int.Parse(timeout);
                }
                string interleaved = RtspMessage.Param(r["Transport"], "interleaved");
                if (interleaved != null)
                    t.Channel = int.Parse(interleaved.Split('-')[0]);
                _tracks.Add(t);
            }
            return r;
        }

        public RtspMessage Play()
        {
            return Send("PLAY", _baseUrl, new[] { "Range", "npt=0.000-" });
        }

        public RtspMessage KeepAlive()
        {
            return Send(SupportsGetParameter ? "GET_PARAMETER" : "OPTIONS", _baseUrl, null);
        }

        /// <summary>Sends TEARDOWN without waiting for the answer; the connection closes on Dispose.</summary>
        public void Teardown()
        {
            Write("TEARDOWN", _baseUrl, null);
        }

        /// <summary>
        /// Waits up to timeoutMsec for media and hands every frame to OnFrame. Returns whether
        /// anything arrived; throws when the server closes the connection.
        /// </summary>
        public bool Receive(int timeoutMsec)
        {
            var read = new List<Socket> { _tcp.Client };
            foreach (Track t in _tracks)
                if (t.Rtp != null)
                    read.Add(t.Rtp);
            if (!_reader.HasBuffered)
            {
                Socket.Select(read, null, null, timeoutMsec * 1000);
                if (read.Count == 0)
                    return false;
            }
            bool got = false;
            foreach (Track t in _tracks)
                while (t.Rtp != null && t.Rtp.Available > 0)
                {
                    int n = t.Rtp.Receive(_udpBuf);
                    t.Depacketizer.Push(_udpBuf, n, Deliver(t));
                    got = true;
                }
            if (_reader.HasBuffered || read.Contains(_tcp.Client))
            {
                if (!_reader.HasBuffered && _tcp.Client.Available == 0)
                    throw new EndOfStreamException("RTSP connection closed");
                do
                    got |= ReadOne() == null;
                while (_reader.HasBuffered || _tcp.Client.Available > 0);
            }
            return got;
        }

        public void Dispose()
        {
            foreach (Track t in _tracks)
            {
                if (t.Rtp != null) t.Rtp.Close();
                if (t.Rtcp != null) t.Rtcp.Close();
            }
            _tcp.Close();
        }

        private RtspMessage Send(string method, string uri, string[] headers)
        {
            RtspMessage r = Exchange(method, uri, headers);
            if (r.StatusCode == 401 && _user != null && Challenge(r))
                r = Exchange(method, uri, headers);
            return r;
        }

        private RtspMessage Exchange(string method, string uri, string[] headers)
        {
            int cseq = Write(method, uri, headers);
            while (true)
            {
                RtspMessage m = ReadOne();
                if (m != null && m["CSeq"] == cseq.ToString())
                    return m;
            }
        }

        private int Write(string method, string uri, string[] headers)
        {
            var m = new RtspMessage(method + " " + uri + " RTSP/1.0");
            m["CSeq"] = (++_cseq).ToString();
            m["User-Agent"] = "libRTSPClient";
            for (int i = 0; headers != null && i < headers.Length; i += 2)
                m[headers[i]] = headers[i + 1];
            if (_session != null)
                m["Session"] = _session;
            if (_authScheme == "Basic")
                m["Authorization"] = "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(_user + ":" + _password));
            else if (_authScheme == "Digest")
                m["Authorization"] = string.Format("Digest username=\"{0}\", realm=\"{1}\", nonce=\"{2}\", uri=\"{3}\", response=\"{4}\"",
                    _user, _realm, _nonce, uri, RtspMessage.DigestResponse(_user, _realm, _password, method, uri, _nonce));
            byte[] b = m.ToBytes();
            lock (_stream)
                _stream.Write(b, 0, b.Length);
            return _cseq;
        }

        /// <summary>Takes the server's challenge (Digest before Basic); false when nothing new to try.</summary>
        private bool Challenge(RtspMessage r)
        {
            string digest = null, basic = null;
            foreach (var h in r.Headers)
                if (string.Equals(h.Key, "WWW-Authenticate", StringComparison.OrdinalIgnoreCase))
                {
                    if (h.Value.StartsWith("Digest", StringComparison.OrdinalIgnoreCase)) digest = h.Value;
                    else if (h.Value.StartsWith("Basic", StringComparison.OrdinalIgnoreCase)) basic = h.Value;
                }
            string scheme = digest != null ? "Digest" : basic != null ? "Basic" : null;
            string nonce = RtspMessage.Param(digest, "nonce");
            if (scheme == null || (scheme == _authScheme && nonce == _nonce))
                return false;
            _authScheme = scheme;
            _realm = RtspMessage.Param(digest ?? basic, "realm");
            _nonce = nonce;
            return true;
        }

        /// <summary>Reads one message; an interleaved packet goes to its track and gives null.</summary>
        private RtspMessage ReadOne()
        {
            int channel;
            byte[] packet;
            RtspMessage m = _reader.Read(out channel, out packet);
            if (m == null)
                foreach (Track t in _tracks)
                    if (t.Channel == channel)
                        t.Depacketizer.Push(packet, packet.Length, Deliver(t));
            return m;
        }

        private FrameHandler Deliver(Track t)
        {
            return (frame, offset, count, ts) =>
            {
                // In this stub, presentation time starts at the wall clock on each track's first
                // frame and then follows only the RTP timestamp steps. RTCP sender reports are
                // never read, so tracks are not lined up with one another, unlike live555, which
                // corrects presentation times once RTCP synchronization arrives.
                if (t.Time < 0)
                    t.Time = (DateTime.UtcNow - new DateTime(1970, 1, 1)).TotalSeconds;
                else
                    t.Time += (int)(ts - t.LastTimestamp) / (double)(t.Media.ClockRate == 0 ? 90000 : t.Media.ClockRate);
                t.LastTimestamp = ts;
                if (OnFrame != null)
                    OnFrame(t.Media, frame, offset, count, t.Time);
            };
        }

        private string ControlUrl(string control)
        {
            if (string.IsNullOrEmpty(control) || control == "*")
                return _baseUrl;
            if (control.StartsWith("rtsp://", StringComparison.OrdinalIgnoreCase))
                return control;
            return _baseUrl.TrimEnd('/') + "/" + control;
        }

        /// <summary>An even RTP port and the RTCP port after it, on the address that reaches the server.</summary>
        private void BindPair(Track t)
        {
            IPAddress local = ((IPEndPoint)_tcp.Client.LocalEndPoint).Address;
            while (true)
            {
                var rtp = new Socket(local.AddressFamily, SocketType.Dgram, ProtocolType.Udp);
                rtp.Bind(new IPEndPoint(local, 0));
                int port = ((IPEndPoint)rtp.LocalEndPoint).Port;
                if (port % 2 == 0 && port < 65535)
                {
                    var rtcp = new Socket(local.AddressFamily, SocketType.Dgram, ProtocolType.Udp);
                    try
                    {
                        rtcp.Bind(new IPEndPoint(local, port + 1));
                        rtp.ReceiveBufferSize = 1 << 20;
                        t.Rtp = rtp;
                        // This stub binds the RTCP socket only to hold the port pair. Nothing
                        // reads from it and no receiver reports are sent, unlike live555, which
                        // sends them periodically.
                        t.Rtcp = rtcp;
                        return;
                    }
                    catch (SocketException)
                    {
                        rtcp.Close();
                    }
                }
                rtp.Close();
            }
        }
    }
}
