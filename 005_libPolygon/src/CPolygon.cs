/*
 * Keeps an editable polygon on a WinForms parent control. Each vertex is a CPointControl and each
 * edge a CLineControl, and both are added to the parent, along with a label that shows the name.
 * Edits come from several places: a left click on the parent adds a vertex, a right-button release
 * on a vertex removes it, dragging an edge or the name label moves the whole shape, and arrow keys
 * reported by a vertex nudge it. After every change to the point list, UpdateLines rebuilds all
 * edges from the ordered points. UpdateTextLabel then re-centres the name over the points.
 * SetParent must supply the parent before edges are built, because AddLine and RemoveLine use it
 * directly.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;

namespace libPolygon
{
    /// <summary>
    /// CPolygon에서 화면에 보이는 부분
    /// </summary>
    public class CPolygon : IDisposable
    {
        /// <summary>
        /// Default for LineCountMax; AddPoint refuses new vertices once the count reaches the cap.
        /// </summary>
        public const int POINT_COUNT_MAX = 8;
        /// <summary>
        /// Raised after Activated actually changes value.
        /// </summary>
        internal event EventHandler ActivatedChanged = null;
        /// <summary>
        /// Raised only through OnPointsChanged, so loading through the Points setter does not raise
        /// it.
        /// </summary>
        internal event EventHandler PointsChanged = null;
        const int NAME_TEXT_SIZE = 32;

        #region Events
        /// <summary>
        /// Runs after a click adds a point, after a right-click removes one, and after every vertex
        /// location change; it marks the polygon dirty before notifying.
        /// </summary>
        protected virtual void OnPointsChanged()
        {
            _changed = true;

            RaiseEvent(PointsChanged);
        }

        void RaiseEvent(EventHandler mevent)
        {
            if (mevent != null)
                mevent(this, new EventArgs());
        }
        #endregion

        #region public properties

        /// <summary>
        /// Becomes true on any user edit and is reset to false only by the Points setter.
        /// </summary>
        public bool Changed
        {
            get { return _changed; }
        }

        /// <summary>
        /// Returns null rather than an empty array when there are no vertices.
        /// </summary>
        public Point[] Points
        {
            get
            {
                if (_points.Count <= 0) return null;

                Point[] pts = new Point[_points.Count];

                for (int i = 0; i < _points.Count; i++)
                {
                    // Each entry is the centre of a vertex control, in polygon order.
                    pts[i] = _points[i].CenterLocation;
                }
                return pts;
            }
            // Replaces every vertex. Extra input beyond LineCountMax is silently dropped by
            // AddPoint.
            set
            {
                RemoveAllPoints();

                if (value == null) return;

                for (int i = 0; i < value.Length; i++)
                {
                    AddPoint(value[i]);
                }
                // Edges are rebuilt once after all points are added, not once per point.
                UpdateLines();
                // Loading points counts as a baseline, not an edit, so the dirty flag is cleared
                // after the rebuild.
                _changed = false;
            }
        }

        /// <summary>
        /// Only changes colours; none of the mouse or key handlers here check this flag.
        /// </summary>
        public bool Enabled
        {
            get { return _enabled; }
            set
            {
                if (value == _enabled) return;
                _enabled = value;
                SetLinesColor();
            }
        }

        /// <summary>
        /// 현재 Mouse에 의한 변경이 가능한
        /// ROI인지 여부
        /// </summary>
        public bool Activated
        {
            get { return _activated; }
            set
            {
                if (value == _activated) return;
                _activated = value;

                SetLinesColor();

                // On activation a vertex is checked so later clicks have an insertion point. The
                // z-order is lines, then points, then label, so vertices stay clickable above
                // edges. Focus ends on the last vertex in the list.
                if (value == true)
                {
                    CheckPoint();

                    foreach (CLineControl line in _lines)
                        line.BringToFront();

                    foreach (CPointControl pt in _points)
                    {
                        pt.BringToFront();
                        pt.Focus();
                    }

                    if (_lblText != null) _lblText.BringToFront();
                }

                RaiseEvent(ActivatedChanged);
            }
        }

        /// <summary>
        /// Picks one of four colours from the combination of Enabled and Activated.
        /// </summary>
        Color LineColor
        {
            get
            {
                if (!_enabled)
                    return (Activated) ? CCommonInfo.COLOR_DISABLED_ACTIVATED_LINE :
                        CCommonInfo.COLOR_DISABLED_UNACTIVATED_LINE;
                return (Activated) ? CCommonInfo.COLOR_ACTIVATED_LINE :
                    CCommonInfo.COLOR_UNACTIVATED_LINE;
            }
        }

   
        /// <summary>
        /// If no vertex is checked, it checks the last one, so the next click appends at the end.
        /// The CheckedChanged that this raises sets Activated to true again, which returns early
        /// because the flag is already set.
        /// </summary>
        void CheckPoint()
        {
            if (_points.Count <= 0) return;

            foreach (CPointControl pt in _points)
                if (pt.Checked) return;

            _points[_points.Count - 1].Checked = true;
        }

        
        /// <summary>
        /// Recolours the name label as well as every edge.
        /// </summary>
        void SetLinesColor()
        {
            Color color = LineColor;
            if (_lblText != null)
                _lblText.BackColor = LineColor;

            foreach (CLineControl line in _lines)
            {
                line.BackColor = color;
            }
        }
        #endregion

        #region public property
        /// <summary>
        /// Not validated. Lowering it keeps existing vertices and only blocks further additions.
        /// </summary>
        public int LineCountMax
        {
            get { return _LineCountMax; }
            set { _LineCountMax = value; }
        }

        /// <summary>
        /// Setting the name re-runs the label layout, which hides the label when the name is empty.
        /// </summary>
        public string name
        {
            get { return _name; }
            set
            {
                _name = value;
                UpdateTextLabel();
            }
        }
        #endregion

        #region private member
        Control _parent = null;
        List<CPointControl> _points = null;
        List<CLineControl> _lines = null;
        /// <summary>
        /// True while the whole polygon moves as one, so per-vertex edge updates are skipped.
        /// </summary>
        bool _moving = false;
        bool _changed = false;
        Label _lblText = null;
        #endregion

        #region private properties
        bool _enabled = true;
        bool _activated = false;
        int _LineCountMax = POINT_COUNT_MAX;
        string _name = string.Empty;
        #endregion

        public CPolygon()
        {
            _points = new List<CPointControl>();
            _lines = new List<CLineControl>();
            InitTextLabel();
        }

        #region private method

        #region TextLabel
        /// <summary>
        /// The label shares the edge mouse handlers, so dragging the name drags the polygon. It
        /// stays hidden until a name and points exist.
        /// </summary>
        void InitTextLabel()
        {
            _lblText = new Label();
            _lblText.AutoSize = false;
            _lblText.Margin = new Padding(0);
            _lblText.Text = string.Empty;
            _lblText.Visible = false;
            _lblText.Cursor = Cursors.Hand;
            _lblText.MouseDown += new MouseEventHandler(line_MouseDown);
            _lblText.MouseMove += new MouseEventHandler(line_MouseMove);
            _lblText.MouseUp += new MouseEventHandler(line_MouseUp);
        }
        /// <summary>
        /// Moves the label onto the current parent, or only detaches it when there is no parent.
        /// </summary>
        void InitTextLabelParent()
        {
            if (_lblText == null) return;

            if (_lblText.Parent != null)
            {
                if (_lblText.Parent.Equals(_parent)) return;

                _lblText.Parent.Controls.Remove(_lblText);
            }
            if (_parent == null) return;

            _parent.Controls.Add(_lblText);
        }

        /// <summary>
        /// Takes the bounding box of all vertex controls and measures the name in a 32-pixel Arial
        /// font. It centres a label of at least text size over the box and keeps it inside the
        /// parent. The label's Region is set to the glyph outline, so only the letters are drawn
        /// and respond to the mouse.
        /// </summary>
        private void UpdateTextLabel()
        {
            if (_lblText == null) return;
            InitTextLabelParent();
            if (_lblText.Parent == null) return;

            // The previous region is disposed before the new outline replaces it.
            if (_lblText.Region != null)
            {
                _lblText.Region.Dispose();
                _lblText.Region = null;
            }

            if (string.IsNullOrEmpty(_name) || _points.Count <= 0)
            {
                _lblText.Visible = false;
                return;
            }

            int left = _points[0].Left;
            int top = _points[0].Top;
            int right = _points[0].Right;
            int bottom = _points[0].Bottom;
            int textWidth, textHeight;
            int width, height;

            using (Font font = new Font("arial", NAME_TEXT_SIZE, FontStyle.Regular, GraphicsUnit.Pixel))
            {
                using (Graphics g = Graphics.FromHwnd(_lblText.Handle))
                {
                    SizeF sz = g.MeasureString(name, font);
                    width = textWidth = (int)sz.Width;
                    height = textHeight = (int)sz.Height;
                }
            }

            int x, y;

            // Example: vertices span left 10 to right 90 and the text is 40 wide. Then width =
            // max(40, 80) = 80 and x = 10 + (80 - 80) / 2 = 10. With text 120 wide, width = 120
            // and x = 10 - 20 = -10, which is clamped to 0.
            if (_points.Count > 1)
            {
                for (int i = 1; i < _points.Count; i++)
                {
                    CPointControl pt = _points[i];

                    left = Math.Min(left, pt.Left);
                    top = Math.Min(top, pt.Top);
                    right = Math.Max(right, pt.Right);
                    bottom = Math.Max(bottom, pt.Bottom);
                }

                width = Math.Max(width, right - left);
                height = Math.Max(height, bottom - top);

                x = Math.Max(0, left + (right - left - width) / 2);
                y = Math.Max(0, top + (bottom - top - height) / 2);
            }
            else
            {
                // With a single vertex the label starts at that vertex control's top-left corner,
                // at text size.
                x = left;
                y = top;
            }

            // Keeps the right and bottom edges inside the parent. Example: client right 500, x
            // 450, width 80 gives 530, so x becomes 420.
            x = (x + width < _parent.ClientRectangle.Right) ? x : _parent.ClientRectangle.Right - width;
            y = (y + height < _parent.ClientRectangle.Bottom) ? y : _parent.ClientRectangle.Bottom - height;

            _lblText.SetBounds(x, y, width, height);

            // The offset centres the glyphs in a label wider than the text. Example: width 80 and
            // text 40 give an offset of 20.
            using (GraphicsPath path = new GraphicsPath())
            {
                path.AddString(name, new FontFamily("arial"), 0,
                    NAME_TEXT_SIZE,
                    new Point((width - textWidth) / 2, (height - textHeight) / 2),
                    StringFormat.GenericDefault);

                _lblText.Region = new System.Drawing.Region(path);
            }
            _lblText.BackColor = LineColor;
            _lblText.BringToFront();
            _lblText.Visible = true;
        }
        
        #endregion

        #region Point & Lines
        /// <summary>
        /// Parent가 바뀔 시 Event Handler를 바꿔준다
        /// </summary>
        /// <param name="parent">바뀌어질 Parent</param>
        internal void SetParent(Control parent)
        {
            // The click handler moves from the old parent to the new one, so only the current
            // parent adds vertices.
            if (_parent != null)
            {
                _parent.MouseClick -= new MouseEventHandler(_parent_MouseClick);
            }

            _parent = parent;

            if (_parent != null)
            {
                UpdateLines();

                _parent.MouseClick += new MouseEventHandler(_parent_MouseClick);
            }
            InitTextLabelParent();
        }
        /// <summary>
        /// Only a left click on an activated polygon adds a vertex, at the click position.
        /// </summary>
        private void _parent_MouseClick(object sender, MouseEventArgs e)
        {
            if (_activated == false) return;
            if (e.Button != MouseButtons.Left) return;
            AddPoint(e.Location);
            UpdateLines();
            OnPointsChanged();
        }

        /// <summary>
        /// Inserts the new vertex right after the checked one, splitting the edge that leaves it.
        /// Example: with 4 points and index 1 checked, the new point goes to index 2, between
        /// points 1 and 2. With none checked the loop runs to the end and the point is appended.
        /// </summary>
        void AddPoint(Point location)
        {
            if (_points.Count >= _LineCountMax)
                return;

            int index = 0;
            for (; index < _points.Count; index++)
            {
                if (_points[index].Checked)
                {
                    index++;
                    break;
                }
            }

            // The vertex gets the parent at construction. Its events are wired here and unwired in
            // RemovePoint.
            CPointControl pt = new CPointControl(_parent, location);
            _points.Insert(index, pt);

            pt.LocationChanged += new EventHandler(rbPoint_LocationChanged);
            pt.MouseUp += new MouseEventHandler(rbPoint_MouseUp);
            pt.CheckedChanged += new EventHandler(rbPoint_CheckedChanged);
            pt.MovingROI += new EventHandler<PreviewKeyDownEventArgs>(rbPoint_MovingROI);
            pt.Focus();
        }

        /// <summary>
        /// Arrow keys move the whole polygon 1 pixel, or 10 with Ctrl held. Other keys set and
        /// clear the flag but move nothing.
        /// </summary>
        private void rbPoint_MovingROI(object sender, PreviewKeyDownEventArgs e)
        {
            int delta = 1;
            if (e.Control) delta = 10;
            _moving = true;

            switch (e.KeyCode)
            {
                case Keys.Left:
                    MoveROI(new Point(-1 * delta, 0));
                    break;
                case Keys.Up:
                    MoveROI(new Point(0, -1 * delta));
                    break;
                case Keys.Right:
                    MoveROI(new Point(delta, 0));
                    break;
                case Keys.Down:
                    MoveROI(new Point(0, delta));
                    break;
            }
            _moving = false;
        }

        /// <summary>
        /// Iterates a copy because RemovePoint changes the list.
        /// </summary>
        void RemoveAllPoints()
        {
            if (_points.Count <= 0) return;
            CPointControl[] pts = _points.ToArray();
            foreach (CPointControl pt in pts)
            {
                RemovePoint(pt);
            }
            UpdateLines();
        }

        /// <summary>
        /// Ignores controls that are not vertices of this polygon, then detaches the handlers and
        /// takes the control off the parent.
        /// </summary>
        void RemovePoint(CPointControl control)
        {
            if (_points.Contains(control) == false)
                return;
            control.LocationChanged -= new EventHandler(rbPoint_LocationChanged);
            control.MouseUp -= new MouseEventHandler(rbPoint_MouseUp);
            control.CheckedChanged -= new EventHandler(rbPoint_CheckedChanged);
            control.MovingROI -= new EventHandler<PreviewKeyDownEventArgs>(rbPoint_MovingROI);
            _points.Remove(control);
            if (_parent.Controls.Contains(control))
                _parent.Controls.Remove(control);
        }

        /// <summary>
        /// Releasing the right button on a vertex deletes it and rebuilds the remaining edges.
        /// </summary>
        private void rbPoint_MouseUp(object sender, MouseEventArgs e)
        {
            if (e.Button != MouseButtons.Right) return;
            RemovePoint((CPointControl)sender);
            UpdateLines();
            OnPointsChanged();
        }

        /// <summary>
        /// When a single vertex moves, only the edges touching it recompute their region and the
        /// label is re-laid out. During whole-polygon moves MoveROI shifts edges directly instead.
        /// PointsChanged is raised in both cases.
        /// </summary>
        private void rbPoint_LocationChanged(object sender, EventArgs e)
        {
            if (!_moving)
            {
                CPointControl point = (CPointControl)sender;
                foreach (CLineControl line in _lines)
                {
                    if (line.pt1.Equals(point) || line.pt2.Equals(point))
                        line.UpdateRegion();
                }

                UpdateTextLabel();
            }
            OnPointsChanged();
        }

        /// <summary>
        /// Checking any vertex makes this polygon the active one.
        /// </summary>
        private void rbPoint_CheckedChanged(object sender, EventArgs e)
        {
            CPointControl pt = (CPointControl)sender;
            if (pt.Checked) Activated = true;
        }

        /// <summary>
        /// Removes every edge and rebuilds from scratch. Example: 3 points give edges 0-1, 1-2 and
        /// the closing edge 0-2. Two points give one edge, not a doubled pair, and fewer give none.
        /// </summary>
        void UpdateLines()
        {
            if (_lines.Count > 0)
            {
                CLineControl[] lines = _lines.ToArray();

                foreach (CLineControl line in lines)
                {
                    RemoveLine(line);
                }
            }

            UpdateTextLabel();

            if (_points.Count < 2)
                return;


            if (_points.Count == 2)
            {
                AddLine(_points[0], _points[1]);
                return;
            }

            CPointControl beforepoint = _points[0];

            for (int index = 1; index < _points.Count; index++)
            {
                AddLine(beforepoint, _points[index]);
                beforepoint = _points[index];
            }

            AddLine(_points[0], beforepoint);
        }

        /// <summary>
        /// Unwires, detaches and disposes the edge, then drops it from the list.
        /// </summary>
        void RemoveLine(CLineControl line)
        {
            line.MouseDown -= new MouseEventHandler(line_MouseDown);
            line.MouseMove -= new MouseEventHandler(line_MouseMove);
            line.MouseUp -= new MouseEventHandler(line_MouseUp);
            _parent.Controls.Remove(line);
            line.Dispose();
            _lines.Remove(line);
        }

        /// <summary>
        /// Brings both endpoints above the new edge so vertices stay on top.
        /// </summary>
        void AddLine(CPointControl pt1, CPointControl pt2)
        {
            CLineControl line = new CLineControl(pt1, pt2);
            line.BackColor = LineColor;

            _parent.Controls.Add(line);
            line.BringToFront();
            pt1.BringToFront();
            pt2.BringToFront();

            _lines.Add(line);
            line.MouseDown += new MouseEventHandler(line_MouseDown);
            line.MouseMove += new MouseEventHandler(line_MouseMove);
            line.MouseUp += new MouseEventHandler(line_MouseUp);
        }

        /// <summary>
        /// Ends a drag and re-centres the name over the moved vertices.
        /// </summary>
        private void line_MouseUp(object sender, MouseEventArgs e)
        {
            if (e.Button != MouseButtons.Left) return;
            _moving = false;
            UpdateTextLabel();
        }
        
        /// <summary>
        /// All or nothing: if any vertex rectangle shifted by delta would leave the parent's client
        /// area, nothing moves. Example: a vertex whose left edge is at 0 blocks a move of -1 in x.
        /// </summary>
        void MoveROI(Point delta)
        {
            foreach (CPointControl pt in _points)
            {
                Rectangle rt = pt.Bounds;
                rt.Offset(delta);

                if (!_parent.ClientRectangle.Contains(rt))
                    return;
            }

            foreach (CPointControl pt in _points)
            {
                Point location = pt.CenterLocation;
                location.Offset(delta);
                pt.CenterLocation = location;
            }

            // Edges and label are shifted by the same delta rather than rebuilt.
            foreach (CLineControl line in _lines)
            {
                Point location = line.Location;
                location.Offset(delta);
                line.Location = location;
            }

            if (_lblText != null)
            {
                Point location = _lblText.Location;
                location.Offset(delta);
                _lblText.Location = location;
            }
        }

        /// <summary>
        /// Tag holds the press position in the sender's own coordinates. Because the sender moves
        /// with the polygon, the offset from that anchor is the step to apply. Example: pressed at
        /// (5,5) and now at (8,4) gives a delta of (3,-1).
        /// </summary>
        private void line_MouseMove(object sender, MouseEventArgs e)
        {
            if (e.Button != MouseButtons.Left) return;

            Control control = (Control)sender;
            if (control.Tag == null) return;

            Point pt = (Point)control.Tag;
            Point delta = new Point(e.X - pt.X, e.Y - pt.Y);

            MoveROI(delta);
        }

        /// <summary>
        /// Records the drag anchor and activates the polygon so it can be edited.
        /// </summary>
        private void line_MouseDown(object sender, MouseEventArgs e)
        {
            if (e.Button != MouseButtons.Left) return;
            Control control = (Control)sender;
            control.Tag = e.Location;
            _moving = true;
            Activated = true;
        }
        #endregion

        #region Dispose
        /// <summary>
        /// Guards against running the teardown twice.
        /// </summary>
        private bool _disposed = false;
        public void Dispose()
        {
            if (_disposed) return;
            _disposed = true;

            GC.SuppressFinalize(this);

            // Removing every point also removes every edge through UpdateLines. SetParent(null)
            // then unhooks the parent's click handler.
            RemoveAllPoints();
            if (_lblText != null)
            {
                if (_lblText.Parent != null)
                    _lblText.Parent.Controls.Remove(_lblText);
                _lblText.Dispose();
                _lblText = null;
            }
            SetParent(null);
        }
        #endregion
        #endregion
    }
}
