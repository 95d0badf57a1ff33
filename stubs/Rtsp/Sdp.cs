// Part of the live555 stand-in (stubs/Rtsp): one media stream ("m=" section) of a DESCRIBE answer.
using System;
using System.Collections.Generic;

namespace Rtsp
{
    public class SdpMedia
    {
        public string Medium = "";            // video, audio
        public string Codec = "";             // H264, H265, PCMU, PCMA
        public uint ClockRate;
        public string Control = "";
        public uint Fps, Width, Height;
        public Dictionary<string, string> Fmtp = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        public string FmtpValue(string name)
        {
            string v;
            return Fmtp.TryGetValue(name, out v) ? v : null;
        }

        /// <summary>Splits an SDP into its media sections; static payload types 0 and 8 need no rtpmap.</summary>
        public static List<SdpMedia> Parse(string sdp)
        {
            var list = new List<SdpMedia>();
            SdpMedia m = null;
            foreach (string raw in sdp.Split('\n'))
            {
                string line = raw.TrimEnd('\r');
                if (line.StartsWith("m="))
                {
                    string[] f = line.Substring(2).Split(' ');
                    m = new SdpMedia { Medium = f[0] };
                    // Only static payload types 0 (PCMU) and 8 (PCMA) get a codec and clock rate
                    // here, and only when one of them is the first format on the m= line; live555
                    // also fills in names for other static payload types without an rtpmap.
                    if (f.Length > 3 && (f[3] == "0" || f[3] == "8"))
                    {
                        m.Codec = f[3] == "0" ? "PCMU" : "PCMA";
                        m.ClockRate = 8000;
                    }
                    list.Add(m);
                }
                else if (m != null && line.StartsWith("a="))
                {
                    string a = line.Substring(2);
                    int colon = a.IndexOf(':');
                    string name = colon < 0 ? a : a.Substring(0, colon);
                    string value = colon < 0 ? "" : a.Substring(colon + 1);
                    int sp = value.IndexOf(' ');
                    string rest = sp < 0 ? "" : value.Substring(sp + 1);
                    switch (name)
                    {
                        case "rtpmap":
                            string[] enc = rest.Split('/');
                            m.Codec = enc[0].ToUpperInvariant();
                            if (enc.Length > 1)
                                m.ClockRate = uint.Parse(enc[1]);
                            break;
                        case "fmtp":
                            foreach (string p in rest.Split(';'))
                            {
                                int eq = p.IndexOf('=');
                                if (eq > 0)
                                    m.Fmtp[p.Substring(0, eq).Trim()] = p.Substring(eq + 1).Trim();
                            }
                            break;
                        case "control":
                            m.Control = value;
                            break;
                        case "framerate":
                            m.Fps = (uint)double.Parse(value, System.Globalization.CultureInfo.InvariantCulture);
                            break;
                        case "x-dimensions":
                            string[] d = value.Split(',');
                            m.Width = uint.Parse(d[0]);
                            m.Height = uint.Parse(d[1]);
                            break;
                    }
                }
            }
            return list;
        }
    }
}
