// Example for 002/014_ONVIF, 010_libWave and 013_msclr: finds the ONVIF camera stand-in
// (stubs/OnvifPtzCamera, user admin/admin, profile Profile_1) with CDiscovery, moves it with PtzClient,
// plays and records a buffer with CWaveOut and CWaveIn, and draws a frame with D3DDraw.
using System;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using libWave;
using ONVIF;
using PTZInterface;
using RalvoTro.Multimedia.Drawing;

namespace InteropExample
{
    public static class Program
    {
        /// <summary>
        /// Returns 1 if no camera answers within 12 seconds, otherwise 0 after every step.
        /// </summary>
        public static int Main()
        {
            string found = null;
            using (var done = new ManualResetEventSlim())
            {
                // Keeps only the first URI reported; later reports just set the event again.
                CDiscovery.Instance.OnFindDevice += uri => { found = found ?? uri; done.Set(); };
                if (!done.Wait(12000))
                {
                    Console.WriteLine("No ONVIF camera answered (start stubs/OnvifPtzCamera first).");
                    return 1;
                }
            }
            Console.WriteLine("Found camera: " + found);
            IPTZControl ptz = new PtzClient("admin", "admin", found, "Profile_1");
            ptz.PanLeft(true, 50);
            Console.WriteLine("Pan left at 50");
            ptz.TiltUp(true, 50);
            Console.WriteLine("Tilt up at 50");
            // The false call ends the move, so the camera tilted for as long as the two prints
            // took.
            ptz.TiltUp(false, 50);
            Console.WriteLine("Stopped");

            using (var waveOut = new CWaveOut())
            using (var played = new ManualResetEventSlim())
            {
                // The wait below ends on the first BufferReleased or after 5 s, and a timeout is
                // not checked.
                waveOut.WaveOutEvent += (s, e) => { Console.WriteLine("CWaveOut: " + e.EventType + " " + e.Result); if (e.EventType == WaveEventArgs.WaveEventTypes.BufferReleased) played.Set(); };
                waveOut.Open(0, 8000, 16, 1, 1600, 2);
                // The buffer is all zeros, so playback is silent.
                waveOut.Write(new byte[1600]);
                played.Wait(5000);
                waveOut.Close();
            }
            using (var waveIn = new CWaveIn())
            using (var recorded = new ManualResetEventSlim())
            {
                // Only an event carrying data releases the wait.
                waveIn.WaveInEvent += (s, e) => { Console.WriteLine("CWaveIn: " + e.EventType + " " + e.Result + (e.Data == null ? "" : ", " + e.Data.Length + " bytes")); if (e.Data != null) recorded.Set(); };
                waveIn.Open(0, 8000, 16, 1, 1600, 2);
                recorded.Wait(5000);
                waveIn.Close();
            }

            const int width = 176, height = 144;
            // Planes for a 176×144 picture: Y of 25344 bytes, U and V of 6336 each (a quarter),
            // with their contents left uninitialised.
            IntPtr y = Marshal.AllocHGlobal(width * height), u = Marshal.AllocHGlobal(width * height / 4), v = Marshal.AllocHGlobal(width * height / 4);
            using (var form = new Form())
            using (var draw = new D3DDraw(form.Handle))
            {
                // Row strides are 176 for Y and 88 for U and V; the handle comes from a form that
                // is never shown.
                Console.WriteLine("D3DDraw: drew a frame, result " + draw.Draw(width, height, y, u, v, width, width / 2, width / 2, null, null));
            }
            // The planes are freed only after D3DDraw and the form are disposed.
            Marshal.FreeHGlobal(y);
            Marshal.FreeHGlobal(u);
            Marshal.FreeHGlobal(v);
            return 0;
        }
    }
}
