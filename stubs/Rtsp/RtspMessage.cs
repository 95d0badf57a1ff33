// Part of the live555 stand-in (stubs/Rtsp): RTSP requests and responses, and the reader that
// takes them, or RTP/RTCP packets interleaved with them ('$' channel length), off a TCP stream.
using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace Rtsp
{
    /// <summary>
    /// RtspMessage holds a start line, an ordered header list and a body. ToBytes writes them as
    /// CRLF text and adds Content-Length only for a non-empty body, while RtspReader.Read removes
    /// that header once it has taken the body, so a message that is read and written again carries
    /// the header once. RtspReader keeps one buffer holding unread bytes from _start to _end; Fill
    /// slides them to the front and tops up from the stream, throwing at end of stream. Read
    /// returns a null message for '$' framing (channel byte, two-byte big-endian length, payload)
    /// and skips blank lines before a start line.
    /// </summary>
    public class RtspMessage
    {
        public string StartLine;
        public List<KeyValuePair<string, string>> Headers = new List<KeyValuePair<string, string>>();
        public byte[] Body = new byte[0];

        public RtspMessage(string startLine)
        {
            StartLine = startLine;
        }

        /// <summary>First value of a header, or null.</summary>
        public string this[string name]
        {
            get
            {
                foreach (var h in Headers)
                    if (string.Equals(h.Key, name, StringComparison.OrdinalIgnoreCase))
                        return h.Value;
                return null;
            }
            set { Headers.Add(new KeyValuePair<string, string>(name, value)); }
        }

        /// <summary>Request method, or for a response the status code as text.</summary>
        public string Method { get { return StartLine.Split(' ')[0]; } }
        public string Uri { get { return StartLine.Split(' ')[1]; } }
        public int StatusCode { get { return int.Parse(StartLine.Split(' ')[1]); } }
        public string Reason { get { string[] p = StartLine.Split(new[] { ' ' }, 3); return p.Length > 2 ? p[2] : ""; } }
        public string BodyText { get { return Encoding.ASCII.GetString(Body); } }

        public byte[] ToBytes()
        {
            var sb = new StringBuilder(StartLine).Append("\r\n");
            foreach (var h in Headers)
                sb.Append(h.Key).Append(": ").Append(h.Value).Append("\r\n");
            if (Body.Length > 0)
                sb.Append("Content-Length: ").Append(Body.Length).Append("\r\n");
            sb.Append("\r\n");
            byte[] head = Encoding.ASCII.GetBytes(sb.ToString());
            byte[] all = new byte[head.Length + Body.Length];
            Buffer.BlockCopy(head, 0, all, 0, head.Length);
            Buffer.BlockCopy(Body, 0, all, head.Length, Body.Length);
            return all;
        }

        /// <summary>Value of a parameter in a header such as Transport or WWW-Authenticate (a=b;c="d").</summary>
        public static string Param(string header, string name)
        {
            if (header == null)
                return null;
            foreach (string part in header.Split(';', ','))
            {
                string p = part.Trim();
                int sp = p.IndexOf(' ');
                if (sp > 0 && p.IndexOf('=') > sp)
                    p = p.Substring(sp + 1).Trim();
                int eq = p.IndexOf('=');
                string key = eq < 0 ? p : p.Substring(0, eq).Trim();
                if (string.Equals(key, name, StringComparison.OrdinalIgnoreCase))
                    return eq < 0 ? "" : p.Substring(eq + 1).Trim().Trim('"');
            }
            return null;
        }

        private static string Md5Hex(string s)
        {
            using (var md5 = MD5.Create())
            {
                var sb = new StringBuilder();
                foreach (byte b in md5.ComputeHash(Encoding.ASCII.GetBytes(s)))
                    sb.Append(b.ToString("x2"));
                return sb.ToString();
            }
        }

        /// <summary>RFC 2617 digest response without qop, as RTSP cameras use it.</summary>
        public static string DigestResponse(string user, string realm, string password, string method, string uri, string nonce)
        {
            return Md5Hex(Md5Hex(user + ":" + realm + ":" + password) + ":" + nonce + ":" + Md5Hex(method + ":" + uri));
        }
    }

    /// <summary>Reads RTSP messages and interleaved packets from one stream.</summary>
    public class RtspReader
    {
        private readonly Stream _stream;
        private readonly byte[] _buf = new byte[65536 + 4];
        private int _start, _end;

        public RtspReader(Stream stream)
        {
            _stream = stream;
        }

        public bool HasBuffered { get { return _end > _start; } }

        private void Fill(int need)
        {
            if (_end - _start >= need)
                return;
            if (_start > 0)
            {
                Buffer.BlockCopy(_buf, _start, _buf, 0, _end - _start);
                _end -= _start;
                _start = 0;
            }
            while (_end < need)
            {
                int n = _stream.Read(_buf, _end, _buf.Length - _end);
                if (n <= 0)
                    throw new EndOfStreamException("RTSP connection closed");
                _end += n;
            }
        }

        /// <summary>
        /// Returns the next message; an interleaved packet comes back as null with its channel and
        /// payload set.
        /// </summary>
        public RtspMessage Read(out int channel, out byte[] packet)
        {
            channel = -1;
            packet = null;
            Fill(1);
            if (_buf[_start] == (byte)'$')
            {
                Fill(4);
                channel = _buf[_start + 1];
                int len = (_buf[_start + 2] << 8) | _buf[_start + 3];
                Fill(4 + len);
                packet = new byte[len];
                Buffer.BlockCopy(_buf, _start + 4, packet, 0, len);
                _start += 4 + len;
                return null;
            }
            string line;
            while ((line = ReadLine()).Length == 0) { }
            var msg = new RtspMessage(line);
            while ((line = ReadLine()).Length > 0)
            {
                int c = line.IndexOf(':');
                if (c > 0)
                    msg.Headers.Add(new KeyValuePair<string, string>(line.Substring(0, c).Trim(), line.Substring(c + 1).Trim()));
            }
            string cl = msg["Content-Length"];
            if (cl != null)
            {
                int len = int.Parse(cl);
                Fill(len);
                msg.Body = new byte[len];
                Buffer.BlockCopy(_buf, _start, msg.Body, 0, len);
                _start += len;
                msg.Headers.RemoveAll(h => string.Equals(h.Key, "Content-Length", StringComparison.OrdinalIgnoreCase));
            }
            return msg;
        }

        private string ReadLine()
        {
            var sb = new StringBuilder();
            while (true)
            {
                Fill(1);
                char c = (char)_buf[_start++];
                if (c == '\n')
                    return sb.ToString().TrimEnd('\r');
                if (sb.Length > 8192)
                    throw new InvalidDataException("RTSP line too long");
                sb.Append(c);
            }
        }
    }
}
