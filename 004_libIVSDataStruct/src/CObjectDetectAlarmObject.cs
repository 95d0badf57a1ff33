/*
 * Describes one target from an object-detect alarm: id, confidence, name, group and a suggested
 * label position. Parsing fills these from the extension bytes of a CIVSAlarm target.
 */
#region

using System.Text;
using libTools;

#endregion

namespace libIVSDataStruct
{
    /// <summary>
    /// 目标检测报警后的每个目标定义
    /// </summary>
    public class CObjectDetectAlarmObject
    {
        /// <summary>
        /// 为了避免显示重叠，想要显示的位置
        /// </summary>
        public enum ShowPositions:int
        {
            /// <summary>
            /// 不显示
            /// </summary>
            Hide = 0,
            /// <summary>
            /// 外左上方
            /// </summary>
            Outside_LeftTop = 1,
            /// <summary>
            /// 外左下方
            /// </summary>
            Outside_LeftBottom = 2,
            /// <summary>
            /// 内左上方
            /// </summary>
            Inside_LeftTop = 3
        }

        public byte obj_id = 0;
        public byte confidence = 0;
        public string obj_name = string.Empty;
        /// <summary>
        /// 物体分组编号从1开始, 0表示未分组
        /// </summary>
        public byte group = 0;
        /// <summary>
        /// 给出建议的显示位置【每种显示界面实现各不相同，只需要做相对位置调整即可实现】
        /// </summary>
        public ShowPositions show_pos = ShowPositions.Inside_LeftTop;

        /// <summary>
        /// 解析数据
        /// </summary>
        /// <param name="data"></param>
        public void Parsing(byte[] data)
        {
            using (var ms = new BEMemoryStream(data))
            {
                ms.Encoding = Encoding.Unicode;
                obj_id = (byte)ms.ReadByte();
                confidence = (byte)ms.ReadByte();
                obj_name = ms.ReadStringAndLength();

                // group and show_pos are optional trailing bytes. A payload that ends after the
                // name leaves them at 0 and Inside_LeftTop, or at whatever an earlier Parsing call
                // set on the same object.
                if (ms.Length > ms.Position)
                    group = (byte)ms.ReadByte();

                // Any byte is accepted, so values above 3 become undefined ShowPositions values.
                if (ms.Length > ms.Position)
                    show_pos = (ShowPositions)ms.ReadByte();
            }
        }
    }
}
