using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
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
        readonly Form _form = new Form { Width = 400, Height = 200 };
        readonly TxNVRPlayer _player = new TxNVRPlayer();
        readonly List<TxNVRDisplay> _tiles = new List<TxNVRDisplay>();

        public PlayerTests(NVRFixture nvr)
        {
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
            Assert.True(NVRFixture.Pump(() => login != null));
            Assert.True(login);
            foreach (TxNVRDisplay tile in _tiles)
                _player.AddNVRDisplay(tile);
            _player.Open(NVRFixture.Time(0), NVRFixture.Time(NVRFixture.Seconds), NVRFixture.Time(0));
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
            int[] first = bars.Select(b => Array.FindIndex(row, b)).ToArray();
            Assert.DoesNotContain(-1, first);
            Assert.Equal(first.OrderBy(x => x), first);
        }

        [Fact]
        public void PlayDecodesTheRecordedFramesOfEachCameraIntoItsTile()
        {
            _player.Play(NVRFixture.Time(2), TxEnum.PlaybackWay.Forward);
            Assert.True(NVRFixture.Pump(() => _tiles.All(t => Shown(t) >= NVRFixture.Time(3))));
            foreach (TxNVRDisplay tile in _tiles)
                AssertColourBars(tile);
        }
    }
}
