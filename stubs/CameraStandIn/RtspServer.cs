// Part of the camera stand-in: the camera's RTSP server. Answers OPTIONS, DESCRIBE, SETUP, PLAY,
// GET_PARAMETER and TEARDOWN; asks every request for the user name and password (Digest or Basic);
// sends the clip as RTP over the RTSP connection (interleaved) or over UDP, as SETUP asks, looping it.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Rtsp;

namespace CameraStandIn
{
    public class RtspServer : LoopbackServer
    {
        private readonly string _user, _password, _auth;
        private readonly Clip _clip;
        private readonly byte[] _audio;
        private readonly string _audioCodec;
        private readonly int _fps;
        private int _playing;

        /// <summary>auth is "digest" or "basic"; audio (raw G.711, .ulaw or .alaw) may be null.</summary>
        public RtspServer(int port, string user, string password, string auth, Clip clip, int fps, string audioFile)
            : base(port)
        {
            _user = user;
            _password = password;
            _auth = auth;
            _clip = clip;
            _fps = fps;
            if (audioFile != null)
            {
                _audio = File.ReadAllBytes(audioFile);
                _audioCodec = audioFile.EndsWith(".alaw", StringComparison.OrdinalIgnoreCase) ? "PCMA" : "PCMU";
            }
        }

        /// <summary>Sessions sending media now.</summary>
        public int Playing { get { return _playing; } }

        private class Track
        {
            public int Channel = -1;
            public IPEndPoint Udp;
        }

        protected override void Serve(TcpClient client)
        {
            NetworkStream stream = client.GetStream();
            var reader = new RtspReader(stream);
            var tracks = new Track[_audio == null ? 1 : 2];
            string nonce = Guid.NewGuid().ToString("N"), session = null;
            var stop = new ManualResetEvent(false);
            Socket udp = null;
            var peer = (IPEndPoint)client.Client.RemoteEndPoint;
            Console.WriteLine("{0} connected", peer);
            try
            {
                while (true)
                {
                    int ch;
                    byte[] packet;
                    RtspMessage req = reader.Read(out ch, out packet);
                    if (req == null)
                        continue;
                    Console.WriteLine("{0} {1}", req.Method, req.Uri);
                    // GET_PARAMETER gets the same answer as OPTIONS, a Public list and no body, so
                    // any parameter names sent in its body are ignored, whereas an RTSP server
                    // returns the values asked for.
                    var res = new RtspMessage("RTSP/1.0 200 OK");
                    res["CSeq"] = req["CSeq"];
                    if (!Authorized(req, nonce))
                    {
                        res.StartLine = "RTSP/1.0 401 Unauthorized";
                        res["WWW-Authenticate"] = _auth == "basic" ? "Basic realm=\"camera\"" : "Digest realm=\"camera\", nonce=\"" + nonce + "\"";
                    }
                    else if (req.Method == "OPTIONS" || req.Method == "GET_PARAMETER")
                        res["Public"] = "OPTIONS, DESCRIBE, SETUP, PLAY, GET_PARAMETER, TEARDOWN";
                    else if (req.Method == "DESCRIBE")
                    {
                        res["Content-Base"] = req.Uri.TrimEnd('/') + "/";
                        res["Content-Type"] = "application/sdp";
                        res.Body = Encoding.ASCII.GetBytes(Sdp());
                    }
                    else if (req.Method == "SETUP")
                    {
                        int index = req.Uri.EndsWith("track2") ? 1 : 0;
                        string transport = req["Transport"];
                        string interleaved = RtspMessage.Param(transport, "interleaved");
                        string clientPort = RtspMessage.Param(transport, "client_port");
                        var t = new Track();
                        if (interleaved != null)
                            t.Channel = int.Parse(interleaved.Split('-')[0]);
                        else if (clientPort != null)
                        {
                            t.Udp = new IPEndPoint(peer.Address, int.Parse(clientPort.Split('-')[0]));
                            udp = udp ?? new Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp);
                        }
                        if (index >= tracks.Length || (t.Channel < 0 && t.Udp == null))
                            res.StartLine = "RTSP/1.0 461 Unsupported Transport";
                        else
                        {
                            tracks[index] = t;
                            session = session ?? new Random().Next(100000, 999999).ToString();
                            // The client's Transport line is echoed back unchanged, so the answer
                            // names no server_port or ssrc, even for UDP.
                            res["Transport"] = transport;
                            res["Session"] = session + ";timeout=60";
                        }
                    }
                    else if (req.Method == "PLAY" && session != null && req["Session"] == session)
                    {
                        res["Range"] = "npt=0.000-";
                        // In this stub TEARDOWN only sets stop, which ends the sending threads;
                        // the session id stays valid and the connection stays open, so a later
                        // PLAY starts again, whereas in RTSP TEARDOWN ends the session.
                        stop.Reset();
                        if (tracks[0] != null)
                            Stream(stream, udp, tracks[0], stop, VideoPackets());
                        if (tracks.Length > 1 && tracks[1] != null)
                            Stream(stream, udp, tracks[1], stop, AudioPackets());
                    }
                    else if (req.Method == "PLAY")
                        res.StartLine = "RTSP/1.0 454 Session Not Found";
                    else if (req.Method == "TEARDOWN")
                        stop.Set();
                    else
                        res.StartLine = "RTSP/1.0 405 Method Not Allowed";
                    Write(stream, res.ToBytes());
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine("{0}: {1}", peer, ex.Message);
            }
            finally
            {
                stop.Set();
                client.Close();
                if (udp != null)
                    udp.Close();
            }
        }

