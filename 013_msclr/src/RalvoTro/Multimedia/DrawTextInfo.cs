/*
 * Holds one text item to draw with its alignment, rectangle and colour.
 */
using System.Drawing;
namespace RalvoTro.Multimedia
{
		//文本描述
		public enum DT_FormatFlag
		{
				/// <summary>
				/// Top and left are zero, so they apply when no other bit is set.
				/// </summary>
				dt_TOP  =  0x00000000,
				dt_VCENTER  =  0x00000004,
				dt_BOTTOM  =  0x00000008,
				dt_CENTER  =  0x00000001,
				dt_LEFT   = 0x00000000,
				dt_RIGHT   = 0x00000002,
		};

		public class  DrawTextInfo
		{
				public string msg;
				public DT_FormatFlag flag;
				public Rectangle rect;
				public Color color;
		}
}
