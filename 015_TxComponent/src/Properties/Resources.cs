/*
 * Loads the images embedded in this assembly by name. Every property calls Load, which opens the
 * manifest stream again and builds a new Bitmap, so each get returns a separate image object.
 */
using System.Drawing;
using System.IO;

namespace TxComponent.Properties
{
    /// <summary>
    /// The part's images, embedded from Properties/Resources/*.png (blank placeholders).
    /// </summary>
    internal static class Resources
    {
        private static Bitmap Load(string name)
        {
            // The manifest name is the namespace prefix, then the name, then .png; "VBar", for
            // example, maps to TxComponent.Properties.Resources.VBar.png.
            using (Stream s = typeof(Resources).Assembly.GetManifestResourceStream("TxComponent.Properties.Resources." + name + ".png"))
                return new Bitmap(s);
        }

        internal static Bitmap VBar { get { return Load("VBar"); } }
        internal static Bitmap g_PFF { get { return Load("g_PFF"); } }
        internal static Bitmap g_PFB { get { return Load("g_PFB"); } }
        internal static Bitmap g_PF { get { return Load("g_PF"); } }
        internal static Bitmap g_STOP { get { return Load("g_STOP"); } }
        internal static Bitmap g_PAUSE { get { return Load("g_PAUSE"); } }
        internal static Bitmap alarm_Motion { get { return Load("alarm_Motion"); } }
        internal static Bitmap alarm_Sensor { get { return Load("alarm_Sensor"); } }
        internal static Bitmap NoVideo { get { return Load("NoVideo"); } }
    }
}
