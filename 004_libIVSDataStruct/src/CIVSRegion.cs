/*
 * Holds one region of interest: its outline points, enabled flag and sensitivity, plus fields that
 * only some detection types read or write, such as loitering seconds, the occupied filter and
 * algorithm parameters, and the flame settings. The has* flags record which optional trailing
 * fields were present when CIVSSettings parsed the region. CIVSSettings writes those fields back
 * only when the flag is set.
 */
using System.Collections.Generic;
using System.Drawing;
using libTools;

namespace libIVSDataStruct
{
    public class CIVSRegion : System.ICloneable
    {
        /// <summary>
        /// These assignments override the field initializers, so a new region starts enabled.
        /// </summary>
        public CIVSRegion()
        {
            enabled = true;
            sensitivity = 1;
            Points = new List<System.Drawing.Point>();
        }

        public byte sensitivity = 1;
        public List<System.Drawing.Point> Points = null;
        public bool enabled = false;

        //Loitering
        public int seconds = 30;

        //Occupied
        public byte currentValue = 0;
        public byte filter = 0;
        public bool hasNameSettings = false;
        public string name = string.Empty;
        //>=IVS_V12版本的info(1Byte) + 算法参数(6Byte) + 名称长度(1Byte) + 名称
        public bool hasAlgorithmParameters = false;
        public byte complex = 100;
        public byte car_front = 100;
        public byte licenseplate = 100;
        public byte wheel = 100;
        public byte background = 100;
        //>=IVS_V13版本新增最大占用数
        public bool hasOccupiedNum = false;
        public byte occupied_num = 1;

        //Flame
        public bool fire_enable = true;
        public bool smoke_enable = true;
        public FlameRules fireRule = FlameRules.AND;
        public FlameRules smokeRule = FlameRules.AND;
        public byte DNNSenseVal = 4;
        public byte DWTSenseVal = 4;

        #region ICloneable Members

        public object Clone()
        {
            // Copies by serializing this region with CSerializer and deserializing the result into
            // a new object.
            return CSerializer.Deserialize<CIVSRegion>(CSerializer.Serialize(this));
        }

        #endregion
    }

}
