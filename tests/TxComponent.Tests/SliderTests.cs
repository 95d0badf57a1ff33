/*
 * Checks TxSliderBar's mouse and keyboard handling through a subclass that exposes its protected
 * handlers, recording each MouseDown and ValueChanged in order.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using Xunit;

namespace TxComponent.Tests
{
    public class SliderTests
    {
        class Slider : TxSliderBar
        {
            public void Press(int x) { OnMouseDown(new MouseEventArgs(MouseButtons.Left, 1, x, 5, 0)); }
            public void Key(Keys key) { OnKeyDown(new KeyEventArgs(key)); }
        }

        [Fact]
        public void TheMouseAndKeysMoveTheValueWithinItsRangeAndEachChangeIsReported()
        {
            // The track runs from x 6 to 106: half the tracker in from each side.
            var slider = new Slider { Width = 112, IndentWidth = 0, TrackerSize = new Size(12, 12), Maximum = 2000, Minimum = 1000, LargeChange = 10 };
            var seen = new List<string>();
            slider.MouseDown += (s, e) => seen.Add("down");
            slider.ValueChanged += (s, v) => seen.Add(v.ToString());

            // Pressing at 56, the middle of the track, gives 1000 + 50/100 × 1000 = 1500. PageUp
            // then adds LargeChange 10, and Left takes 1 away.
            slider.Press(56);
            slider.Key(Keys.PageUp);
            slider.Key(Keys.Left);
            slider.Key(Keys.End);
            // At the maximum, Right changes nothing and reports nothing. Lowering Maximum to 1800
            // pulls the value down and reports it.
            slider.Key(Keys.Right);
            slider.Maximum = 1800;
            Assert.Equal(new[] { "down", "1500", "1510", "1509", "2000", "1800" }, seen);
            // A value outside the range throws and leaves Value unchanged.
            Assert.Throws<ArgumentOutOfRangeException>(() => slider.Value = 999);
            Assert.Equal(1800, slider.Value);
        }
    }
}
