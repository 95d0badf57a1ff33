// Part of the camera stand-in: the camera's own TCP protocol, as 016's Camera/CTxTcp speaks it and
// CTxTcpParser reads the camera's answers. Messages are cut into 192-byte packets: "TLXP", 0,
// message code, stream id, packet number and last packet number (2 bytes each, most significant
// first), the XOR of bytes 12..191, then 180 data bytes; in the first packet byte 12 is 0, bytes
// 13..16 hold the message length from byte 12 on, and the message's own fields start at byte 17.
// Numbers are big-endian. It answers the MAC, firmware, version and login requests, the setting
// queries that follow a login (settings, name, other channel, frame rate, resolution, record
// settings), then sends a video header and the clip's pictures as video frames on stream 0, looping.
// With an audio file (G.711, .ulaw or .alaw, decoded by 015's CPCMU/CPCMA) it also sends audio
// frames as the camera does: ADPCM (012's clsAdpcm), 4000 samples and the coder's state a frame,
// every 0.5 s. With events every N seconds it sends, at each start of N, a motion alarm with one
// rectangle (the picture's middle quarter), a sensor alarm and a card read, turns both alarms off
// N/2 seconds later, and sends the motion blocks (16x16 blocks of 40x30 on a 640x480 grid, level
// 100 where the rectangle is while the motion alarm is on) before each key frame.
// A wrong user name or password gets a refused login and the connection is closed. With a
// certificate it speaks all of this over TLS (TLS 1.2, no client certificate asked for).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using libAudioCodec;

namespace CameraStandIn
{
    public class TxCameraServer : LoopbackServer
    {
        private const int PACK_LEN = 192;
        // Message codes (CTxTcp.PDDesc).
        private const byte LoginRequest = 0x00, LoginResponse = 0x01, VideoHeader = 0x10, VideoFrame = 0x11,
            GetResolution = 40, ResponseResolution = 41, OtherChannel = 0x38, GetFrameRate = 70, ResponseFrameRate = 71,
            GetCameraName = 0x4C, ResponseCameraName = 0x4D, GetFirmwareVersion = 0x50, ResponseFirmwareVer = 0x51,
            VersionInfo = 0xBC, GetMac = 0xD9, ResponseMac = 0xDA, CMSSetting = 0xDB, RecordSetting = 0xDC,
            AudioFrame = 0x13, CardReaderInfo = 0x1E, MicroBlocks = 0x54, NotifyAlarm = 0xD1;
        private const byte TypeVideoServer = 0x12;
        private static readonly byte[] Mac = { 0x02, 0x00, 0x00, 0x00, 0x00, 0x01 };

        private readonly string _user, _password;
        private readonly Clip _clip;
        private readonly int _fps, _width, _height, _events;
        private readonly List<byte[]> _audio = new List<byte[]>();
        private readonly X509Certificate _certificate;
        private int _streaming;

        /// <summary>audioFile (raw G.711, .ulaw or .alaw) may be null; events 0 sends none; certificate null is plain TCP.</summary>
        public TxCameraServer(int port, string user, string password, Clip clip, int fps, int width, int height, string audioFile = null, int events = 0, X509Certificate certificate = null)
            : base(port)
        {
            _certificate = certificate;
            _user = user;
            _password = password;
            _clip = clip;
            _fps = fps;
            _width = width;
            _height = height;
            _events = events;
            if (audioFile != null)
            {
                byte[] g711 = File.ReadAllBytes(audioFile);
                byte[] pcm = audioFile.EndsWith(".alaw", StringComparison.OrdinalIgnoreCase) ? CPCMA.decode(g711) : CPCMU.decode(g711);
                var adpcm = new CAdpcm.clsAdpcm(16);
                for (int at = 0; at == 0 || at + 8000 <= pcm.Length; at += 8000)
                {
                    byte[] frame = new byte[8000], code = null;
                    for (int i = 0; i < 8000; i++)
                        frame[i] = pcm[(at + i) % pcm.Length];
                    ushort sample = 0;
                    byte index = 0;
                    adpcm.Encode(frame, ref code, ref sample, ref index);
                    _audio.Add(code.Concat(new[] { (byte)(sample >> 8), (byte)sample, index }).ToArray());
                }
            }
        }

        /// <summary>Logged-in connections sending video now.</summary>
        public int Streaming { get { return _streaming; } }

