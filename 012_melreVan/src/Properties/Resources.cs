/*
 * Loads the images embedded as melreVan.Properties.Resources.<name>.png; each property calls Load,
 * so every get reads the stream again and returns a new Bitmap.
 */
using System.Drawing;
using System.IO;

namespace melreVan.Properties
{
    /// <summary>
    /// The part's images, embedded from Properties/Resources/*.png (blank placeholders).
    /// </summary>
    internal static class Resources
    {
        private static Bitmap Load(string name)
        {
            using (Stream s = typeof(Resources).Assembly.GetManifestResourceStream("melreVan.Properties.Resources." + name + ".png"))
                return new Bitmap(s);
        }

        internal static Bitmap question24 { get { return Load("question24"); } }
        internal static Bitmap car_Icon { get { return Load("car_Icon"); } }
        internal static Bitmap panel_Icon { get { return Load("panel_Icon"); } }
    }
}
