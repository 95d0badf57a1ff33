/*
 * Decodes one alarm descriptor into public fields: a channel byte and a type byte, then a layout
 * that depends on the type. Region types carry a polygon, an image and an extension field that
 * decides isAlarm. Tampering and Fighting carry only a flag, and PeopleCounting carries two
 * counts. Fall, Loitering and ObjectDetect carry a flag and, when it is set, a polygon plus a list
 * of targets. Types with no case, such as Flame or Tripwire, leave every field after ivsType at
 * its default, so isAlarm stays false.
 */
#region

using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using libTools;

#endregion

namespace libIVSDataStruct
{
    /// <summary>
    ///     Motion Enhance 报警全局类
    /// </summary>
    public class CIVSAlarm : EventArgs
    {
        public int channel = 0; // 通道
        public byte ROI_index = 0; // ROI对象索引
        public byte[] image = null;
        public bool isAlarm = false;
        public IVSTypes ivsType;
        public CLPRInfo LPRInfo = null;
        public List<CIVSROIAlarmObject> objectInfo = new List<CIVSROIAlarmObject>(); //ObjectDetect报警的目标数据集合
        public List<Point> Points = null;
        public int PeopleCountingNumber = 0; // 人员流量计数报警的数值
        public int opposite_number = 0;      // 对向流量计数   

