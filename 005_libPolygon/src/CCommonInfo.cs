/*
 * Shared line colours for activated and unactivated lines, in enabled and disabled states.
 */
using System.Drawing;

namespace libPolygon
{
    internal class CCommonInfo
    {
        internal static Color COLOR_ACTIVATED_LINE = Color.Blue,
            COLOR_UNACTIVATED_LINE = Color.White,
            COLOR_DISABLED_ACTIVATED_LINE = Color.DarkBlue,
            COLOR_DISABLED_UNACTIVATED_LINE = Color.Gray;
    }
}
