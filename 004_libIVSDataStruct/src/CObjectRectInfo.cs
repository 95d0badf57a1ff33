/*
 * Describes one object in a motion-enhanced alarm: its rectangle, an optional image and
 * type-specific extension values. The stream constructor reads these in order from the shared
 * alarm stream. CMotionEnhancedAlarm calls it once per object, so each call must consume exactly
 * its own bytes.
 */
#region

using System.Drawing;
using System.IO;
using libTools;

#endregion

namespace libIVSDataStruct
{
    /// <summary>
    ///     区域对象
    /// </summary>
    public class CObjectRectInfo
    {
        /// <summary>
        ///     火焰ROI类型
        /// </summary>
        public enum FlameROITypes : byte
        {
            Flame = 0,
            Smoke = 1
        }

        public IVSTypes ivsType; // TX定义的IVS类型

        public Rectangle objectRect = Rectangle.Empty; // 区域位置

        public byte[] objectImage = null; // 区域对象图片数据

        // 扩展定义
        public bool isMask = false; // 口罩
        public FlameROITypes flameType = FlameROITypes.Flame; // 火焰警告类型

        /// <summary>
        ///     初始化CObjectRectInfo
        /// </summary>
        /// <param name="IVSType"></param>
        /// <param name="ms"></param>
        internal CObjectRectInfo(IVSTypes IVSType, BEMemoryStream ms)
        {
            ivsType = IVSType;
            objectRect = CMotionEnhancedAlarm.ParsingRect(ms); // 解析Rect

            int imagebytelen = ms.ReadInt32(); // 解析图片数据信息
            // The length is compared with the bytes remaining before allocating; a zero or
            // negative length leaves objectImage null.
            if (imagebytelen > ms.Length - ms.Position)
                throw new InvalidDataException("图片数据长度超出消息长度");
            if (imagebytelen > 0)
            {
                objectImage = new byte[imagebytelen];
                ms.Read(objectImage, 0, objectImage.Length);
            }

            var extlen = (byte) ms.ReadByte(); // 解析扩展字段
            if (extlen > 0)
            {
                var extbuffer = new byte[extlen];
                // The extension is read for every type so the stream ends up at the next object;
                // only Face and Flame use its first byte.
                ms.Read(extbuffer, 0, extbuffer.Length);

                switch (ivsType)
                {
                    case IVSTypes.Face: // 口罩检测
                        // Any nonzero first byte means a mask was detected.
                        isMask = extbuffer[0] > 0;
                        break;
                    case IVSTypes.Flame: // 火焰检测
                        flameType = (FlameROITypes) extbuffer[0];
                        break;
                }
            }
        }

        /// <summary>
        ///     构造函数
        /// </summary>
        /// <param name="IVSType"></param>
        public CObjectRectInfo(IVSTypes IVSType)
        {
            ivsType = IVSType;
        }
    }
}