        protected override void Serve(TcpClient c)
        {
            Stream s = c.GetStream();
            bool loggedIn = false;
            try
            {
                if (_certificate != null)
                {
                    var tls = new SslStream(s, false);
                    tls.AuthenticateAsServer(_certificate, false, SslProtocols.Tls12, false);
                    s = tls;
                }
                byte[] p = new byte[PACK_LEN];
                while (ReadPacket(s, p))
                {
                    byte code = p[5], strm = p[6];
                    switch (code)
                    {
                        case GetMac:
                            Send(s, ResponseMac, 0, w => { w.Write(Mac, 0, 6); w.WriteByte(TypeVideoServer); });
                            break;
                        case GetFirmwareVersion:
                            Send(s, ResponseFirmwareVer, 0, w => WriteString(w, "1.0.0-standin"));
                            break;
                        case VersionInfo:
                            Send(s, VersionInfo, 0, w => { w.WriteByte(1); WriteInt(w, 0); });
                            break;
                        case LoginRequest:
                            int n = p[17];
                            string user = Encoding.ASCII.GetString(p, 18, n);
                            string password = Encoding.ASCII.GetString(p, 19 + n, p[18 + n]);
                            bool ok = user == _user && password == _password;
                            Send(s, LoginResponse, 0, w => w.WriteByte((byte)(ok ? 0 : 1)));
                            if (!ok)
                                return;
                            if (!loggedIn)
                                new Thread(() => Stream(s, c)) { IsBackground = true }.Start();
                            loggedIn = true;
                            break;
                        case CMSSetting:
                            // All settings, none of them set.
                            Send(s, CMSSetting, strm, w => { w.WriteByte(2); w.WriteByte(0xFF); w.WriteByte(0); });
                            break;
                        case GetCameraName:
                            Send(s, ResponseCameraName, strm, w => WriteString(w, "Camera stand-in"));
                            break;
                        case OtherChannel:
                            Send(s, OtherChannel, strm, w =>
                            {
                                w.WriteByte(1);
                                w.WriteByte(1);
                                WriteInt(w, _width);
                                WriteInt(w, _height);
                                WriteInt(w, 512 * 1024);
                                WriteInt(w, 2 * _fps);
                                w.WriteByte(0);
                            });
                            break;
                        case GetFrameRate:
                            Send(s, ResponseFrameRate, strm, w => WriteShort(w, _fps));
                            break;
                        case GetResolution:
                            Send(s, ResponseResolution, strm, w => { WriteInt(w, _width); WriteInt(w, _height); WriteShort(w, 24); });
                            break;
                        case RecordSetting:
                            Send(s, RecordSetting, strm, w => { w.WriteByte(2); w.WriteByte((byte)_fps); w.WriteByte(0); });
                            break;
                    }
                }
            }
            catch (IOException) { }
            catch (AuthenticationException) { }
            catch (ObjectDisposedException) { }
            finally
            {
                c.Close();
            }
        }

        /// <summary>The video header, then one picture a frame period on stream 0 until the connection drops.</summary>
        private void Stream(Stream s, TcpClient c)
        {
            Interlocked.Increment(ref _streaming);
            try
            {
                Send(s, VideoHeader, 0, w =>
                {
                    WriteInt(w, 0x73646976);                                       // 'vids'
                    WriteInt(w, _clip.Codec == "H265" ? 0x43564548 : 0x34363248);  // 'HEVC' or 'H264'
                    WriteShort(w, 0);
                    WriteShort(w, _fps);
                    WriteInt(w, 0);
                    WriteInt(w, 0);
                    WriteInt(w, 0);
                    WriteInt(w, _width);
                    WriteInt(w, _height);
                    w.WriteByte(0);
                    WriteShort(w, 24);
                    WriteInt(w, 0);
                    WriteInt(w, _width * _height * 3);
                });
                var clock = System.Diagnostics.Stopwatch.StartNew();
                bool alarm = false;
                for (int i = 0, audio = 0; c.Connected; i = (i + 1) % _clip.Pictures.Count)
                {
                    for (; _audio.Count > 0 && clock.ElapsedMilliseconds >= audio * 500L; audio++)
                    {
                        byte[] frame = _audio[audio % _audio.Count];
                        Send(s, AudioFrame, 0, w => { WriteInt(w, 0); WriteShort(w, frame.Length); w.Write(frame, 0, frame.Length); });
                    }
                    if (_events > 0 && alarm != clock.ElapsedMilliseconds % (_events * 1000L) < _events * 500L)
                        SendEvents(s, alarm = !alarm);
                    MemoryStream pic = new MemoryStream();
                    bool key = false;
                    foreach (byte[] nal in _clip.Pictures[i])
                    {
                        int type = _clip.Codec == "H264" ? nal[0] & 0x1f : (nal[0] >> 1) & 0x3f;
                        key |= _clip.Codec == "H264" ? type == 5 : type >= 16 && type <= 23;
                        pic.Write(new byte[] { 0, 0, 0, 1 }, 0, 4);
                        pic.Write(nal, 0, nal.Length);
                    }
                    if (key && _events > 0)
                        Send(s, MicroBlocks, 0, w =>
                        {
                            w.WriteByte(2);
                            w.WriteByte(0);
                            WriteInt(w, 640);
                            WriteInt(w, 480);
                            w.WriteByte(40);
                            w.WriteByte(30);
                            WriteInt(w, 256);
                            for (int b = 0; b < 256; b++)
                                w.WriteByte((byte)(alarm && b / 16 >= 4 && b / 16 < 8 && b % 16 >= 4 && b % 16 < 8 ? 100 : 0));
                        });
                    // Four bytes the NVR skips, the key-frame flag (0 for a key frame), the length.
                    Send(s, VideoFrame, 0, w =>
                    {
                        WriteInt(w, 0);
                        w.WriteByte((byte)(key ? 0 : 1));
                        WriteInt(w, (int)pic.Length);
                        pic.WriteTo(w);
                    });
                    Thread.Sleep(1000 / _fps);
                }
            }
            catch (IOException) { }
            catch (ObjectDisposedException) { }
            finally
            {
                Interlocked.Decrement(ref _streaming);
            }
        }

