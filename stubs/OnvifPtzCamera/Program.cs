// ONVIF PTZ camera stand-in: plays the part of an ONVIF camera with pan and tilt, on 127.0.0.1 only.
// It answers WS-Discovery probes with its device service address and takes the PTZ requests
// ContinuousMove and Stop (OnvifCamera), keeping the pan/tilt motion it was told.
//
//   mono OnvifPtzCamera.exe [--http-port 8080] [--discovery-port 3702] [--user admin] [--password admin]
//                           [--profile Profile_1]
using System;
using System.Collections.Generic;
using System.Threading;

namespace OnvifPtzCamera
{
    public static class Program
    {
        public static void Main(string[] args)
        {
            var o = new Dictionary<string, string>
            {
                { "http-port", "8080" }, { "discovery-port", "3702" }, { "user", "admin" }, { "password", "admin" }, { "profile", "Profile_1" },
            };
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
            var camera = new OnvifCamera(int.Parse(o["http-port"]), int.Parse(o["discovery-port"]), o["user"], o["password"], o["profile"]);
            camera.MotionChanged += (pan, tilt) => Console.WriteLine("pan {0}, tilt {1}", pan, tilt);
            camera.Start();
            Console.WriteLine("ONVIF on {0} (profile {1}, user {2}), WS-Discovery on udp://127.0.0.1:{3}", camera.ServiceUri, o["profile"], o["user"], o["discovery-port"]);
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