        private bool Authorized(RtspMessage req, string nonce)
        {
            string a = req["Authorization"];
            if (a == null)
                return false;
            if (_auth == "basic")
                return a == "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(_user + ":" + _password));
            return a.StartsWith("Digest ") && RtspMessage.Param(a, "username") == _user && RtspMessage.Param(a, "nonce") == nonce
                && RtspMessage.Param(a, "response") == RtspMessage.DigestResponse(_user, "camera", _password, req.Method, RtspMessage.Param(a, "uri"), nonce);
        }

        private string Sdp()
        {
            var sb = new StringBuilder("v=0\r\no=- 0 0 IN IP4 127.0.0.1\r\ns=Camera stand-in\r\nt=0 0\r\n");
            sb.Append("m=video 0 RTP/AVP 96\r\n");
            if (_clip.Codec == "H264")
                sb.AppendFormat("a=rtpmap:96 H264/90000\r\na=fmtp:96 packetization-mode=1;profile-level-id={0:X2}{1:X2}{2:X2};sprop-parameter-sets={3},{4}\r\n",
                    _clip.Sps[1], _clip.Sps[2], _clip.Sps[3], Convert.ToBase64String(_clip.Sps), Convert.ToBase64String(_clip.Pps));
            else
                sb.AppendFormat("a=rtpmap:96 H265/90000\r\na=fmtp:96 sprop-vps={0};sprop-sps={1};sprop-pps={2}\r\n",
                    Convert.ToBase64String(_clip.Vps), Convert.ToBase64String(_clip.Sps), Convert.ToBase64String(_clip.Pps));
            sb.AppendFormat("a=framerate:{0}\r\na=control:track1\r\n", _fps);
            if (_audio != null)
                sb.AppendFormat("m=audio 0 RTP/AVP {0}\r\na=rtpmap:{0} {1}/8000\r\na=control:track2\r\n", _audioCodec == "PCMU" ? 0 : 8, _audioCodec);
            return sb.ToString();
        }

        /// <summary>RTP packets of the clip, one picture after another, looping: (due time ms, packet).</summary>
        private IEnumerable<KeyValuePair<long, byte[]>> VideoPackets()
        {
            var rtp = new RtpWriter(96);
            for (long n = 0; ; n++)
            {
                List<byte[]> picture = _clip.Pictures[(int)(n % _clip.Pictures.Count)];
                uint ts = (uint)(n * 90000 / _fps);
                for (int i = 0; i < picture.Count; i++)
                    foreach (byte[] p in Packetize(rtp, picture[i], ts, i == picture.Count - 1))
                        yield return new KeyValuePair<long, byte[]>(n * 1000 / _fps, p);
            }
        }

