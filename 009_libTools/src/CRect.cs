using System.Drawing;

namespace libTools
{
    /// <summary>
    /// One rectangle slot of a CRectMgr, in the container's client coordinates; an empty Rect
    /// means the slot holds no rectangle.
    /// </summary>
    public class CRect
    {
        private readonly CRectMgr _mgr;
        private Rectangle _rect = Rectangle.Empty;
        private string _name = string.Empty;
        private bool _enabled = true;
        private bool _sizeable = true;

        internal CRect(CRectMgr mgr, int index)
        {
            _mgr = mgr;
            Index = index;
        }

        internal int Index { get; private set; }

        public Rectangle Rect
        {
            get { return _rect; }
            internal set { _rect = value; _mgr.Repaint(); }
        }

        /// <summary>
        /// Drawn at the rectangle's top-left corner.
        /// </summary>
        public string Name
        {
            get { return _name; }
            set { _name = value ?? string.Empty; _mgr.Repaint(); }
        }

        /// <summary>
        /// A disabled rectangle is drawn gray and dashed; a change raises the manager's EnabledChanged.
        /// </summary>
        public bool Enabled
        {
            get { return _enabled; }
            set
            {
                if (value == _enabled) return;
                _enabled = value;
                _mgr.Repaint();
                _mgr.OnEnabledChanged(this);
            }
        }

        /// <summary>
        /// When true the selected rectangle shows a handle at its bottom-right corner to resize it.
        /// </summary>
        public bool Sizeable
        {
            get { return _sizeable; }
            set { _sizeable = value; _mgr.Repaint(); }
        }
    }
}
