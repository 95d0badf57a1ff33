/*
 * A custom slider control that keeps Minimum ≤ Value ≤ Maximum and maps values to pixels and back
 * along a track inset by IndentWidth plus half the tracker. Mouse and key handlers turn input into
 * a value and pass it through SetValueClamped into the Value setter. That setter is the single
 * place that repaints and raises ValueChanged. OnPaint uses the same ValueToX mapping for the
 * ticks and the tracker, so drawing and hit-testing agree.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace TxComponent
{
    /// <summary>
    /// The value is passed as decimal, although Value itself is an int.
    /// </summary>
    public delegate void ValueChangedHandler(object sender, decimal value);

    /// <summary>
    /// An owner-drawn horizontal slider: a track line between the indents, optional ticks every
    /// LargeChange, the minimum and maximum as text, and a tracker at Value. The left mouse button
    /// and the arrow, Page, Home and End keys move it; ValueChanged reports each new value.
    /// </summary>
    public class TxSliderBar : Control
    {
        /// <summary>
        /// Every setter keeps _Minimum ≤ _Value ≤ _Maximum.
        /// </summary>
        private int _Minimum = 0, _Maximum = 10, _Value = 0;
        /// <summary>
        /// This is both the Page-key step and the tick spacing. Zero turns off ticks, and the Page
        /// keys then leave Value unchanged.
        /// </summary>
        private uint _LargeChange = 5;
        private int _IndentWidth = 4, _IndentHeight = 6, _TickHeight = 1, _TrackLineHeight = 3;
        private Size _TrackerSize = new Size(12, 12);
        private Color _BorderColor = Color.Transparent, _TickColor = Color.Black, _TrackerColor = Color.Gray, _TrackLineColor = Color.Silver;
        private TickStyle _TickStyle = TickStyle.None, _TextTickStyle = TickStyle.None;

        public event ValueChangedHandler ValueChanged;

        public TxSliderBar()
        {
            // OnPaint draws the whole control into a double buffer, which avoids flicker.
            // ResizeRedraw is needed because the track width depends on Width. Selectable lets
            // Focus give the control key input.
            SetStyle(ControlStyles.SupportsTransparentBackColor | ControlStyles.UserPaint | ControlStyles.AllPaintingInWmPaint
                | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.Selectable, true);
        }

        public TxSliderBar(IContainer container) : this()
        {
            container.Add(this);
        }

        /// <summary>Outside Minimum..Maximum throws ArgumentOutOfRangeException.</summary>
        public int Value
        {
            get { return _Value; }
            set
            {
                if (value < _Minimum || value > _Maximum)
                    throw new ArgumentOutOfRangeException("Value", value, "Value must lie between Minimum and Maximum");
                // An unchanged value causes no repaint and no ValueChanged event.
                if (value == _Value)
                    return;
                _Value = value;
                Invalidate();
                if (ValueChanged != null)
                    ValueChanged(this, value);
            }
        }

        /// <summary>Moving a bound past Value brings Value along.</summary>
        public int Minimum
        {
            get { return _Minimum; }
            // Maximum is raised first so that the Value setter's range check passes. For example,
            // with 0..10 and Value 3, setting Minimum to 20 makes Maximum 20 and then Value 20,
            // which raises ValueChanged.
            set { _Minimum = value; if (_Maximum < value) _Maximum = value; if (_Value < value) Value = value; Invalidate(); }
        }

        public int Maximum
        {
            get { return _Maximum; }
            // This mirrors Minimum: lowering Maximum below Minimum drags Minimum down with it, and
            // Value follows into the new range.
            set { _Maximum = value; if (_Minimum > value) _Minimum = value; if (_Value > value) Value = value; Invalidate(); }
        }

        public uint LargeChange { get { return _LargeChange; } set { _LargeChange = value; Invalidate(); } }
        public int IndentWidth { get { return _IndentWidth; } set { _IndentWidth = value; Invalidate(); } }
        public int IndentHeight { get { return _IndentHeight; } set { _IndentHeight = value; Invalidate(); } }
        public int TickHeight { get { return _TickHeight; } set { _TickHeight = value; Invalidate(); } }
        public int TrackLineHeight { get { return _TrackLineHeight; } set { _TrackLineHeight = value; Invalidate(); } }
        public Size TrackerSize { get { return _TrackerSize; } set { _TrackerSize = value; Invalidate(); } }
        public Color BorderColor { get { return _BorderColor; } set { _BorderColor = value; Invalidate(); } }
        public Color TickColor { get { return _TickColor; } set { _TickColor = value; Invalidate(); } }
        public Color TrackerColor { get { return _TrackerColor; } set { _TrackerColor = value; Invalidate(); } }
        public Color TrackLineColor { get { return _TrackLineColor; } set { _TrackLineColor = value; Invalidate(); } }
        public TickStyle TickStyle { get { return _TickStyle; } set { _TickStyle = value; Invalidate(); } }
        public TickStyle TextTickStyle { get { return _TextTickStyle; } set { _TextTickStyle = value; Invalidate(); } }

        /// <summary>
        /// The half-tracker inset keeps the tracker inside the indent at Minimum. With the defaults
        /// this is 4 + 6 = 10.
        /// </summary>
        private int TrackLeft { get { return _IndentWidth + _TrackerSize.Width / 2; } }
        /// <summary>
        /// With Width 100 and the defaults, this is 100 − 8 − 12 = 80. The floor of 1 keeps
        /// SetValueFromX from dividing by zero on a very narrow control.
        /// </summary>
        private int TrackWidth { get { return Math.Max(1, Width - 2 * _IndentWidth - _TrackerSize.Width); } }

        private int ValueToX(long value)
        {
            if (_Maximum == _Minimum)
                return TrackLeft;
            // Long arithmetic keeps (value − Minimum) × TrackWidth from overflowing on wide
            // ranges, and the result is truncated. For example, Value 5 in 0..10 with width 80
            // gives 10 + 5·80/10 = 50.
            return TrackLeft + (int)((value - _Minimum) * TrackWidth / ((long)_Maximum - _Minimum));
        }

        private void SetValueClamped(long value)
        {
            // Taking a long lets key steps past int.MaxValue or int.MinValue clamp instead of
            // wrapping.
            Value = (int)Math.Max(_Minimum, Math.Min(_Maximum, value));
        }

        private void SetValueFromX(int x)
        {
            // This inverts ValueToX, rounding to the nearest value. With 0..10 and width 80, x =
            // 50 gives round(40·10/80) = 5. x = 0 gives −1.25, which rounds to −1 and clamps to 0.
            SetValueClamped(_Minimum + (long)Math.Round((double)(x - TrackLeft) * ((long)_Maximum - _Minimum) / TrackWidth));
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            if (e.Button == MouseButtons.Left)
            {
                // Taking focus on click lets the arrow keys reach the control afterwards.
                Focus();
                SetValueFromX(e.X);
            }
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            // Dragging only moves the value while the left button is held, and positions past
            // either end clamp to the bounds.
            if (e.Button == MouseButtons.Left)
                SetValueFromX(e.X);
        }

        protected override bool IsInputKey(Keys keyData)
        {
            switch (keyData)
            {
                // Without this, the arrow keys would be used for focus navigation and OnKeyDown
                // would not see them.
                case Keys.Left: case Keys.Right: case Keys.Up: case Keys.Down:
                    return true;
            }
            return base.IsInputKey(keyData);
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            switch (e.KeyCode)
            {
                case Keys.Left: case Keys.Down: SetValueClamped((long)_Value - 1); break;
                case Keys.Right: case Keys.Up: SetValueClamped((long)_Value + 1); break;
                // A uint added to a long is computed in long, so large LargeChange values clamp
                // instead of overflowing.
                case Keys.PageDown: SetValueClamped((long)_Value - _LargeChange); break;
                case Keys.PageUp: SetValueClamped((long)_Value + _LargeChange); break;
                case Keys.Home: Value = _Minimum; break;
                case Keys.End: Value = _Maximum; break;
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            Graphics g = e.Graphics;
            int mid = Height / 2;
            int right = TrackLeft + TrackWidth;
            using (SolidBrush line = new SolidBrush(_TrackLineColor))
                g.FillRectangle(line, TrackLeft, mid - _TrackLineHeight / 2, TrackWidth, Math.Max(1, _TrackLineHeight));
            // A LargeChange of zero would never advance the loop, and an empty range has no
            // spacing to draw.
            if (_TickStyle != TickStyle.None && _LargeChange > 0 && _Maximum > _Minimum)
            {
                using (Pen tick = new Pen(_TickColor))
                {
                    // v is a long so that v += LargeChange cannot wrap past int.MaxValue and loop
                    // forever. For example, 0..12 with step 5 draws ticks at 0, 5 and 10, and none
                    // at 12.
                    for (long v = _Minimum; v <= _Maximum; v += _LargeChange)
                    {
                        int x = ValueToX(v);
                        // TopLeft draws only the top ticks, BottomRight only the bottom ticks, and
                        // Both draws both.
                        if (_TickStyle != TickStyle.BottomRight)
                            g.DrawLine(tick, x, _IndentHeight, x, _IndentHeight + _TickHeight);
                        if (_TickStyle != TickStyle.TopLeft)
                            g.DrawLine(tick, x, Height - _IndentHeight - _TickHeight, x, Height - _IndentHeight);
                    }
                }
            }
            if (_TextTickStyle != TickStyle.None)
            {
                using (SolidBrush text = new SolidBrush(ForeColor))
                {
                    // The labels go at the top for every style except BottomRight, so Both also
                    // puts them at the top.
                    float y = _TextTickStyle == TickStyle.BottomRight ? Height - Font.Height : 0;
                    g.DrawString(_Minimum.ToString(), Font, text, _IndentWidth, y);
                    string max = _Maximum.ToString();
                    // The maximum's label is right-aligned to the tracker's outer edge at Maximum.
                    g.DrawString(max, Font, text, right + _TrackerSize.Width / 2 - g.MeasureString(max, Font).Width, y);
                }
            }
            using (SolidBrush tracker = new SolidBrush(Enabled ? _TrackerColor : SystemColors.ControlDark))
                g.FillEllipse(tracker, ValueToX(_Value) - _TrackerSize.Width / 2, mid - _TrackerSize.Height / 2, _TrackerSize.Width, _TrackerSize.Height);
            // The default Transparent border has zero alpha, so no border is drawn.
            if (_BorderColor.A != 0)
                using (Pen border = new Pen(_BorderColor))
                    g.DrawRectangle(border, 0, 0, Width - 1, Height - 1);
        }
    }
}
