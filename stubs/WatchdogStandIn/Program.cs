// Watchdog stand-in: plays the part of the NVR's USB watchdog board (watchdog timer, LCD, LEDs,
// relay, buzzers, reboot and power-off) on a serial port made by socat as a pseudo-terminal,
// for CTxUsbWatchDog. It answers as the board does, prints what it was asked and changes nothing.
//
//   mono WatchdogStandIn.exe [--port /tmp/ttyWatchdog]
// then give CTxUsbWatchDog.InitUsbWatchDog that port; Enter or end of input stops it.
using System;

namespace WatchdogStandIn
{
    public static class Program
    {
        public static void Main(string[] args)
        {
            string port = args.Length == 2 && args[0] == "--port" ? args[1] : "/tmp/ttyWatchdog";
            using (var board = new WatchdogBoard(port, Console.Out))
            {
                Console.WriteLine("watchdog board on {0}", port);
                Console.ReadLine();
            }
        }
    }
}
