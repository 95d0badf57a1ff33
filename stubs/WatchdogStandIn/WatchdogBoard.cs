// The watchdog board's side of the serial line, written from CTxUsbWatchDog's commands: socat makes
// the pseudo-terminal (a link at the port's path) and passes its bytes through its standard input
// and output. A frame is '@', a body, one check digit (the XOR of the characters before it, low
// nibble, upper-case hex) and CRLF. The board answers @I with its mode and version, @T4 with the
// ODIN, @Z (reboot) with nothing and every other command with its status line @R (four LED bytes as
// set by @DA..@DD, status byte, alarm inputs, watchdog seconds). Nothing on this machine changes.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Threading;

namespace WatchdogStandIn
{
    public class WatchdogBoard : IDisposable
    {
        private const char Mode = 'U';      // the 16-disk board
        private const int Version = 9;

        private readonly Process _socat;
        private readonly TextWriter _report;
        private readonly Timer _clock;
        private readonly object _lock = new object();
        private readonly byte[] _leds = new byte[4];
        private byte _status;               // 0x2 relay, 0x8 buzzer type 0, 0x4 buzzer type 1
        private int _seconds = 30;
        private bool _enabled;
        private DateTime _deadline;
        private string _odin = "000000000000";

        /// <summary>The LCD's text by line number.</summary>
        public readonly Dictionary<int, string> Lcd = new Dictionary<int, string>();

        public WatchdogBoard(string port, TextWriter report)
        {
            _report = report;
            _socat = Process.Start(new ProcessStartInfo("socat", "PTY,link=" + port + ",raw,echo=0 STDIO")
            { UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true });
            for (int i = 0; i < 250 && !File.Exists(port); i++)
                Thread.Sleep(20);
            new Thread(Serve) { IsBackground = true }.Start();
            _clock = new Timer(Tick, null, 1000, 1000);
        }

        private void Serve()
        {
            Stream input = _socat.StandardOutput.BaseStream;
            var frame = new StringBuilder();
            int b;
            while ((b = input.ReadByte()) >= 0)
            {
                frame.Append((char)b);
                if (b == '\n' && frame.Length > 1 && frame[frame.Length - 2] == '\r')
                {
                    Answer(frame.ToString(0, frame.Length - 2));
                    frame.Clear();
                }
            }
        }

        private static char CheckDigit(string s)
        {
            int x = 0;
            foreach (char c in s)
                x ^= c;
            return "0123456789ABCDEF"[x & 0xF];
        }

        private void Answer(string frame)
        {
            if (frame.Length < 3 || frame[0] != '@' || frame[frame.Length - 1] != CheckDigit(frame.Substring(0, frame.Length - 1)))
            {
                _report.WriteLine("watchdog: bad frame {0}", frame);
                return;
            }
            string body = frame.Substring(1, frame.Length - 2), reply;
            lock (_lock)
            {
                try
                {
                    reply = Apply(body);
                }
                catch (Exception)
                {
                    reply = null;
                    _report.WriteLine("watchdog: bad command {0}", body);
                }
                if (reply == "R")
                    reply = string.Format("R{0:X2}{1:X2}{2:X2}{3:X2}{4:X2}0000{5:X2}", _leds[0], _leds[1], _leds[2], _leds[3], _status, _seconds);
            }
            if (reply == null)
                return;
            byte[] bytes = Encoding.ASCII.GetBytes("@" + reply + CheckDigit("@" + reply) + "\r\n");
            _socat.StandardInput.BaseStream.Write(bytes, 0, bytes.Length);
            _socat.StandardInput.BaseStream.Flush();
        }

        /// <summary>Carries out one command; returns the reply's body, "R" for the status line.</summary>
        private string Apply(string body)
        {
            switch (body[0])
            {
                case 'R':
                    return "R";
                case 'I':
                    return "I" + Mode + Version.ToString("X2");
                case 'T':
                    return "T" + _odin;
                case 'Y':
                    _odin = body.Substring(1);
                    _report.WriteLine("watchdog: ODIN {0}", _odin);
                    return "R";
                case 'Z':
                    _report.WriteLine("watchdog: reboot asked; the board would restart the computer");
                    return null;
                case 'W':
                    if (body[1] == 'R')
                    {
                        // WR00 stops the watchdog, WR01 starts it and is the handshake, WR02 powers off.
                        int op = Convert.ToInt32(body.Substring(2), 16);
                        if (op == 2)
                            _report.WriteLine("watchdog: power-off asked; the board would switch the computer off");
                        else if ((op == 1) != _enabled)
                            _report.WriteLine("watchdog: {0}", op == 1 ? "on, " + _seconds + " s" : "off");
                        _enabled = op == 1;
                        _deadline = DateTime.Now.AddSeconds(_seconds);
                        return "R";
                    }
                    _seconds = Convert.ToInt32(body.Substring(2), 16);
                    _deadline = DateTime.Now.AddSeconds(_seconds);
                    _report.WriteLine("watchdog: timer {0} s, power-on {1}", _seconds, body[1] == '1' ? "on" : "off");
                    return "R";
                case 'S':
                    if (body == "SC")
                        Lcd.Clear();
                    else
                        Lcd[Convert.ToInt32(body.Substring(1, 2), 16)] = body.Substring(3);
                    _report.WriteLine("watchdog: LCD {0}", body == "SC" ? "cleared" : "line " + body.Substring(1, 2) + ": " + body.Substring(3));
                    return "R";
                case 'D':
                    _leds[body[1] - 'A'] = Convert.ToByte(body.Substring(2), 16);
                    _report.WriteLine("watchdog: LEDs {0:X2}{1:X2}{2:X2}{3:X2}", _leds[3], _leds[2], _leds[1], _leds[0]);
                    return "R";
                case 'O':
                    _status = Convert.ToByte(body.Substring(1), 16);
                    _report.WriteLine("watchdog: relay {0}, buzzer {1}", (_status & 0x2) != 0 ? "on" : "off",
                        (_status & 0x8) != 0 ? "type 0" : (_status & 0x4) != 0 ? "type 1" : "off");
                    return "R";
                default:
                    _report.WriteLine("watchdog: unknown command {0}", body);
                    return null;
            }
        }

        private void Tick(object state)
        {
            lock (_lock)
            {
                if (_enabled && DateTime.Now > _deadline)
                {
                    _enabled = false;
                    _report.WriteLine("watchdog: no handshake for {0} s; the board would restart the computer", _seconds);
                }
            }
        }

        public void Dispose()
        {
            _clock.Dispose();
            _socat.StandardInput.Close();       // socat ends at the end of its input and removes the link
            if (!_socat.WaitForExit(2000))
                _socat.Kill();
            _socat.Dispose();
        }
    }
}
