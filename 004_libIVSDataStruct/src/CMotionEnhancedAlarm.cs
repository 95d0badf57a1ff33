/*
 * Decodes a motion-enhanced alarm descriptor: channel, type and alarm flag. Only for an alarm does
 * it go on to read the ROI index, the ROI rectangle and a byte count of CObjectRectInfo entries,
 * read one after another from the same stream.
 */
#region

using System.Collections.Generic;
using System.Drawing;
using libTools;

#endregion

namespace libIVSDataStruct
{
    /// <summary>
    ///     Motion Enhanced 视频增强分析报警
    /// </summary>
    public class CMotionEnhancedAlarm
    {
        public int channel;
        public IVSTypes ivsType;

        public bool isAlarm = false;
        public int ROI_index;
        public Rectangle ROI_rect = Rectangle.Empty;
        public List<CObjectRectInfo> objectRectInfo = null;

        /// <summary>
        ///     初始化CMotionEnhancedAlarm
        /// </summary>
        /// <param name="descriptorData">描述符数据</param>
        /// <param name="offset">偏移量</param>
        public CMotionEnhancedAlarm(byte[] descriptorData, int offset)
        {
            using (var ms = new BEMemoryStream(descriptorData, offset, descriptorData.Length - offset))
            {
                channel = ms.ReadByte(); // 通道
                ivsType = (IVSTypes) (byte) ms.ReadByte(); // 智能类型

                isAlarm = ms.ReadBoolean(); // 是否报警

                // A cleared alarm stops after the flag, leaving ROI_index 0, ROI_rect empty and
                // objectRectInfo null.
                if (!isAlarm)
                    return;

                ROI_index = ms.ReadByte(); // ROI索引ID

                ROI_rect = ParsingRect(ms); // 解析ROI位置

                objectRectInfo = new List<CObjectRectInfo>();

                var objectRectCnts = (byte) ms.ReadByte(); // 解析数据
                for (var i = 0; i < objectRectCnts; i++)
                    objectRectInfo.Add(new CObjectRectInfo(ivsType, ms));
            }
        }

        internal static Rectangle ParsingRect(BEMemoryStream ms)
        {
            var left = ms.ReadInt16();
            var top = ms.ReadInt16();
            var right = ms.ReadInt16();
            var bottom = ms.ReadInt16();

            // Reads left, top, right and bottom as Int16 values and converts them to a position
            // and size: 10, 20, 110, 70 gives X 10, Y 20, width 100, height 50. CObjectRectInfo
            // also uses this.
            return Rectangle.FromLTRB(left, top, right, bottom);
        }
    }
}
