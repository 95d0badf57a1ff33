/*
 * An 8x8 flat toggle button that marks one vertex by its centre point. It can be dragged with the
 * left mouse button or nudged one pixel with the arrow keys, always clamped inside the parent's
 * client area. Position is kept in two forms, _ptCenter and Location: setting CenterLocation moves
 * the control, and any change to Location recomputes the centre. The constructor adds the control
 * to the parent before setting the centre, because UpdateLocation does nothing while there is no
 * parent. An arrow key pressed with Shift or Control is passed out through MovingROI instead of
 * moving the point.
 */
using System.Windows.Forms;
using System.Drawing;
using System.Collections.Generic;
using System;

namespace libPolygon
{
    internal class CPointControl : RadioButton
    {
        //---------------------------------------------------------------------
        public const int PIX_POINT_WIDTH = 8, PIX_POINT_HEIGHT = 8;
        private Point _ptCenter = Point.Empty;

        //---------------------------------------------------------------------
        public CPointControl(Control parent, Point centerLocation)
            : base()
        {
            Appearance = Appearance.Button;
            FlatAppearance.BorderSize = 1;
            FlatAppearance.BorderColor = Color.Black;
            FlatAppearance.CheckedBackColor = Color.Red;
            FlatAppearance.MouseDownBackColor = Color.Red;
            FlatStyle = FlatStyle.Flat;
            BackColor = Color.White;
            AutoSize = false;
            Text = "";
            Size = new Size(PIX_POINT_WIDTH, PIX_POINT_HEIGHT);
            parent.Controls.Add(this);
            CenterLocation = centerLocation;
            Visible = true;
            // A radio button starts checked here, so the newest point is the selected one among
            // its siblings.
            Checked = true;
        }

        //---------------------------------------------------------------------
        public Point CenterLocation
        {
            set
            {
                _ptCenter = value;
                UpdateLocation();
            }
            get { return _ptCenter; }
        }

        //---------------------------------------------------------------------
        private void UpdateLocation()
        {
            // Without a parent only the centre is stored, and Location stays as it was.
            if (Parent == null) return;

            // Example: centre (50,30) gives Location (46,26).
            int x = _ptCenter.X - PIX_POINT_WIDTH / 2,
                y = _ptCenter.Y - PIX_POINT_HEIGHT / 2;
            Location = new Point(x, y);
        }

        //---------------------------------------------------------------------
        private Point _oldPT = Point.Empty;
        protected override void OnMouseDown(MouseEventArgs mevent)
        {
            base.OnMouseDown(mevent);

            // Any mouse button checks this point, but only the left button records a grab position
            // for dragging.
            Checked = true;
            if (mevent.Button != MouseButtons.Left)
                return;
            // _oldPT is in the control's own coordinates, so it is the grab offset inside the
            // button.
            _oldPT = mevent.Location;
        }

        protected override void OnMouseMove(MouseEventArgs mevent)
        {
            base.OnMouseMove(mevent);
            if (mevent.Button != MouseButtons.Left)
                return;

            // The mouse position is relative to the control, which moves on each step, so its
            // offset from the grab point is the drag delta; adding that delta to Location makes
            // the button follow the cursor.
            Point movingOT = new Point(mevent.X - _oldPT.X, mevent.Y - _oldPT.Y),
                movingPT = new Point(Location.X + movingOT.X, Location.Y + movingOT.Y);
            // Clamps so the whole button stays inside the parent's client rectangle. Parent is
            // read without a null check, so dragging needs a parent.
            if (movingPT.X < 0)
                movingPT.X = 0;
            else if (movingPT.X > Parent.ClientRectangle.Right - Width)
                movingPT.X = Parent.ClientRectangle.Right - Width;
            if (movingPT.Y < 0)
                movingPT.Y = 0;
            else if (movingPT.Y > Parent.ClientRectangle.Bottom - Height)
                movingPT.Y = Parent.ClientRectangle.Bottom - Height;

            Location = movingPT;
        }

        protected override void OnLocationChanged(EventArgs e)
        {
            Point ptCenter = new Point(Location.X + PIX_POINT_WIDTH / 2, Location.Y + PIX_POINT_HEIGHT / 2);
            // Syncs the centre from Location without calling UpdateLocation, so the two setters do
            // not call each other in a loop.
            if (!_ptCenter.Equals(ptCenter))
                _ptCenter = ptCenter;

            base.OnLocationChanged(e);
        }

        //---------------------------------------------------------------------
        private List<Keys> ArrowKeys = new List<Keys>(new Keys[] { Keys.Left, Keys.Up, Keys.Right, Keys.Down });

        //---------------------------------------------------------------------
        public event EventHandler<PreviewKeyDownEventArgs> MovingROI;

        //---------------------------------------------------------------------
        protected override bool ProcessDialogKey(Keys keyData)
        {
            // Returning true marks these keys as processed, so the dialog does not use them to
            // move focus.
            if ((keyData & Keys.Left) == Keys.Left)
                return true;
            if ((keyData & Keys.Up) == Keys.Up)
                return true;
            if ((keyData & Keys.Right) == Keys.Right)
                return true;
            if ((keyData & Keys.Down) == Keys.Down)
                return true;

            return base.ProcessDialogKey(keyData);
        }

        //---------------------------------------------------------------------
        protected override void OnPreviewKeyDown(PreviewKeyDownEventArgs e)
        {
            if (!ArrowKeys.Contains(e.KeyCode))
            {
                base.OnPreviewKeyDown(e);
                return;
            }

            // With Shift or Control held the point stays put, and subscribers decide what to move.
            if (e.Shift || e.Control)
            {
                if (MovingROI != null)
                    MovingROI(this, e);
                return;
            }

            int x = Location.X,
                y = Location.Y;
            switch (e.KeyCode)
            {
                case Keys.Left:
                    // Each arrow moves one pixel and stops at the same bounds the drag clamps to.
                    if (x <= 0)
                        return;
                    --x;
                    break;

                case Keys.Up:
                    if (y <= 0)
                        return;
                    --y;
                    break;

                case Keys.Right:
                    if (x >= Parent.ClientRectangle.Right - Width)
                        return;
                    ++x;
                    break;

                case Keys.Down:
                    if (y >= Parent.ClientRectangle.Bottom - Height)
                        return;
                    ++y;
                    break;

                default:
                    base.OnPreviewKeyDown(e);
                    return;
            }

            // Setting Location updates _ptCenter through OnLocationChanged.
            Location = new Point(x, y);
        }
    }
}
