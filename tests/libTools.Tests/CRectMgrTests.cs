/*
 * Drives CRectMgr through mouse events raised on a Panel container and checks its rectangles and
 * events. Mouse and Drag call the protected OnMouse handlers by reflection, so the tests need no
 * real mouse input. The tests cover drawing into an empty selected slot, moving and resizing
 * within the container, selection, enable toggling, removal and AutoDeselect.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using libTools;
using Xunit;

namespace libTools.Tests
{
    public class CRectMgrTests
    {
        // Raises a mouse event on the container, as the user's left button does.
        static void Mouse(Control c, string onEvent, int x, int y)
        {
            // The OnMouse handlers are protected, so they are looked up on Control with non-public
            // instance binding.
            typeof(Control).GetMethod(onEvent, BindingFlags.NonPublic | BindingFlags.Instance)
                .Invoke(c, new object[] { new MouseEventArgs(MouseButtons.Left, 1, x, y, 0) });
        }

        /// <summary>
        /// A drag is one down, one move and one up, so the manager sees a single jump from start to
        /// end.
        /// </summary>
        static void Drag(Control c, int x0, int y0, int x1, int y1)
        {
            Mouse(c, "OnMouseDown", x0, y0);
            Mouse(c, "OnMouseMove", x1, y1);
            Mouse(c, "OnMouseUp", x1, y1);
        }

        [Fact]
        public void MouseDrawsMovesAndResizesTheSelectedRectangleAndRaisesRectChanged()
        {
            using (Panel panel = new Panel { Size = new Size(320, 240) })
            using (CRectMgr mgr = new CRectMgr(panel, true, 2, false, CRectMgr.Modes.Region))
            {
                var changed = new List<string>();
                mgr.RectChanged += (s, e) => changed.Add(e.Index + ":" + e.Rect.Rect);
                mgr.SetRect(0, new Rectangle(10, 10, 50, 40));
                // Setting a rectangle from code raises no RectChanged.
                Assert.Empty(changed);

                mgr.SelectedIndex = 1;
                Drag(panel, 100, 100, 150, 130);         // draws the empty selected slot
                Drag(panel, 20, 20, 30, 25);             // a click inside rectangle 0 selects it and moves it
                Drag(panel, 70, 55, 300, 300);           // its corner handle resizes it, within the container
                Mouse(panel, "OnMouseDown", 200, 200);   // a click on free space keeps the selection
                Mouse(panel, "OnMouseUp", 200, 200);

                // Worked numbers: the drag from (100,100) to (150,130) makes a 50 by 30 rectangle.
                // Moving by (10,5) puts rectangle 0 at (20,15). Dragging its corner at (70,55) to
                // (300,300) keeps right at 300, but the bottom is held to the panel's 240.
                Assert.Equal(new[]
                {
                    "1:" + new Rectangle(100, 100, 50, 30),
                    "0:" + new Rectangle(20, 15, 50, 40),
                    "0:" + Rectangle.FromLTRB(20, 15, 300, 240),
                }, changed);
                Assert.Equal(0, mgr.SelectedIndex);

                mgr.GetRectByIndex(0).Sizeable = false;
                Drag(panel, 290, 230, 400, 400);         // without a handle this moves it, and it stays inside
                // The 280 by 225 rectangle is moved by (110,170) and would end past the panel. It
                // is pushed back to end at (320,240), which gives left 40 and top 15.
                Assert.Equal(Rectangle.FromLTRB(40, 15, 320, 240), mgr.GetRectByIndex(0).Rect);
            }
        }

        [Fact]
        public void SelectingEnablingAndRemovingRaiseTheirEvents()
        {
            using (Panel panel = new Panel { Size = new Size(320, 240) })
            using (CRectMgr mgr = new CRectMgr(panel, true, 3, false, CRectMgr.Modes.Region))
            {
                var events = new List<string>();
                mgr.SelectedChanged += (s, e) => events.Add("selected " + mgr.SelectedIndex);
                mgr.EnabledChanged += (s, e) => events.Add("enabled " + e.Index + " " + e.Rect.Enabled);
                mgr.RectRemoved += (s, e) => events.Add("removed " + e.Index);
                mgr.SetRect(2, new Rectangle(100, 100, 40, 40));

                Mouse(panel, "OnMouseDown", 120, 120);
                Mouse(panel, "OnMouseUp", 120, 120);
                mgr.SelectedIndex = 2;                       // unchanged: no event
                Mouse(panel, "OnMouseDoubleClick", 120, 120); // toggles enabled
                mgr.GetRectByIndex(2).Enabled = false;       // unchanged: no event
                mgr.Remove(2);
                mgr.SelectedItem = null;
                mgr.SelectedIndex = 5;                       // outside the slots: none, unchanged

                // Only real changes raise events. Reselecting index 2 and disabling a rectangle
                // that is already disabled add nothing, and an index outside the three slots
                // leaves the selection as it was.
                Assert.Equal(new[] { "selected 2", "enabled 2 False", "removed 2", "selected -1" }, events);
                // Remove empties the slot instead of deleting it, and SetRect on an index past the
                // slot count returns null.
                Assert.True(mgr.GetRectByIndex(2).Rect.IsEmpty);
                Assert.Null(mgr.SetRect(3, new Rectangle(1, 1, 5, 5)));
            }
        }

        [Fact]
        public void AutoDeselectClearsTheSelectionOnAClickOutside()
        {
            using (Panel panel = new Panel { Size = new Size(320, 240) })
            using (CRectMgr mgr = new CRectMgr(panel, true, 1, false, CRectMgr.Modes.Region) { AutoDeselect = true })
            {
                mgr.SetRect(0, new Rectangle(10, 10, 20, 20));
                mgr.SelectedIndex = 0;
                Drag(panel, 200, 200, 250, 250);
                Assert.Equal(-1, mgr.SelectedIndex);
                Assert.Equal(new Rectangle(10, 10, 20, 20), mgr.GetRectByIndex(0).Rect);
            }
        }
    }
}
