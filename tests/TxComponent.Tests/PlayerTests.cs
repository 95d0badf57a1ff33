/*
 * Exercises playback of the fixture's recorded cameras. Each test gets a new form with one
 * TxNVRDisplay tile per camera and a TxNVRPlayer logged in to the shared service, with the range
 * opened over the recorded seconds. The tests then play, seek, pause, change speed or export, and
 * pump form messages until the tiles' captured pictures reach the expected timestamps.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using AlneNix;
using Xunit;

namespace TxComponent.Tests
{
    /// <summary>
    /// A TxNVRPlayer logged in to the service, with a TxNVRDisplay tile for each camera on a form.
    /// </summary>
    [Collection("NVR")]
    public class PlayerTests : IDisposable
    {
        /// <summary>
        /// One NVRFixture is shared by every test in the "NVR" collection, so the recordings are
        /// made only once.
        /// </summary>
        readonly NVRFixture _nvr;
        readonly Form _form = new Form { Width = 400, Height = 200 };
        readonly TxNVRPlayer _player = new TxNVRPlayer();
        readonly List<TxNVRDisplay> _tiles = new List<TxNVRDisplay>();

        public PlayerTests(NVRFixture nvr)
        {
            _nvr = nvr;
            for (int n = 0; n < NVRFixture.Macs.Length; n++)
            {
                var tile = new TxNVRDisplay { ShowNo = n, RecNo = n + 1, MAC = NVRFixture.Macs[n], Left = n * 184, Width = 180, Height = 150 };
                _form.Controls.Add(tile);
                _tiles.Add(tile);
            }
            _form.Show();
            bool? login = null;
            _player.OnLogin += (s, e) => login = e.LoginOK;
            _player.Connect("127.0.0.1", nvr.Port, NVRFixture.User, NVRFixture.Password);
            // The login result arrives as an event, so messages are pumped until OnLogin sets the
            // flag; if the flag is still null after 10 s, the test fails here.
            Assert.True(NVRFixture.Pump(() => login != null));
            Assert.True(login);
            foreach (TxNVRDisplay tile in _tiles)
                _player.AddNVRDisplay(tile);
            // The range runs from second 0 to the last recorded second, 15, with the position set
            // at second 0.
            _player.Open(NVRFixture.Time(0), NVRFixture.Time(NVRFixture.Seconds - 1), NVRFixture.Time(0));
        }

        public void Dispose()
        {
            _player.Dispose();
            _form.Dispose();
        }

        static int Shown(TxNVRDisplay tile)
        {
            Bitmap bmp;
            int time;
            tile.GetCaptureBmp(out bmp, out time);
            // Returns 0 while the tile has no picture, so a wait such as Shown(t) >= time stays
            // false until a frame has been decoded.
            return bmp == null ? 0 : time;
        }

        /// <summary>
        /// The tile shows the clip's colour bars: across the picture cyan, magenta, blue, yellow,
        /// green and red come in this order.
        /// </summary>
        static void AssertColourBars(TxNVRDisplay tile)
        {
            Bitmap bmp;
            int time;
            tile.GetCaptureBmp(out bmp, out time);
            Color[] row = Enumerable.Range(0, bmp.Width).Select(x => bmp.GetPixel(x, bmp.Height / 3)).ToArray();
            Predicate<Color>[] bars =
            {
                c => c.R < 80 && c.G > 180 && c.B > 180, c => c.R > 180 && c.G < 80 && c.B > 180,
                c => c.R < 80 && c.G < 80 && c.B > 180, c => c.R > 180 && c.G > 180 && c.B < 80,
                c => c.R < 80 && c.G > 180 && c.B < 80, c => c.R > 180 && c.G < 80 && c.B < 80,
            };
            // The first x position of each colour must exist, and these positions must rise in the
            // listed order.
            int[] first = bars.Select(b => Array.FindIndex(row, b)).ToArray();
            Assert.DoesNotContain(-1, first);
            Assert.Equal(first.OrderBy(x => x), first);
        }

        [Fact]
        public void PlayDecodesTheRecordedFramesOfEachCameraIntoItsTile()
        {
            _player.Play(NVRFixture.Time(2), TxEnum.PlaybackWay.Forward);
            // Playback from second 2 must reach second 3 on both tiles before the pictures are
            // checked.
            Assert.True(NVRFixture.Pump(() => _tiles.All(t => Shown(t) >= NVRFixture.Time(3))));
            foreach (TxNVRDisplay tile in _tiles)
                AssertColourBars(tile);
        }

        /// <summary>The service's TLS port, 38000, once welbeza.pem is trusted as README says.</summary>
        [Fact]
        public void ConnectSSLLogsInOnTheTlsPort()
        {
            using (var player = new TxNVRPlayer())
            {
                bool? login = null;
                player.OnLogin += (s, e) => login = e.LoginOK;
                // Uses its own player and the fixed TLS port rather than the port the fixture
                // picked.
                player.ConnectSSL("127.0.0.1", 38000, NVRFixture.User, NVRFixture.Password);
                Assert.True(NVRFixture.Pump(() => login != null));
                Assert.True(login);
            }
        }

        [Fact]
        public void SeekShowsThePictureOfTheSoughtSecondAndPauseStopsThePictures()
        {
            _player.Seek(NVRFixture.Time(7));
            // Seek must show exactly the picture stamped with second 7, not a later one, on both
            // tiles.
            Assert.True(NVRFixture.Pump(() => _tiles.All(t => Shown(t) == NVRFixture.Time(7))));
            AssertColourBars(_tiles[0]);

            _player.Play(NVRFixture.Time(7), TxEnum.PlaybackWay.Forward);
            Assert.True(NVRFixture.Pump(() => Shown(_tiles[0]) >= NVRFixture.Time(8)));
            _player.Pause();
            // The first 300 ms lets frames already in flight arrive before the shown time is
            // recorded. After that, the time must stay the same for 1.5 s.
            NVRFixture.Pump(() => false, 300);
            int paused = Shown(_tiles[0]);
            NVRFixture.Pump(() => false, 1500);
            Assert.Equal(paused, Shown(_tiles[0]));
        }

        [Fact]
        public void AtFourTimesTheSpeedTwelveSecondsPlayInUnderFive()
        {
            _player.ChangeSpeed(TxEnum.PlaySpeed.X4);
            DateTime start = DateTime.Now;
            _player.Play(NVRFixture.Time(0), TxEnum.PlaybackWay.Forward);
            // Twelve recorded seconds at four times the speed need about 3 s, which is within the
            // 5 s allowed.
            Assert.True(NVRFixture.Pump(() => _tiles.All(t => Shown(t) >= NVRFixture.Time(12)), 5000));
            Assert.True(DateTime.Now - start < TimeSpan.FromSeconds(5));
            Assert.Equal(TxEnum.PlaySpeed.X4, _tiles[1].Speed);

            // The end of the range is told once for each camera.
            var ended = new List<int>();
            // The handler may run on another thread, so the list is locked wherever it is used.
            _player.OnOutOfRange += (s, recNo) => { lock (ended) ended.Add(recNo); };
            Assert.True(NVRFixture.Pump(() => ended.Count >= 2));
            // The extra 500 ms catches any repeated report, which would make the list longer than
            // two.
            NVRFixture.Pump(() => false, 500);
            lock (ended) Assert.Equal(new[] { 1, 2 }, ended.OrderBy(n => n));
        }

        [Fact]
        public void ExportWritesEachCamerasFramesFromTheSoughtKeyFrameToAnAviFileThatCAviReadReads()
        {
            var ended = new List<int>();
            for (int n = 0; n < _tiles.Count; n++)
                _tiles[n].AviExportFile = Path.Combine(_nvr.Dir, "export" + n + ".avi");
            _player.OnAviExportOutOfRange += (s, recNo, files) => { lock (ended) ended.Add(recNo); };
            // Starts an export at second 4. Each tile writes to its AviExportFile, and
            // OnAviExportOutOfRange reports the camera's RecNo when its export reaches the end of
            // the range.
            _player.Export(NVRFixture.Time(4), 5);
            Assert.True(NVRFixture.Pump(() => ended.Count == 2));
            _player.Stop();

            var clip = NVRFixture.Clip;
            var read = new CAviRead();
            // export1.avi belongs to the second tile, which is camera 2.
            Assert.True(read.OpenFile(Path.Combine(_nvr.Dir, "export1.avi")));
            // From second 4 to the end is 12 seconds, which at 5 fps gives 60 frames.
            Assert.Equal((NVRFixture.Seconds - 4) * 5, read.AVIStreamLength);
            for (int i = 0; i < read.AVIStreamLength; i++)
            {
                var tail = new TxStruct.FrameTail();
                byte[] buf = null;
                int size = read.GetFrame(i, ref tail, ref buf);
                // Each frame buffer ends with a 32-bit length for its trailing data. Stripping
                // that data leaves the Annex B picture, and starting from second 4 at 5 fps the
                // pictures begin at number 20.
                Assert.Equal(NVRFixture.Picture(20 + i), buf.Take(size - BitConverter.ToInt32(buf, size - 4)).ToArray());
                Assert.Equal(NVRFixture.Time(4 + i / 5), tail.UTCTime);
                // Key frames fall every 10 pictures, or every 2 s, and picture 20 is one, so frame
                // 0 is a key frame.
                Assert.Equal(i % 10 == 0 ? 1 : 0, tail.IsKeyFrame);
            }
            read.Close();
            read.Dispose();
        }
    }
}
