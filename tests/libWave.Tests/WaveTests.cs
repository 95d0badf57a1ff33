/*
 * Exercises CWaveOut and CWaveIn through their events. Each open and close is reported, written
 * output buffers are released after playing, recorded buffers arrive as Data events, and opening
 * device 7 fails. The handlers lock the shared list, and each test waits at most 5 seconds on a
 * ManualResetEventSlim that its handler sets.
 */
using System.Collections.Generic;
using libWave;
using Xunit;

namespace libWave.Tests
{
    public class WaveTests
    {
        // 8 kHz, 16 bits, mono: a 320-byte buffer lasts 20 ms on the silent stand-in device.
        [Fact]
        public void WaveOutPlaysAWrittenBufferAndCloses()
        {
            var events = new List<WaveEventArgs>();
            var played = new System.Threading.ManualResetEventSlim();
            using (var waveOut = new CWaveOut())
            {
                waveOut.WaveOutEvent += (s, e) =>
                {
                    lock (events) events.Add(e);
                    if (e.EventType == WaveEventArgs.WaveEventTypes.BufferReleased) played.Set();
                };
                // The output is opened with two 320-byte buffers, so a third write while both are
                // queued is refused.
                Assert.True(waveOut.Open(0, 8000, 16, 1, 320, 2));
                Assert.True(waveOut.Write(new byte[320]));
                Assert.True(waveOut.Write(new byte[320]));
                Assert.False(waveOut.Write(new byte[320]));
                Assert.True(played.Wait(5000));
                waveOut.Close();
            }
            Assert.Equal(WaveEventArgs.WaveEventTypes.Open, events[0].EventType);
            // Open must be the first event and Close the last. Every event reports Done, and the
            // two buffers are released once each.
            Assert.Equal(WaveEventArgs.WaveEventTypes.Close, events[events.Count - 1].EventType);
            Assert.All(events, e => Assert.Equal(WaveEventArgs.WaveEventResults.Done, e.Result));
            Assert.Equal(2, events.FindAll(e => e.EventType == WaveEventArgs.WaveEventTypes.BufferReleased).Count);
        }

        [Fact]
        public void WaveInHandsOnRecordedBuffersAndCloses()
        {
            var events = new List<WaveEventArgs>();
            var recorded = new System.Threading.ManualResetEventSlim();
            using (var waveIn = new CWaveIn())
            {
                waveIn.WaveInEvent += (s, e) =>
                {
                    lock (events) events.Add(e);
                    if (e.EventType == WaveEventArgs.WaveEventTypes.Data) recorded.Set();
                };
                // Three buffers are queued for recording, and the test waits only for the first
                // Data event.
                Assert.True(waveIn.Open(0, 8000, 16, 1, 320, 3));
                Assert.True(recorded.Wait(5000));
                waveIn.Close();
            }
            Assert.Equal(WaveEventArgs.WaveEventTypes.Open, events[0].EventType);
            Assert.Equal(WaveEventArgs.WaveEventTypes.Close, events[events.Count - 1].EventType);
            WaveEventArgs data = events.Find(e => e.EventType == WaveEventArgs.WaveEventTypes.Data);
            Assert.Equal(new byte[320], data.Data);
        }

        [Fact]
        public void OpeningAMissingDeviceFails()
        {
            var results = new List<WaveEventArgs.WaveEventResults>();
            using (var waveOut = new CWaveOut())
            using (var waveIn = new CWaveIn())
            {
                waveOut.WaveOutEvent += (s, e) => results.Add(e.Result);
                waveIn.WaveInEvent += (s, e) => results.Add(e.Result);
                // Device 7 cannot be opened, so each Open fails and reports one Failed event.
                // Write on the unopened output returns false and raises no event.
                Assert.False(waveOut.Open(7, 8000, 16, 1, 320, 2));
                Assert.False(waveIn.Open(7, 8000, 16, 1, 320, 2));
                Assert.False(waveOut.Write(new byte[320]));
            }
            Assert.Equal(new[] { WaveEventArgs.WaveEventResults.Failed, WaveEventArgs.WaveEventResults.Failed }, results.ToArray());
        }
    }
}
