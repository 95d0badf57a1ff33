/*
 * Exercises CPolygonMgr on a panel by invoking the panel's protected OnMouseClick. Only one
 * polygon is active at a time, and left clicks add corners to it and raise PointsChanged with its
 * index. Points assigned in code do not set Changed.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using libPolygon;
using Xunit;

namespace libPolygon.Tests
{
    public class CPolygonMgrTests
    {
        // A left click on the container, as the user adds a corner.
        static void Click(Control c, int x, int y, MouseButtons button = MouseButtons.Left)
        {
            // Reflection reaches the protected handler, so the manager sees the same event a real
            // click raises.
            typeof(Control).GetMethod("OnMouseClick", BindingFlags.NonPublic | BindingFlags.Instance)
                .Invoke(c, new object[] { new MouseEventArgs(button, 1, x, y, 0) });
        }

        [Fact]
        public void ClicksOnTheContainerAddCornersToTheActivePolygonAndRaiseItsEvents()
        {
            using (Panel panel = new Panel { Size = new Size(320, 240) })
            using (CPolygonMgr mgr = new CPolygonMgr(2, panel))
            {
                var changed = new List<int>();
                int activated = 0;
                mgr.PointsChanged += (s, e) => changed.Add(e.Index);
                mgr.ActivatedPolygonChanged += (s, e) => activated++;

                mgr.ActivateIndex = 1;
                Click(panel, 10, 10);
                Click(panel, 100, 10);
                // A right click adds no corner and raises no PointsChanged, so the three left
                // clicks give three events.
                Click(panel, 100, 80, MouseButtons.Right);
                Click(panel, 50, 80);

                Assert.Equal(1, activated);
                Assert.Equal(new[] { 1, 1, 1 }, changed);
                Assert.Equal(new[] { new Point(10, 10), new Point(100, 10), new Point(50, 80) }, mgr.GetPolygon(1).Points);
                // Polygon 0 was never given points, so its Points is null rather than empty.
                Assert.Null(mgr.GetPolygon(0).Points);
                Assert.True(mgr.Changed);
            }
        }

        [Fact]
        public void ActivatingOnePolygonDeactivatesTheOthers()
        {
            using (Panel panel = new Panel())
            using (CPolygonMgr mgr = new CPolygonMgr(3, panel))
            {
                mgr.ActivateIndex = 0;
                mgr.ActivateIndex = 2;
                Assert.Equal(2, mgr.ActivateIndex);
                Assert.False(mgr.GetPolygon(0).Activated);

                // Setting -1 deactivates every polygon. With three polygons, GetPolygon(3) returns
                // null instead of throwing.
                mgr.ActivateIndex = -1;
                Assert.Equal(-1, mgr.ActivateIndex);
                Assert.Null(mgr.ActivatedPolygon);
                Assert.Null(mgr.GetPolygon(3));
            }
        }

        [Fact]
        public void AssignedPointsCountAsUnchangedAndStopAtTheLineMaximum()
        {
            using (Panel panel = new Panel { Size = new Size(320, 240) })
            using (CPolygonMgr mgr = new CPolygonMgr(1, panel))
            {
                CPolygon polygon = mgr.GetPolygon(0);
                polygon.Points = new[] { new Point(1, 1), new Point(20, 1), new Point(20, 20) };
                Assert.False(mgr.Changed);

                polygon.LineCountMax = 4;
                mgr.ActivateIndex = 0;
                // With LineCountMax 4 and three corners, the first click adds the fourth corner
                // and the second click is ignored.
                Click(panel, 5, 30);
                Click(panel, 6, 40);
                Assert.Equal(4, polygon.Points.Length);
                // The click that did add a corner sets Changed.
                Assert.True(mgr.Changed);
            }
        }
    }
}
