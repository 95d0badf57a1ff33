/*
 * Plays a rising beep sweep on a foreground thread until Stop is called or a time limit passes.
 * Start and Stop reach the thread only through _BuzzerThreadFlag and _IsBuzzer, and each Start
 * call starts another thread that reads the same flag.
 */
using System;
using System.Threading;

namespace AlneNix
{
    public class CBuzzer
    {
        private bool _BuzzerThreadFlag = true;
        private short _Duration;
        private DateTime _dtStartTime;
        private bool _IsBuzzer;

        public bool IsBuzzer
        {
            get { return _IsBuzzer; }
        }
        public CBuzzer()
        {
        }
        public void Start(short Duration)
        {
            _dtStartTime = DateTime.Now;
            _Duration = Duration;
            _BuzzerThreadFlag = true;
            Thread thBuzzer = new Thread(BuzzerProc);
            thBuzzer.Name = "Buzzer Theard";
            thBuzzer.IsBackground = false;
            thBuzzer.Start();

            _IsBuzzer =  true;
        }

        public void Stop()
        {
            _BuzzerThreadFlag = false;
            _IsBuzzer = false;
        }
        private void BuzzerProc()
        {
            int freg;
            TimeSpan tsDiff;
            while (_BuzzerThreadFlag)
            {
                // Sweeps from 500 to 1500 Hz in 40 Hz steps, which is 26 tones of 10 ms each. The
                // flag and the time limit are checked only after a whole sweep and the pause.
                for (freg = 500; freg <= 1500; freg += 40)
                    Console.Beep(freg, 10);
                Thread.Sleep(30);
                tsDiff = DateTime.Now - _dtStartTime;
                // A Duration of zero or less never ends the loop here, so only Stop ends it.
                if (_Duration > 0 && tsDiff.TotalSeconds > _Duration)
                {
                    _BuzzerThreadFlag = false;
                    _IsBuzzer = false;
                    break;
                }
            }
        }
    }
}
