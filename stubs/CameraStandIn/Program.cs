// Camera stand-in: plays the part of an IP camera for the NVR, on 127.0.0.1 only. It serves RTSP
// (RtspServer) with a short clip (Clip) and asks for a user name and password. Further camera
// protocols go beside RtspServer as their own server class, started here from the same settings.
//
//   mono CameraStandIn.exe [--rtsp-port 8554] [--user admin] [--password admin] [--auth digest|basic]
//                          [--clip clip.h264|x.h265] [--fps 5] [--audio tone.ulaw|tone.alaw]
//                          [--tx-port 34100] [--size 176x144] [--events N] [--tls]
// --tx-port serves the camera's own protocol (TxCameraServer) with the same user, clip, fps and
// audio; --size is the clip's picture size that it reports; --events N (seconds, 0 for none) sends
// alarms, a card read and motion blocks there every N seconds; --tls speaks TLS there with the
// NVR's own welbeza.pfx (beside this program), for a camera whose ssl setting is on.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using System.Threading;

namespace CameraStandIn
{
    public static class Program
    {
        public static void Main(string[] args)
        {
            var o = new Dictionary<string, string>
            {
                { "rtsp-port", "8554" }, { "user", "admin" }, { "password", "admin" }, { "auth", "digest" },
                { "clip", "clip.h264" }, { "fps", "5" }, { "audio", null },
                { "tx-port", "34100" }, { "size", "176x144" }, { "events", "0" },
            };
            bool tls = args.Contains("--tls");
            args = args.Where(a => a != "--tls").ToArray();
            for (int i = 0; i + 1 < args.Length; i += 2)
            {
                string key = args[i].TrimStart('-');
                if (!o.ContainsKey(key))
                {
                    Console.Error.WriteLine("unknown setting " + args[i]);
                    Environment.Exit(2);
                }
                o[key] = args[i + 1];
            }
            o["clip"] = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, o["clip"]); // a relative name is beside the program
            var rtsp = new RtspServer(int.Parse(o["rtsp-port"]), o["user"], o["password"], o["auth"], new Clip(o["clip"]), int.Parse(o["fps"]), o["audio"]);
            rtsp.Start();
            Console.WriteLine("RTSP on rtsp://127.0.0.1:{0}/ (user {1})", rtsp.Port, o["user"]);
            string[] size = o["size"].Split('x');
            var tx = new TxCameraServer(int.Parse(o["tx-port"]), o["user"], o["password"], new Clip(o["clip"]), int.Parse(o["fps"]), int.Parse(size[0]), int.Parse(size[1]), o["audio"], int.Parse(o["events"]),
                tls ? new X509Certificate(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "welbeza.pfx"), "<PFX_PASSWORD>") : null);
            tx.Start();
            Console.WriteLine("Camera protocol on 127.0.0.1:{0}{1}", tx.Port, tls ? " (TLS)" : "");
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
