using System.Collections.Generic;
using System.Drawing;
using libTools;

namespace libIVSDataStruct
{
    /// <summary>
    /// ROI报警附带的对象
    /// </summary>
    public class CIVSROIAlarmObject
    {
        /// <summary>
        /// 类型 remove(遗弃) 或 loitering（长时间滞留）
        /// </summary>
        public enum LoiteringTypes : byte
        {
            /// <summary>
            /// Read from the first extension byte of a Loitering object; any other value is still
            /// cast and kept.
            /// </summary>
            abandon = 1,
            loitering = 2
        }

        /// <summary>
        /// ROI编号
        /// </summary>
        public int roiIndex;
        /// <summary>
        /// 目标图片
        /// </summary>
        public byte[] image;
        /// <summary>
        /// 类型 remove(遗弃) 或 loitering（长时间滞留）
        /// </summary>
        public LoiteringTypes type;
        /// <summary>
        /// 目标 折线坐标点集
        /// </summary>
        public List<Point> Points = new List<Point>();

        /// <summary>
        /// Filled only for ObjectDetect alarms; for other types it keeps its defaults.
        /// </summary>
        public CObjectDetectAlarmObject objectDetect = new CObjectDetectAlarmObject();

        /// <summary>
        /// 初始化
        /// </summary>
        /// <param name="ROIIndex"></param>
        internal CIVSROIAlarmObject(int ROIIndex)
        {
            // Objects take the ROI index of the alarm message that carries them.
            roiIndex = ROIIndex;
        }
    }
}