        /// <summary>
        ///     解析报警消息
        /// </summary>
        /// <param name="descriptorData"></param>
        /// <param name="offset"></param>
        /// <param name="descriptorLength"></param>
        public CIVSAlarm(byte[] descriptorData, int offset, int descriptorLength)
        {
            // The stream covers descriptorLength - offset bytes from offset, so descriptorLength
            // acts as an end position in descriptorData. The two-argument constructor passes the
            // array length so the rest of the array is parsed.
            using (var ms = new BEMemoryStream(descriptorData, offset, descriptorLength - offset))
            {
                channel = ms.ReadByte(); // 通道
                ivsType = (IVSTypes) (byte) ms.ReadByte(); // 智能类型

                switch (ivsType)
                {

                    case IVSTypes.DetectionZone:
                    case IVSTypes.Abandon:
                    case IVSTypes.Removal:
                    case IVSTypes.Face:
                    case IVSTypes.LPR:
                    case IVSTypes.Occupied:
                        // Example for this branch: ROI 3 with 2 points uses the ROI byte, a count
                        // byte of 2 and four Int32 coordinates. Then come the image length, the
                        // image bytes, the extension length and the extension bytes.
                        ROI_index = (byte) ms.ReadByte(); // ROI索引ID

                        var Ponit_num = (byte) ms.ReadByte(); // 多边型控制点数量

                        Points = new List<Point>();
                        for (var i = 0; i < Ponit_num; i++)
                        {
                            var p_X = ms.ReadInt32(); // Point X轴
                            var p_Y = ms.ReadInt32(); // Point Y轴

                            Points.Add(new Point(p_X, p_Y));
                        }

                        int imagebytelen = ms.ReadInt32(); // 解析图片数据信息
                        // The length is compared with the bytes left before allocating, so an
                        // oversized value raises InvalidDataException. A zero or negative length
                        // leaves image null.
                        if (imagebytelen > ms.Length - ms.Position)
                            throw new InvalidDataException("图片数据长度超出消息长度");
                        if (imagebytelen > 0)
                        {
                            image = new byte[imagebytelen];
                            ms.Read(image, 0, image.Length);
                        }

                        byte buflen = (byte) ms.ReadByte();
                        // A byte cannot be negative, so this stops only on an empty extension,
                        // leaving isAlarm false and LPRInfo null.
                        if (buflen <= 0)
                            break;

                        byte[] extendbuf = new byte[buflen]; // 扩展字段
                        ms.Read(extendbuf, 0, extendbuf.Length);

                        // For LPR the extension is a CLPRInfo payload, and an empty plate string
                        // counts as no alarm. For the other region types only the first extension
                        // byte matters, with nonzero meaning an alarm.
                        if (ivsType == IVSTypes.LPR)
                        {
                            LPRInfo = new CLPRInfo(extendbuf);
                            isAlarm = !string.IsNullOrEmpty(LPRInfo.LPR_String); // LPR扩展字段为String类型
                        }
                        else
                        {
                            isAlarm = extendbuf[0] > 0;
                        }
                        break;
                    case IVSTypes.Tampering:
                    case IVSTypes.Fighting:
                        // These types carry no ROI index, so ROI_index stays 0 and Points stays
                        // null.
                        isAlarm = ms.ReadBoolean(); // 是否为视频异常告警事件
                        break;
                    case IVSTypes.PeopleCounting:
                        // PeopleCounting never sets isAlarm; it only carries the two counts.
                        PeopleCountingNumber = ms.ReadInt32();  // 人员计数
                        opposite_number = ms.ReadInt32();
                        break;
                    case IVSTypes.Fall:
                    case IVSTypes.Loitering:
                    case IVSTypes.ObjectDetect:
                        ROI_index = (byte)ms.ReadByte(); // ROI索引ID
                        isAlarm = ms.ReadBoolean(); // 是否为跌倒异常告警事件
                        // A cleared flag ends the message, so Points stays null and objectInfo
                        // stays the empty list from the field initializer.
                        if (!isAlarm)
                            break;
                        var pointscount = (byte)ms.ReadByte(); // 多边型控制点数量

                        Points = new List<Point>();
                        for (var i = 0; i < pointscount; i++)
                        {
                            var p_X = ms.ReadInt32(); // Point X轴
                            var p_Y = ms.ReadInt32(); // Point Y轴

                            Points.Add(new Point(p_X, p_Y));
                        }
                        //--目标列表--
                        var objectcount = (byte)ms.ReadByte(); // 目标数

                        objectInfo = new List<CIVSROIAlarmObject>();

                        // Each target takes the message's ROI index, its own polygon and an
                        // optional image, read with the same length check as the region image.
                        for (var c = 0; c < objectcount; c++)
                        {
                            CIVSROIAlarmObject o = new CIVSROIAlarmObject(ROI_index);
                            objectInfo.Add(o);

                            pointscount = (byte)ms.ReadByte(); // 多边型控制点数量

                            for (var i = 0; i < pointscount; i++)
                            {
                                var p_X = ms.ReadInt32(); // Point X轴
                                var p_Y = ms.ReadInt32(); // Point Y轴

                                o.Points.Add(new Point(p_X, p_Y));
                            }

                            int objimagebytelen = ms.ReadInt32(); // 解析图片数据信息
                            if (objimagebytelen > ms.Length - ms.Position)
                                throw new InvalidDataException("图片数据长度超出消息长度");
                            if (objimagebytelen > 0)
                            {
                                o.image = new byte[objimagebytelen];
                                ms.Read(o.image, 0, o.image.Length);
                            }

                            var extendbuflen = (byte)ms.ReadByte(); // 附带属性长度
                            // The extension is read whenever present so the stream stays aligned
                            // for the next target, including for Fall, whose extension is not
                            // used.
                            if (extendbuflen > 0)
                            {
                                byte[] extendbuffer = new byte[extendbuflen];
                                ms.Read(extendbuffer, 0, extendbuffer.Length);

                                //类型 remove(遗弃) 或 loitering（长时间滞留）
                                switch (ivsType)
                                {
                                    case IVSTypes.Loitering:
                                        // Only the first extension byte is used; values other than
                                        // 1 and 2 are kept as undefined enum values.
                                        o.type = (CIVSROIAlarmObject.LoiteringTypes)extendbuffer[0];
                                        break;
                                    case IVSTypes.ObjectDetect:
                                        o.objectDetect.Parsing(extendbuffer);
                                        break;
                                }
                            }
                        }
                        break;
                }
            }
        }

        /// <summary>
        ///     解析报警数据
        /// </summary>
        /// <param name="descriptorData"></param>
        /// <param name="offset"></param>
        public CIVSAlarm(byte[] descriptorData, int offset) : this(descriptorData, offset, descriptorData.Length)
        {
        }
    }
}
