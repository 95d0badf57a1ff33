/*
 * Lets the user edit rectangles on a WinForms control by hooking the control's Paint and mouse
 * events. MouseDown picks a drag mode from where the press lands and stores the press point and
 * the selected rectangle. MouseMove rebuilds the selected slot's rectangle from those stored
 * values, and MouseUp ends the drag and reports the change. Every change goes through CRect's
 * setters, which call Repaint, so the container is invalidated and container_Paint redraws the
 * slots in index order. The slot array is fixed at construction and set to null by Dispose.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace libTools
{
    /// <summary>
    /// Edits a fixed number of rectangles drawn on a container control: a click selects one, a
    /// drag moves it, a drag on its corner handle resizes it (when Sizeable), a drag on free space
    /// draws the selected slot when it is empty, and a double click turns it on or off.
    /// Changes made with the mouse raise RectChanged; SetRect does not.
    /// </summary>
    public class CRectMgr : IDisposable
    {
        public enum Modes
        {
            /// <summary>
            /// Each slot is one region, drawn as an outline.
            /// </summary>
            Region
        }

        /// <summary>
        /// This is the side in pixels of the resize square centred on the bottom-right corner;
        /// HitTest also widens each rectangle by half of it.
        /// </summary>
        private const int HANDLE_SIZE = 8;

        private CRect[] _rects;
        private readonly bool _editable;
        private readonly bool _showIndex;
        /// <summary>
        /// The value is -1 or a valid slot index, which the SelectedIndex setter enforces.
        /// </summary>
        private int _selectedIndex = -1;

        // mouse drag state
        private enum DragModes { none, move, size, draw }
        /// <summary>
        /// The drag mode is set on MouseDown, used on MouseMove and cleared on MouseUp; _dragRect
        /// keeps the rectangle as it was at the press.
        /// </summary>
        private DragModes _drag = DragModes.none;
        private Point _dragStart;
        private Rectangle _dragRect;

        /// <summary>
        /// editable: the mouse may draw, move and resize; showIndex: an unnamed rectangle shows
        /// its 1-based index.
        /// </summary>
        public CRectMgr(Control container, bool editable, int count, bool showIndex, Modes mode)
        {
            this.container = container;
            _editable = editable;
            _showIndex = showIndex;
            _rects = new CRect[count];
            // Each CRect holds the manager and its index, so its setters can repaint and raise
            // EnabledChanged.
            for (int i = 0; i < count; i++) _rects[i] = new CRect(this, i);

            container.Paint += container_Paint;
            container.MouseDown += container_MouseDown;
            container.MouseMove += container_MouseMove;
            container.MouseUp += container_MouseUp;
            container.MouseDoubleClick += container_MouseDoubleClick;
        }

        #region public properties

        public Control container { get; private set; }

        /// <summary>
        /// After Dispose the array is null and Count is 0.
        /// </summary>
        public int Count { get { return _rects == null ? 0 : _rects.Length; } }

        /// <summary>
        /// When true a click outside every rectangle clears the selection.
        /// </summary>
        public bool AutoDeselect { get; set; }

        /// <summary>
        /// The selected slot, or -1; setting an index outside the slots selects none.
        /// </summary>
        public int SelectedIndex
        {
            get { return _selectedIndex; }
            set
            {
                // With 3 slots, setting 5 or -2 becomes -1; SelectedChanged is raised only when
                // the value actually changes.
                if (value < 0 || value >= Count) value = -1;
                if (value == _selectedIndex) return;
                _selectedIndex = value;
                Repaint();
                if (SelectedChanged != null) SelectedChanged(this, EventArgs.Empty);
            }
        }

        public CRect SelectedItem
        {
            get { return GetRectByIndex(_selectedIndex); }
            // Array.IndexOf gives -1 for a CRect that is not in this manager, so such an item
            // selects none.
            set { SelectedIndex = value == null ? -1 : Array.IndexOf(_rects, value); }
        }

        #endregion

        #region public methods

        public CRect GetRectByIndex(int index)
        {
            if (_rects == null || index < 0 || index >= _rects.Length) return null;
            return _rects[index];
        }

        /// <summary>
        /// Puts rect into slot index and returns the slot, or null for an index outside the slots.
        /// </summary>
        public CRect SetRect(int index, Rectangle rect)
        {
            CRect r = GetRectByIndex(index);
            // The internal setter repaints but raises no event.
            if (r != null) r.Rect = rect;
            return r;
        }

        /// <summary>
        /// Empties slot index and raises RectRemoved.
        /// </summary>
        public void Remove(int index)
        {
            CRect r = GetRectByIndex(index);
            if (r == null) return;
            r.Rect = Rectangle.Empty;
            // RectRemoved is raised even when the slot was already empty.
            if (RectRemoved != null) RectRemoved(this, new RectChangedEventArgs(index, r));
        }

        #endregion

        #region events

        public event EventHandler SelectedChanged;
        public event EventHandler<RectChangedEventArgs> RectChanged;
        public event EventHandler<RectChangedEventArgs> RectRemoved;
        public event EventHandler<RectChangedEventArgs> EnabledChanged;

        public class RectChangedEventArgs : EventArgs
        {
            public int Index;
            public CRect Rect;

            internal RectChangedEventArgs(int index, CRect rect)
            {
                Index = index;
                Rect = rect;
            }
        }

        internal void OnEnabledChanged(CRect rect)
        {
            if (EnabledChanged != null) EnabledChanged(this, new RectChangedEventArgs(rect.Index, rect));
        }

        internal void Repaint()
        {
            if (container != null) container.Invalidate();
        }

        #endregion

        #region mouse

        /// <summary>
        /// The top-most (highest index) non-empty rectangle under pt, or null.
        /// </summary>
        private CRect HitTest(Point pt)
        {
            // Paint draws in index order, so searching from the last index picks the rectangle
            // drawn on top when rectangles overlap.
            for (int i = _rects.Length - 1; i >= 0; i--)
            {
                Rectangle r = _rects[i].Rect;
                if (r.IsEmpty) continue;
                // A 10x10 rectangle at (20,20) becomes (16,16,18,18), so clicks from 16 to 33 on
                // each axis hit it.
                r.Inflate(HANDLE_SIZE / 2, HANDLE_SIZE / 2);
                if (r.Contains(pt)) return _rects[i];
            }
            return null;
        }

        private static Rectangle HandleRect(Rectangle r)
        {
            // For (20,20,100,50), Right 120 and Bottom 70 give a handle at (116,66,8,8).
            return new Rectangle(r.Right - HANDLE_SIZE / 2, r.Bottom - HANDLE_SIZE / 2, HANDLE_SIZE, HANDLE_SIZE);
        }

        private void container_MouseDown(object sender, MouseEventArgs e)
        {
            if (e.Button != MouseButtons.Left) return;
            _drag = DragModes.none;
            _dragStart = e.Location;

            CRect selected = SelectedItem;
            // The handle is tested before HitTest, so a press there resizes the selected rectangle
            // even when another rectangle lies over it.
            if (selected != null && selected.Sizeable && !selected.Rect.IsEmpty && HandleRect(selected.Rect).Contains(e.Location))
            {
                if (_editable) _drag = DragModes.size;
            }
            else
            {
                // A hit selects the rectangle; with AutoDeselect on, free space only clears the
                // selection, so drawing starts only when AutoDeselect is off.
                CRect hit = HitTest(e.Location);
                if (hit != null)
                {
                    SelectedItem = hit;
                    if (_editable) _drag = DragModes.move;
                }
                else if (AutoDeselect) SelectedItem = null;
                else if (_editable && selected != null && selected.Rect.IsEmpty) _drag = DragModes.draw;
            }
            // Every drag mode needs a selection, so SelectedItem is not null here.
            if (_drag != DragModes.none) _dragRect = SelectedItem.Rect;
        }

        private void container_MouseMove(object sender, MouseEventArgs e)
        {
            if (_drag == DragModes.none || e.Button != MouseButtons.Left) return;
            CRect r = SelectedItem;
            // If the selection was cleared during the drag, the drag is dropped.
            if (r == null) { _drag = DragModes.none; return; }

            Rectangle bounds = container.ClientRectangle;
            // The mouse point is clamped to the client area and used for size and draw; move
            // clamps the whole rectangle instead.
            Point pt = new Point(Math.Max(bounds.Left, Math.Min(e.X, bounds.Right)), Math.Max(bounds.Top, Math.Min(e.Y, bounds.Bottom)));
            switch (_drag)
            {
                case DragModes.move:
                    Rectangle moved = _dragRect;
                    // The offset is measured from the press and applied to the rectangle as it was
                    // at the press, so errors do not build up across moves.
                    moved.Offset(e.X - _dragStart.X, e.Y - _dragStart.Y);
                    // Keeps the whole rectangle inside the container.
                    moved.X = Math.Max(bounds.Left, Math.Min(moved.X, bounds.Right - moved.Width));
                    // With a client width of 200 and a rectangle width of 50, dragging to X 180
                    // gives min(180,150), which is 150.
                    moved.Y = Math.Max(bounds.Top, Math.Min(moved.Y, bounds.Bottom - moved.Height));
                    r.Rect = moved;
                    break;
                case DragModes.size:
                    // Left and top stay fixed, and right and bottom stay at least 1 px beyond
                    // them; with left at 20 and the mouse at 10, right becomes 21.
                    r.Rect = Rectangle.FromLTRB(_dragRect.Left, _dragRect.Top, Math.Max(_dragRect.Left + 1, pt.X), Math.Max(_dragRect.Top + 1, pt.Y));
                    break;
                case DragModes.draw:
                    // Min and max let the drag go in any direction; a start at (50,50) and a point
                    // at (30,40) give LTRB 30,40,50,50.
                    r.Rect = Rectangle.FromLTRB(Math.Min(_dragStart.X, pt.X), Math.Min(_dragStart.Y, pt.Y), Math.Max(_dragStart.X, pt.X), Math.Max(_dragStart.Y, pt.Y));
                    break;
            }
        }

        private void container_MouseUp(object sender, MouseEventArgs e)
        {
            if (_drag == DragModes.none) return;
            _drag = DragModes.none;
            CRect r = SelectedItem;
            // A plain click that selects without moving anything raises no event.
            if (r == null || r.Rect == _dragRect) return;
            // A click on free space without a drag leaves a zero-sized rectangle: the slot stays empty.
            if (r.Rect.Width == 0 || r.Rect.Height == 0) { r.Rect = Rectangle.Empty; return; }
            // RectChanged is raised once, on release, and not on each move.
            if (RectChanged != null) RectChanged(this, new RectChangedEventArgs(r.Index, r));
        }

        private void container_MouseDoubleClick(object sender, MouseEventArgs e)
        {
            if (!_editable || e.Button != MouseButtons.Left) return;
            CRect hit = HitTest(e.Location);
            // The Enabled setter raises EnabledChanged.
            if (hit != null) hit.Enabled = !hit.Enabled;
        }

        #endregion

        #region paint

        private void container_Paint(object sender, PaintEventArgs e)
        {
            // After Dispose nothing is drawn, so the invalidate in Dispose clears the rectangles
            // from view.
            if (_rects == null) return;
            for (int i = 0; i < _rects.Length; i++)
            {
                CRect r = _rects[i];
                if (r.Rect.IsEmpty) continue;
                bool selected = i == _selectedIndex;
                // Disabled gray takes precedence over selected red, and red over plain yellow; the
                // selected rectangle's pen is 2 px wide.
                using (Pen pen = new Pen(!r.Enabled ? Color.Gray : selected ? Color.Red : Color.Yellow, selected ? 2 : 1))
                {
                    if (!r.Enabled) pen.DashStyle = DashStyle.Dash;
                    e.Graphics.DrawRectangle(pen, r.Rect);
                }
                if (selected && r.Sizeable) e.Graphics.FillRectangle(Brushes.Red, HandleRect(r.Rect));
                // A Name takes precedence; otherwise with showIndex the slot at index 0 shows "1".
                string text = r.Name.Length > 0 ? r.Name : _showIndex ? (i + 1).ToString() : string.Empty;
                if (text.Length > 0) e.Graphics.DrawString(text, container.Font, Brushes.Yellow, r.Rect.Location);
            }
        }

        #endregion

        #region IDisposable

        private bool _disposed = false;
        public void Dispose()
        {
            // The flag lets Dispose run any number of times while unhooking only once.
            if (_disposed) return;
            _disposed = true;

            container.Paint -= container_Paint;
            container.MouseDown -= container_MouseDown;
            container.MouseMove -= container_MouseMove;
            container.MouseUp -= container_MouseUp;
            container.MouseDoubleClick -= container_MouseDoubleClick;
            // A null array makes Count 0, GetRectByIndex return null and Paint skip.
            _rects = null;
            container.Invalidate();
        }

        #endregion
    }
}
