/*
 * Describes what is supported for one detection type: its vendor, how many ROIs are allowed,
 * whether ROIs are polygons and how many points each may have. ParsingDefinations reads a count
 * byte followed by that many records of type, vendor, ROI limit, polygon flag and point limit, and
 * returns them keyed by type. CIVSSettings uses this dictionary to accept a type and to size its
 * region list from max_ROI_Count.
 */
using System.Collections.Generic;
using libTools;

namespace libIVSDataStruct
{
    /// <summary>
    /// 描述符IVSDefinations(get)
    /// </summary>
    public class CIVSDefinations
    {
        #region 公共字段
        public IVSTypes detectionType; //探测类型
        public IVSVendors vender; //vender
        public byte max_ROI_Count; //ROI最大个数
        public bool isPolygon; //多边形/asio
        public byte max_Point_Count; //一个ROI最大端点个数(多边：最大端点数留空，手动绘制的形状大小根据端点数来自动调整ROI区的大小。Aiho：最大端点数为4，可绘制自定义矩形形状的ROI区，最大端点等于矩形的四个角)
		#endregion

		#region ctors
        /// <summary>
        /// Builds an entry directly from known limits, without parsing.
        /// </summary>
        public CIVSDefinations(IVSTypes ivsType, IVSVendors ivsVender, byte ROIMax, bool IsPolygon, byte PointMax)
		{
            this.detectionType = ivsType;
            this.vender = ivsVender;
            this.max_ROI_Count = ROIMax;
            this.isPolygon = IsPolygon;
            this.max_Point_Count = PointMax;
		}
        private CIVSDefinations()
        {
        }
        #endregion

        #region pareing
        public static Dictionary<IVSTypes, CIVSDefinations> ParsingDefinations(byte[] descriptorData, int offset)
        {
            Dictionary<IVSTypes, CIVSDefinations> definations = new Dictionary<IVSTypes, CIVSDefinations>();
            using (BEMemoryStream ms = new BEMemoryStream(descriptorData, offset, descriptorData.Length - offset))
            {
                // A single count byte limits the result to 255 records, read back to back with no
                // per-record length.
                int definitionCount = ms.ReadByte();
                for (int i = 0; i < definitionCount; i++)
                {
                    CIVSDefinations definition = new CIVSDefinations();
                    definition.detectionType = (IVSTypes)(byte)ms.ReadByte();
                    definition.vender = (IVSVendors)(byte)ms.ReadByte();
                    definition.max_ROI_Count = (byte)ms.ReadByte();
                    definition.isPolygon = ms.ReadBoolean(BEMemoryStream.ReadBooleanModes.BE);
                    definition.max_Point_Count = (byte)ms.ReadByte();
                    // Dictionary.Add throws ArgumentException if the same type appears twice, so
                    // each type must occur only once in the data.
                    definations.Add(definition.detectionType, definition);
                }
            }
            return definations;
        }
        #endregion
    }
}