        /// <summary>A NAL unit as one packet, or as fragmentation units (FU-A, H.265 FU) when large.</summary>
        private IEnumerable<byte[]> Packetize(RtpWriter rtp, byte[] nal, uint ts, bool last)
        {
            const int max = 1400;
            if (nal.Length <= max)
            {
                yield return rtp.Packet(ts, last, nal, 0, nal.Length);
                yield break;
            }
            bool h264 = _clip.Codec == "H264";
            int head = h264 ? 1 : 2;
            byte[] fu = h264 ? new byte[] { (byte)((nal[0] & 0xe0) | 28), 0 } : new byte[] { (byte)((nal[0] & 0x81) | (49 << 1)), nal[1], 0 };
            int type = h264 ? nal[0] & 0x1f : (nal[0] >> 1) & 0x3f;
            for (int off = head; off < nal.Length; off += max)
            {
                int len = Math.Min(max, nal.Length - off);
                bool end = off + len == nal.Length;
                fu[fu.Length - 1] = (byte)((off == head ? 0x80 : 0) | (end ? 0x40 : 0) | type);
                byte[] payload = new byte[fu.Length + len];
                Buffer.BlockCopy(fu, 0, payload, 0, fu.Length);
                Buffer.BlockCopy(nal, off, payload, fu.Length, len);
                yield return rtp.Packet(ts, last && end, payload, 0, payload.Length);
            }
        }

        /// <summary>The G.711 file in 20 ms packets, looping.</summary>
        private IEnumerable<KeyValuePair<long, byte[]>> AudioPackets()
        {
            var rtp = new RtpWriter(_audioCodec == "PCMU" ? 0 : 8);
            for (long n = 0; ; n++)
            {
                int off = (int)(n * 160 % _audio.Length);
                yield return new KeyValuePair<long, byte[]>(n * 20, rtp.Packet((uint)(n * 160), false, _audio, off, Math.Min(160, _audio.Length - off)));
            }
        }

        /// <summary>Sends packets at their due times until stop is set or sending fails.</summary>
        private void Stream(NetworkStream stream, Socket udp, Track track, ManualResetEvent stop, IEnumerable<KeyValuePair<long, byte[]>> packets)
        {
            new Thread(() =>
            {
                Interlocked.Increment(ref _playing);
                try
                {
                    var clock = System.Diagnostics.Stopwatch.StartNew();
                    foreach (var p in packets)
                    {
                        long wait = p.Key - clock.ElapsedMilliseconds;
                        if (stop.WaitOne(wait > 0 ? (int)wait : 0))
                            break;
                        if (track.Udp != null)
                            udp.SendTo(p.Value, track.Udp);
                        else
                        {
                            byte[] frame = new byte[4 + p.Value.Length];
                            frame[0] = (byte)'$';
                            frame[1] = (byte)track.Channel;
                            frame[2] = (byte)(p.Value.Length >> 8);
                            frame[3] = (byte)p.Value.Length;
                            Buffer.BlockCopy(p.Value, 0, frame, 4, p.Value.Length);
                            Write(stream, frame);
                        }
                    }
                }
                catch (Exception) { }
                finally
                {
                    Interlocked.Decrement(ref _playing);
                }
            }) { IsBackground = true }.Start();
        }

        private static void Write(NetworkStream stream, byte[] data)
        {
            lock (stream)
                stream.Write(data, 0, data.Length);
        }

        private class RtpWriter
        {
            private readonly int _pt;
            private readonly uint _ssrc = (uint)new Random().Next();
            private ushort _seq;

            public RtpWriter(int payloadType)
            {
                _pt = payloadType;
            }

            public byte[] Packet(uint ts, bool marker, byte[] payload, int offset, int count)
            {
                byte[] p = new byte[12 + count];
                p[0] = 0x80;
                p[1] = (byte)((marker ? 0x80 : 0) | _pt);
                p[2] = (byte)(_seq >> 8);
                p[3] = (byte)_seq++;
                for (int i = 0; i < 4; i++)
                {
                    p[4 + i] = (byte)(ts >> (24 - 8 * i));
                    p[8 + i] = (byte)(_ssrc >> (24 - 8 * i));
                }
                Buffer.BlockCopy(payload, offset, p, 12, count);
                return p;
            }
        }
    }
}
