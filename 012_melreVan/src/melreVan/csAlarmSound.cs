/*
 * Plays a .wav file in a loop and stops it automatically after a set number of seconds. The
 * constructor creates one SoundPlayer and one one-second timer. SndSnd restarts playback and
 * reloads the countdown from AutoStopSec. Each timer tick lowers the countdown and stops both
 * timer and sound once it reaches zero. Dispose stops the sound and releases the player and timer.
 */
using System;
using System.Timers;

namespace melreVan
{
    // System.Media.SoundPlayer
    // Provides control for playing a sound from a .wav file using the SoundPlayer class

    public class csAlarmSound : IDisposable
    {
        // Flag: Has Dispose already been called
        private bool disposed = false;

        private System.Media.SoundPlayer wavPlayer = null;

       
        /// <summary>
        /// Ticks left before auto-stop; reset from AutoStopSec on each play.
        /// </summary>
        private int LoopSecond = 0;
        private System.Timers.Timer tmr = null;
        /// <summary>
        /// Zero leaves the loop playing until SndStop or disposal.
        /// </summary>
        private int _AutoStopSec = 3;

        public csAlarmSound()
        {
            // init..
            InitSoundPlayer();
            InitTimers();
        }
        

        // Public implementation of Dispose pattern callable by consumers.
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        // Protected implementation of Dispose pattern.
        protected virtual void Dispose(bool disposing)
        {
            // Repeated Dispose calls return here and do nothing.
            if (disposed)
                return;

            if (disposing)
            {
                // Free any other managed objects here.
                FreeThis();
            }

            disposed = true;
        }

        private void FreeThis()
        {
            FreeSoundPlayer();
            FreeTimers();
        }


        private void InitSoundPlayer()
        {
            if (wavPlayer == null)
            {
                wavPlayer = new System.Media.SoundPlayer();
            }
        }

        private void FreeSoundPlayer()
        {
            if (wavPlayer != null)
            {
                SndStop();
                wavPlayer.Dispose();
            }
            wavPlayer = null;
        }

        public void SndSnd(string wavFiles)
        {
            if (wavPlayer == null)
                return;
            if (tmr == null)
                return;

            // Stopping first ends any running loop. Load reads the file at once, so a bad path
            // throws here and the catch stops playback.
            try
            {
                wavPlayer.Stop();
                wavPlayer.SoundLocation = wavFiles;
                wavPlayer.Load();
                wavPlayer.PlayLooping();
                StartTimers();
            }
            catch (Exception ex)
            {
                Console.WriteLine("--> csAlarmSound.AlarmSound() err={0}", ex.Message);
                SndStop();
            }
        }

        public void SndStop()
        {
            if (wavPlayer == null)
                return;
            wavPlayer.Stop();
        }

        public int AutoStopSec
        {
            get { return _AutoStopSec; }
            set { _AutoStopSec = value; }
        }

        private void InitTimers()
        {
            if (tmr == null)
            {
                // create timer instance
                tmr = new System.Timers.Timer(1000);  
                // Hook up the Elapsed event for the timer. 
                tmr.Elapsed += tmr_Elapsed;
            }
        }
        private void FreeTimers()
        {
            if (tmr != null)
            {
                tmr.Elapsed -= tmr_Elapsed;
                tmr.Dispose();                
            }
            tmr = null;
        }

        private void StartTimers()
        {
            if (tmr == null)
                return;

            // With AutoStopSec 3, ticks leave 2, 1, 0, so the sound stops about three seconds
            // after starting.
            LoopSecond = AutoStopSec;
            if (LoopSecond == 0)
                return;
            tmr.Enabled = true;
        }
        private void StopTimers()
        {
            if (tmr == null)
                return;
            tmr.Enabled = false;
        }

        /// <summary>
        /// Raised on a thread-pool thread, not the caller's thread.
        /// </summary>
        private void tmr_Elapsed(object sender, ElapsedEventArgs e)
        {
            LoopSecond--;
            if (LoopSecond <= 0)
            {
                StopTimers();
                SndStop();
            }
        }
    }
}
