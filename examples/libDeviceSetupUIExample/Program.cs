using System;
using System.Collections.Generic;
using System.Windows.Forms;
using libDeviceSetupUI;
using libIVSDataStruct;

namespace libDeviceSetupUIExample
{
    /// <summary>
    /// Builds the IVS definitions from a camera's capability message, opens the IVS setup dialog
    /// with Removal as the current detection, and after OK prints each kind's settings as the bytes
    /// sent back to the camera.
    /// </summary>
    static class Program
    {
        [STAThread]
        static void Main()
        {
            // Capability message: count, then per kind: type, vendor, max ROI count, polygon flag, max points.
            byte[] capabilities =
            {
                3,
                (byte)IVSTypes.DetectionZone, (byte)IVSVendors.TX, 4, 1, 8,
                (byte)IVSTypes.Removal, (byte)IVSVendors.TX, 4, 0, 4,
                (byte)IVSTypes.Tampering, (byte)IVSVendors.TX, 0, 0, 0,
            };
            Dictionary<IVSTypes, CIVSDefinations> definations = CIVSDefinations.ParsingDefinations(capabilities, 0);

            using (frmIVSSetup dlg = new frmIVSSetup(definations))
            {
                // Current detections message: channel, count, kinds.
                dlg.CloneCurrentDetections(new CIVSCurrentDetections(new byte[] { 0, 1, (byte)IVSTypes.Removal }, 0));
                Console.WriteLine("Draw a rectangle on the picture, then press OK.");
                if (dlg.ShowDialog() != DialogResult.OK) return;
                foreach (IVSTypes t in definations.Keys)
                {
                    CIVSSettings s = dlg.IVSSettings(t);
                    if (s == null) continue;
                    Console.WriteLine("{0}{1}: {2}", t, dlg.SettingsChanged(t) ? " (changed)" : "", BitConverter.ToString(s.ToDescriptorData()));
                }
            }
        }
    }
}
