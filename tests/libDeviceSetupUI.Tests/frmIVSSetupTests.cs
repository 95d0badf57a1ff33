/*
 * Drives frmIVSSetup through its controls. A dialog is built from a parsed capability message,
 * given current detections that name one type, and shown. Mouse input or control values are then
 * applied, and the resulting settings and descriptor bytes for each type are read back.
 * SettingsChanged tracks edits made in the dialog, not settings loaded into it.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using libDeviceSetupUI;
using libIVSDataStruct;
using Xunit;

namespace libDeviceSetupUI.Tests
{
    public class frmIVSSetupTests
    {
        // Capability message: Removal (2 rectangles), Tampering (no ROI), Flame (1 polygon of 8 points).
        static Dictionary<IVSTypes, CIVSDefinations> Definations()
        {
            return CIVSDefinations.ParsingDefinations(new byte[] { 3, 0x02, 0, 2, 0, 4, 0x04, 0, 0, 0, 0, 0x06, 0, 1, 1, 8 }, 0);
        }

        static void Mouse(Control c, string onEvent, int x, int y)
        {
            // Invokes the protected Control handler of that name by reflection, as a real mouse
            // event would.
            typeof(Control).GetMethod(onEvent, BindingFlags.NonPublic | BindingFlags.Instance)
                .Invoke(c, new object[] { new MouseEventArgs(MouseButtons.Left, 1, x, y, 0) });
        }

        static frmIVSSetup Open(IVSTypes current)
        {
            frmIVSSetup dlg = new frmIVSSetup(Definations());
            // The current type goes in as the last byte of the current-detections message.
            dlg.CloneCurrentDetections(new CIVSCurrentDetections(new byte[] { 0, 1, (byte)current }, 0));
            dlg.Show();
            // Runs pending messages so the shown dialog is laid out before the test reads its
            // sizes.
            Application.DoEvents();
            return dlg;
        }

        [Fact]
        public void ARectangleDrawnOnThePictureBecomesTheRegionsCornersAndMarksTheSettingsChanged()
        {
            using (frmIVSSetup dlg = Open(IVSTypes.Removal))
            {
                Assert.False(dlg.SettingsChanged(IVSTypes.Removal));
                Size view = dlg.PicView.ClientSize;
                Assert.Equal(new Size(480, 360), view);

                Mouse(dlg.PicView, "OnMouseDown", 30, 30);
                Mouse(dlg.PicView, "OnMouseMove", 180, 120);
                Mouse(dlg.PicView, "OnMouseUp", 180, 120);

                Assert.True(dlg.SettingsChanged(IVSTypes.Removal));
                CIVSSettings s = dlg.IVSSettings(IVSTypes.Removal);
                // The view is 480x360, but region corners come out at 2/3 scale: 30 becomes 20,
                // 180 becomes 120 and 120 becomes 80.
                Assert.Equal(new[] { new Point(20, 20), new Point(120, 20), new Point(120, 80), new Point(20, 80) }, s.Regions[0].Points);
                // Only the first 14 bytes of the descriptor are compared.
                Assert.Equal(new byte[] { 0, 2, 1, 2, 0, 4, 0, 0, 0, 20, 0, 0, 0, 20 }, new List<byte>(s.ToDescriptorData()).GetRange(0, 14));

                // Settings loaded from the host are shown as they are and count as unchanged.
                dlg.CloneIVSSettings(IVSTypes.Removal, new CIVSSettings(IVSTypes.Removal, Definations()[IVSTypes.Removal]));
                Assert.False(dlg.SettingsChanged(IVSTypes.Removal));
                // The fresh settings carry no corners, so the drawn rectangle is gone.
                Assert.Empty(dlg.IVSSettings(IVSTypes.Removal).Regions[0].Points);
            }
        }

        [Fact]
        public void FlameAndTamperingAreEditedBesideTheEntryThatHasNoButton()
        {
            using (frmIVSSetup dlg = Open(IVSTypes.Flame))
            {
                ComboBox current = (ComboBox)dlg.Controls.Find("cboCurrentDetection", true)[0];
                // Tampering has no entry in the current-detection list and is switched by its own
                // checkbox instead.
                Assert.Equal(new object[] { "None", "Removal", "Flame" }, ToArray(current.Items));
                Assert.Equal("tpFlame", ((TabControl)dlg.Controls.Find("tabMainItems", true)[0]).SelectedTab.Name);
                // The Flame tab opens selected, and the fire rule shows AND.
                Assert.Equal(FlameRules.AND, ((ComboBox)dlg.Controls.Find("cboFlameFireRule", true)[0]).SelectedItem);

                CheckBox tampering = (CheckBox)dlg.Controls.Find("chkTamperingEnabled", true)[0];
                tampering.Checked = true;
                Assert.True(dlg.CurDetectionsChanged && dlg.CurrentDetections.cameraTamperingEnabled);
                // Switching the checkbox back still leaves Tampering marked as changed, now
                // disabled, while Flame stays unchanged.
                tampering.Checked = false;
                Assert.True(dlg.SettingsChanged(IVSTypes.Tampering));
                Assert.False(dlg.IVSSettings(IVSTypes.Tampering).enabled);
                Assert.False(dlg.SettingsChanged(IVSTypes.Flame));
            }
        }

        [Fact]
        public void AFightingAlarmIntervalAboveAByteComesBackInTheSettings()
        {
            frmIVSSetup dlg = new frmIVSSetup(CIVSDefinations.ParsingDefinations(new byte[] { 1, 0x0C, 0, 0, 0, 0 }, 0));
            using (dlg)
            {
                dlg.CloneCurrentDetections(new CIVSCurrentDetections(new byte[] { 0, 1, (byte)IVSTypes.Fighting }, 0));
                dlg.Show();
                Application.DoEvents();
                ((NumericUpDown)dlg.Controls.Find("nudAlarmInterval", true)[0]).Value = 300;
                // 300 does not fit in a byte, so it is written as two bytes with the high byte
                // first, 1 × 256 + 44, at offsets 5 and 6.
                Assert.Equal(new byte[] { 1, 44 }, new List<byte>(dlg.IVSSettings(IVSTypes.Fighting).ToDescriptorData()).GetRange(5, 2));
            }
        }

        static object[] ToArray(ComboBox.ObjectCollection items)
        {
            // Copies the combo items so they can be compared as an array.
            object[] a = new object[items.Count];
            items.CopyTo(a, 0);
            return a;
        }
    }
}
