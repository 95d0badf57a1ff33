/*
 * Owns a fixed number of CPolygon objects and hands each of them the same parent control. It
 * subscribes to every polygon's ActivatedChanged and PointsChanged events and raises them again as
 * its own, adding the polygon's index for point changes. When a polygon becomes activated, the
 * handler deactivates all the others; the ActivateIndex setter only sets the one chosen. Dispose
 * unsubscribes from and disposes every polygon and drops the array, after which the getters return
 * null, false or -1.
 */
using System.Windows.Forms;
using System;
using System.Drawing.Drawing2D;

namespace libPolygon
{
    public class CPolygonMgr : IDisposable
    {
        //---------------------------------------------------------------------
        private CPolygon[] _polygons = null;
        private Control _parent = null;
        private int _areaCountMax = 0;

        //---------------------------------------------------------------------
        public Control Parent
        {
            set
            {
                _parent = value;
                // The loop indexes _polygons directly, so Parent must not be set after Dispose.
                for (int i = 0; i < _areaCountMax; ++i)
                    _polygons[i].SetParent(value);
            }
            get { return _parent; }
        }

        //---------------------------------------------------------------------
        #region 생성자, 소멸자

        public CPolygonMgr(int areaCountMax, Control parent)
        {
            _areaCountMax = areaCountMax;

            // Must run before Parent is set, because the Parent setter walks the array.
            InitPolygons();
            Parent = parent;
        }

        /// <summary>
        /// Without a parent, the polygons stay unparented until Parent is assigned.
        /// </summary>
        public CPolygonMgr(int areaCountMax)
        {
            _areaCountMax = areaCountMax;

            InitPolygons();
        }

        //---------------------------------------------------------------------
        private void InitPolygons()
        {
            _polygons = new CPolygon[_areaCountMax];
            for (int i = 0; i < _areaCountMax; ++i)
            {
                _polygons[i] = new CPolygon();
                // Done before subscribing, so this initial deactivation raises nothing through the
                // manager.
                _polygons[i].Activated = false;
                _polygons[i].ActivatedChanged += new EventHandler(CPolygonMgr_ActivatedChanged);
                _polygons[i].PointsChanged += new EventHandler(CPolygonMgr_PointsChanged);
            }
        }

        #endregion

        //---------------------------------------------------------------------
        public int AreaCountMax
        {
            get { return _areaCountMax; }
        }

        //---------------------------------------------------------------------
        public CPolygon ActivatedPolygon
        {
            get { return GetPolygon(ActivateIndex); }
        }

        //---------------------------------------------------------------------
        public bool Changed
        {
            get
            {
                if (_polygons == null)
                    return false;

                foreach (CPolygon item in _polygons)
                    if (item.Changed)
                        return true;
                return false;
            }
        }

        //---------------------------------------------------------------------
        public CPolygon GetPolygon(int index)
        {
            // A negative index, an index past the end, or a disposed manager all give null, so
            // ActivatedPolygon is null when nothing is activated (index -1).
            if (index < 0)
                return null;
            if (_polygons == null)
                return null;
            if (index >= _polygons.Length)
                return null;

            return _polygons[index];
        }

        //---------------------------------------------------------------------
        public int ActivateIndex
        {
            get
            {
                if (_polygons == null)
                    return -1;

                // Returns the first activated polygon found in the array.
                for (int i = 0; i < _polygons.Length; ++i)
                    if (_polygons[i].Activated)
                        return i;
                return -1;
            }
            set
            {
                if (_polygons == null)
                    return;
                // A value past the end is ignored.
                if (value >= _polygons.Length)
                    return;

                // A negative value deactivates every polygon; a valid index activates only that
                // one and leaves the rest to CPolygonMgr_ActivatedChanged.
                if (value < 0)
                    foreach (CPolygon item in _polygons)
                        item.Activated = false;
                else

                    _polygons[value].Activated = true;
            }
        }

        //---------------------------------------------------------------------
        #region Polygon 이벤트 핸들러 및 이벤트

        private void CPolygonMgr_PointsChanged(object sender, EventArgs e)
        {
            if (PointsChanged != null)
            {
                CPolygon polygon = (CPolygon)sender;
                // The index is found by searching the array for the sender, so a polygon not held
                // here gives -1.
                PointsChanged(this, new CPolygonChangedEventArgs(Array.IndexOf(_polygons, polygon), polygon));
            }
        }

        private void CPolygonMgr_ActivatedChanged(object sender, EventArgs e)
        {
            CPolygon item = (CPolygon)sender;
            // Deactivations, including the ones this loop causes, only report when none remains
            // active and then return early, which stops recursion.
            if (!item.Activated)
            {
                if (ActivateIndex < 0 && ActivatedPolygonChanged != null)
                    ActivatedPolygonChanged(this, new EventArgs());
                return;
            }

            // Each polygon turned off here calls this handler again and takes the early return.
            // Since item is still active, ActivateIndex is not negative, so those calls report
            // nothing and the event is raised once below.
            foreach (CPolygon subItem in _polygons)
            {
                if (subItem.Equals(item))
                    continue;
                subItem.Activated = false;
            }

            if (ActivatedPolygonChanged != null)
                ActivatedPolygonChanged(this, new EventArgs());
        }

        /// <summary>
        /// CPolygonMgr가 가지고 있는 CPolygon의 좌표가 변경되었을 때 발생 이벤트
        /// </summary>
        public event EventHandler<CPolygonChangedEventArgs> PointsChanged;

        /// <summary>
        /// CPolygonMgr가 가지고  있는 CPolygon의 활성화 여부 변경 시 발생 이벤트
        /// </summary>
        public event EventHandler ActivatedPolygonChanged;

        public class CPolygonChangedEventArgs : EventArgs
        {
            public int Index;
            public CPolygon Polygon;

            /// <summary>
            /// Internal, so only this library builds these arguments.
            /// </summary>
            internal CPolygonChangedEventArgs(int index, CPolygon polygon)
            {
                Index = index;
                Polygon = polygon;
            }
        }

        #endregion

        //---------------------------------------------------------------------
        #region IDisposable 구현

        private bool _disposed = false;
        public void Dispose()
        {
            if (_disposed)
                return;
            // Set first so that a repeated Dispose returns at once.
            _disposed = true;

            GC.SuppressFinalize(this);

            for (int i = 0; i < _areaCountMax; ++i)
            {
                // Removing with a new delegate works because delegates to the same method on the
                // same target compare equal. Handlers are removed before each polygon is disposed.
                _polygons[i].ActivatedChanged -= new EventHandler(CPolygonMgr_ActivatedChanged);
                _polygons[i].PointsChanged -= new EventHandler(CPolygonMgr_PointsChanged);
                _polygons[i].Dispose();
                _polygons[i] = null;
            }
            Array.Clear(_polygons, 0, _polygons.Length);
            _polygons = null;
        }

        #endregion
    }
}
