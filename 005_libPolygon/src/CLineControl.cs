/*
 * A borderless label whose window region is cut down to a thin strip joining the centres of two
 * point controls, so only that strip is drawn and takes clicks. UpdateRegion sizes the control to
 * the bounding box of the two centres, padded by half the line width. It then builds a six-vertex
 * polygon in local coordinates and sets it as the Region. Setting LineWidth rebuilds the region at
 * once, and the line is pushed behind its siblings whenever it gets a parent.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Drawing2D;
using System;
using System.Drawing.Printing;

namespace libPolygon
{
    internal class CLineControl : Label
    {
        //---------------------------------------------------------------------
        private int _lineWidth = PIX_LINE_WIDTH;
        public const int PIX_LINE_WIDTH = 3;
        public int LineWidth
        {
            set
            {
                _lineWidth = value;
                UpdateRegion();
            }
            get { return _lineWidth; }
        }

        //---------------------------------------------------------------------
        private CPointControl _pt1 = null;
        public CPointControl pt1
        {
            get { return _pt1; }
        }
        private CPointControl _pt2 = null;
        public CPointControl pt2
        {
            get { return _pt2; }
        }

        //---------------------------------------------------------------------
        public CLineControl(CPointControl pt1, CPointControl pt2)
            : base()
        {
            AutoSize = false;
            Text = "";
            Cursor = Cursors.Hand;
            _pt1 = pt1;
            _pt2 = pt2;
            UpdateRegion();
            Visible = true;
        }

        //---------------------------------------------------------------------
        public void UpdateRegion()
        {
            // Rounds half the width up, so the default width 3 gives 2 and the box grows by 2
            // pixels on every side.
            int halfLineWidth = (_lineWidth + 1) / 2;
            Point ptPt1 = _pt1.CenterLocation, ptPt2 = _pt2.CenterLocation;
            // Example: centres (10,20) and (40,5) with half width 2 give x=8, y=3, cx=30+4=34,
            // cy=15+4=19.
            int x = Math.Min(ptPt1.X, ptPt2.X) - halfLineWidth,
                y = Math.Min(ptPt1.Y, ptPt2.Y) - halfLineWidth,
                cx = Math.Abs(ptPt2.X - ptPt1.X) + halfLineWidth * 2,
                cy = Math.Abs(ptPt2.Y - ptPt1.Y) + halfLineWidth * 2;

            SetBounds(x, y, cx, cy);

            List<Point> lstPoint = new List<Point>();
            // When both X values are equal, the second centre is taken as left and the first as
            // right.
            Point ptPtLeft = ptPt1.X < ptPt2.X ? ptPt1 : ptPt2,
                ptPtRight = ptPtLeft.Equals(ptPt1) ? ptPt2 : ptPt1;
            // Shifts both ends from parent coordinates into this control's own coordinates, which
            // the Region needs.
            ptPtLeft = new Point(ptPtLeft.X - x, ptPtLeft.Y - y);
            ptPtRight = new Point(ptPtRight.X - x, ptPtRight.Y - y);

            lstPoint.Add(new Point(ptPtLeft.X + halfLineWidth, ptPtLeft.Y));
            lstPoint.Add(ptPtLeft);
            // Each end gets two extra vertices offset by half the width along the strip, which
            // gives the strip its thickness. This branch picks the offsets for a line that falls
            // (Y grows) toward the right; the else branch handles a rising or flat line.
            if (ptPtLeft.Y < ptPtRight.Y)
            {
                lstPoint.Add(new Point(ptPtLeft.X, ptPtLeft.Y + halfLineWidth));
                lstPoint.Add(new Point(ptPtRight.X - halfLineWidth, ptPtRight.Y));
                lstPoint.Add(ptPtRight);
                lstPoint.Add(new Point(ptPtRight.X, ptPtRight.Y - halfLineWidth));
            }
            else
            {
                lstPoint.Add(new Point(ptPtLeft.X, ptPtLeft.Y - halfLineWidth));
                lstPoint.Add(new Point(ptPtRight.X - halfLineWidth, ptPtRight.Y));
                lstPoint.Add(ptPtRight);
                lstPoint.Add(new Point(ptPtRight.X, ptPtRight.Y + halfLineWidth));
            }

            GraphicsPath gp = new GraphicsPath();
            gp.AddPolygon(lstPoint.ToArray());
            gp.CloseAllFigures();
            Region = new Region(gp);
        }

        //---------------------------------------------------------------------
        protected override void OnParentChanged(EventArgs e)
        {
            if (Parent != null)
            {
                // Places the line below sibling controls, such as the point handles, wherever they
                // overlap.
                SendToBack();
            }
            base.OnParentChanged(e);
        }
    }
}
