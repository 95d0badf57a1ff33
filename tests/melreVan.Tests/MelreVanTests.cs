/*
 * Tests three parts of melreVan. For clsAdpcm, a 440 Hz tone is encoded and the decoded samples
 * are compared with it. For csMap, the control is hosted in a shown Form, and its inner pnlMap and
 * radio buttons are found by name to check icons, zoom and block mode. For csAlarmSound, Console
 * output is captured to see the error it reports for a missing file.
 */
using System;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using CAdpcm;
using melreVan;
using Xunit;

namespace melreVan.Tests
{
    public class ClsAdpcmTests
    {
        [Fact]
        public void EncodedToneDecodesCloseToTheOriginal()
        {
            // 800 samples at 8 kHz is 100 ms of tone with amplitude 8000, stored through
            // BitConverter as 16-bit values.
            const int n = 800;
            byte[] pcm = new byte[n * 2];
            for (int i = 0; i < n; i++)
                BitConverter.GetBytes((short)(8000 * Math.Sin(2 * Math.PI * 440 * i / 8000.0))).CopyTo(pcm, i * 2);

            byte[] adpcm = null;
            ushort sample = 0;
            byte index = 0;
            // Encode fills the output array and sets sample and index, which Decode then takes as
            // its starting state.
            new clsAdpcm(16).Encode(pcm, ref adpcm, ref sample, ref index);
            // At four bits per sample, 800 samples give 400 bytes.
            Assert.Equal(n / 2, adpcm.Length);

            byte[] back = null;
            Assert.True(new clsAdpcm(16).Decode(adpcm, 0, adpcm.Length, ref back, sample, index));
            Assert.Equal(pcm.Length, back.Length);
            // After the predictor settles, every sample stays near the tone.
            for (int i = 100; i < n; i++)
                Assert.InRange(BitConverter.ToInt16(back, i * 2) - BitConverter.ToInt16(pcm, i * 2), -1200, 1200);
        }

        [Fact]
        public void DecodeWithAnIndexPastTheTableFails()
        {
            byte[] pcm = null;
            Assert.False(new clsAdpcm(16).Decode(new byte[] { 0x11 }, 0, 1, ref pcm, 0x8000, 200));
        }
    }

    public class CsMapTests
    {
        [Fact]
        public void IconsAreAddedFoundRemovedAndTheMapZooms()
        {
            using (Form form = new Form { Size = new Size(640, 480) })
            {
                csMap map = new csMap { Dock = DockStyle.Fill };
                form.Controls.Add(map);
                form.Show();
                map.MapIamge = new Bitmap(800, 600);

                csMapIcon car = map.CreateMapIcon("car1", "Car", new PointF(0.2f, 0.3f), SizeF.Empty, 0, csMapIcon.enumMapIconType.CAR);
                csMapIcon panel = map.CreateMapIcon("led1", "Panel", PointF.Empty, SizeF.Empty, 0, csMapIcon.enumMapIconType.LED_PANEL);
                map.AddMapIcons(new System.Collections.Generic.List<csMapIcon> { car, panel });
                panel.IS_ALARM = true;

                Assert.True(map.ContainsMapIcon("car1"));
                Assert.True(map.ContainsMapIcon("led1"));
                // An icon created at PointF.Empty is placed at the centre, (0.5,0.5) in scaled map
                // coordinates.
                Assert.Equal(new PointF(0.5f, 0.5f), panel.IconScaleLocation);

                map.RemoveMapIcon("car1");
                Assert.False(map.ContainsMapIcon("car1"));
                Assert.True(map.ContainsMapIcon("led1"));

                // pnlMap is reached by name. A positive wheel delta of 120 zooms in, which makes
                // the panel wider.
                Control pnlMap = map.Controls.Find("pnlMap", true)[0];
                int width = pnlMap.Width;
                typeof(Control).GetMethod("OnMouseWheel", BindingFlags.NonPublic | BindingFlags.Instance)
                    .Invoke(pnlMap, new object[] { new MouseEventArgs(MouseButtons.None, 0, 10, 10, 120) });
                Assert.True(pnlMap.Width > width);
            }
        }

        [Fact]
        public void EnteringBlockModeRepaintsTheMapPanel()
        {
            using (Form form = new Form { Size = new Size(640, 480) })
            {
                csMap map = new csMap { Dock = DockStyle.Fill };
                form.Controls.Add(map);
                form.Show();
                map.MapIamge = new Bitmap(800, 600);
                // DoEvents lets pending layout and painting run first, so the Invalidated event
                // seen later comes from the mode change.
                Application.DoEvents();

                Control pnlMap = map.Controls.Find("pnlMap", true)[0];
                bool repainted = false;
                pnlMap.Invalidated += (s, e) => repainted = true;
                ((RadioButton)map.Controls.Find("rdoBlockMode", true)[0]).Checked = true;
                Assert.True(repainted);
                // A new Bitmap starts with every pixel at ARGB 0, so a nonzero pixel at (2,2)
                // shows that the block-mode grid was drawn on it.
                Assert.NotEqual(0, ((Bitmap)map.MapIamge).GetPixel(2, 2).ToArgb()); // the grid

                // Icons added in block mode leave the unmarked copy as it was, so icon mode shows the map without the grid.
                map.AddMapIcons(new System.Collections.Generic.List<csMapIcon> { map.CreateMapIcon("car1", "Car", new PointF(0.2f, 0.3f), SizeF.Empty, 0, csMapIcon.enumMapIconType.CAR) });
                ((RadioButton)map.Controls.Find("rdoIconMode", true)[0]).Checked = true;
                Assert.Equal(0, ((Bitmap)map.MapIamge).GetPixel(2, 2).ToArgb());
            }
        }
    }

    public class CsAlarmSoundTests
    {
        [Fact]
        public void AMissingSoundFileIsReportedAndDoesNotEndTheProgram()
        {
            // Under Mono the player loads the file on a thread of its own; the error must reach
            // the code's own catch, which prints it, instead of ending the program on that thread.
            var output = new System.IO.StringWriter();
            System.IO.TextWriter console = Console.Out;
            // Output goes to a StringWriter and is put back in finally, so a failure here does not
            // silence later tests.
            Console.SetOut(output);
            try
            {
                using (csAlarmSound sound = new csAlarmSound())
                    sound.SndSnd("/nonexistent/alarm.wav");
            }
            finally
            {
                Console.SetOut(console);
            }
            // This text, printed by csAlarmSound's catch, shows that the error was caught.
            Assert.Contains("csAlarmSound.AlarmSound() err=", output.ToString());
        }
    }
}