        /// <summary>
        /// The motion alarm (its rectangle, or none for off) and the sensor alarm on channel 0; when
        /// on, a card read too (user "Ann", card "0001", reader 1, in, now in UTC).
        /// </summary>
        private void SendEvents(Stream s, bool on)
        {
            Send(s, NotifyAlarm, 0, w =>
            {
                w.Write(new byte[] { 1, 2, 0 }, 0, 3);
                foreach (int v in new[] { _width / 4, _height / 4, _width / 2, _height / 2 })
                    WriteShort(w, on ? v : 0);
                w.Write(new byte[24], 0, 24);
            });
            Send(s, NotifyAlarm, 0, w => w.Write(new byte[] { 1, 1, 0, (byte)(on ? 1 : 0) }, 0, 4));
            if (!on)
                return;
            DateTime now = DateTime.UtcNow;
            Send(s, CardReaderInfo, 0, w =>
            {
                w.WriteByte(2);
                w.WriteByte(0);
                WriteString(w, "Ann");
                WriteString(w, "0001");
                WriteShort(w, 1);
                w.WriteByte(1);
                w.Write(new[] { (byte)(now.Year - 2000), (byte)now.Month, (byte)now.Day, (byte)now.Hour, (byte)now.Minute, (byte)now.Second }, 0, 6);
            });
        }

        /// <summary>The NVR sends whole packets, and every request fits in one.</summary>
        private static bool ReadPacket(Stream s, byte[] p)
        {
            for (int got = 0, r; got < PACK_LEN; got += r)
                if ((r = s.Read(p, got, PACK_LEN - got)) <= 0)
                    return false;
            return true;
        }

        /// <summary>One message as packets, written in one piece so that the answers and the video do not interleave.</summary>
        private static void Send(Stream s, byte code, byte strm, Action<MemoryStream> fields)
        {
            MemoryStream m = new MemoryStream();
            m.SetLength(17);
            m.Position = 17;
            fields(m);
            byte[] msg = m.ToArray();
            int len = msg.Length - 12;
            msg[13] = (byte)(len >> 24); msg[14] = (byte)(len >> 16); msg[15] = (byte)(len >> 8); msg[16] = (byte)len;
            int last = (len - 1) / 180;
            byte[] buf = new byte[(last + 1) * PACK_LEN];
            for (int i = 0; i <= last; i++)
            {
                int p = i * PACK_LEN;
                buf[p] = (byte)'T'; buf[p + 1] = (byte)'L'; buf[p + 2] = (byte)'X'; buf[p + 3] = (byte)'P';
                buf[p + 5] = code;
                buf[p + 6] = strm;
                buf[p + 7] = (byte)(i >> 8); buf[p + 8] = (byte)i;
                buf[p + 9] = (byte)(last >> 8); buf[p + 10] = (byte)last;
                Buffer.BlockCopy(msg, 12 + i * 180, buf, p + 12, Math.Min(180, len - i * 180));
                byte sum = 0;
                for (int k = p + 12; k < p + PACK_LEN; k++)
                    sum ^= buf[k];
                buf[p + 11] = sum;
            }
            lock (s)
                s.Write(buf, 0, buf.Length);
        }

        private static void WriteInt(MemoryStream w, int v)
        {
            w.WriteByte((byte)(v >> 24)); w.WriteByte((byte)(v >> 16)); w.WriteByte((byte)(v >> 8)); w.WriteByte((byte)v);
        }

        private static void WriteShort(MemoryStream w, int v)
        {
            w.WriteByte((byte)(v >> 8)); w.WriteByte((byte)v);
        }

        /// <summary>A one-byte length, then the text.</summary>
        private static void WriteString(MemoryStream w, string v)
        {
            byte[] b = Encoding.UTF8.GetBytes(v);
            w.WriteByte((byte)b.Length);
            w.Write(b, 0, b.Length);
        }
    }
}
