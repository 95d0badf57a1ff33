/*
 * Parses, edits and re-encodes the settings descriptor for one IVS type on one channel. The layout
 * is channel, type, enabled flag and ROI count. Each ROI then has an index, a point list and a
 * length-prefixed parameter block whose fields depend on the type, and a type-specific trailer
 * follows. Parsing needs a definitions dictionary: an unknown type stops with isValid false, and a
 * known one pre-fills Regions to max_ROI_Count so that ROI records overwrite slots by index. Some
 * incoming values are clamped to the ranges below. ToDescriptorData writes the same layout, and
 * Clone round-trips through it.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using libTools;

namespace libIVSDataStruct
{
    /// <summary>
    /// 描述符SetIVSSettings(set/get)
    /// </summary>
    public class CIVSSettings : ICloneable
    {
        #region 敏感度区间

        /// <summary>
        /// Inclusive ranges and defaults. Where the parser checks a value, it clamps it to a MIN
        /// and MAX pair from here.
        /// </summary>
        public const byte REMOVAL_SENSITIVITY_MIN = 0x01;
        public const byte REMOVAL_SENSITIVITY_MAX = 0x05;
        public const byte REMOVAL_SENSITIVITY_DEF = 0x03;

        public const byte TAMPERING_SENSITIVITY_MIN = 0x01;
        public const byte TAMPERING_SENSITIVITY_MAX = 0x0A;
        public const byte TAMPERING_SENSITIVITY_DEF = 0x05;

        public const byte PEOPLECOUNTING_PARALLEL_NUM_MIN = 0x1;
        public const byte PEOPLECOUNTING_PARALLEL_NUM_MAX = 0x5;
        public const byte PEOPLECOUNTING_PARALLEL_NUM_DEF = 0x3;

        public const byte FIGHTING_SENSITIVITY_MIN = 0x01;
        public const byte FIGHTING_SENSITIVITY_MAX = 0x0A;
        public const byte FIGHTING_SENSITIVITY_DEF = 0x05;

        /// <summary>
        /// The interval and height ranges are 16-bit, like the two UInt16 fields in the Fighting
        /// trailer.
        /// </summary>
        public const ushort FIGHTING_ALARM_INTERVAL_MIN = 0x01;
        public const ushort FIGHTING_ALARM_INTERVAL_MAX = 0x258;
        public const ushort FIGHTING_ALARM_INTERVAL_DEF = 0x05;

        public const ushort FIGHTING_HUMAN_HEIGHT_MIN = 0;
        public const ushort FIGHTING_HUMAN_HEIGHT_MAX = 120;
        public const ushort FIGHTING_HUMAN_HEIGHT_DEF = 60;

        public const byte FALL_SENSITIVITY_MIN = 0x01;
        public const byte FALL_SENSITIVITY_MAX = 0x05;
        public const byte FALL_SENSITIVITY_DEF = 0x03;

        public const byte LOITERING_SENSITIVITY_MIN = 0x01;
        public const byte LOITERING_SENSITIVITY_MAX = 0x05;
        public const byte LOITERING_SENSITIVITY_DEF = 0x04;
        public const int LOITERING_SECONDS_MIN = 0;
        public const int LOITERING_SECONDS_MAX = 900;
        public const int LOITERING_SECONDS_DEF = 30;

        /// <summary>
        /// For Occupied, the threshold is stored in the region's sensitivity field. Its range is
        /// the whole byte, so clamping never changes it.
        /// </summary>
        public const byte OCCUPIED_THRESHOLD_MIN = 0x00;
        public const byte OCCUPIED_THRESHOLD_MAX = 0xFF;
        public const byte OCCUPIED_THRESHOLD_DEF = 0x46;
        public const byte OCCUPIED_FILTER_MIN = 0x00;
        public const byte OCCUPIED_FILTER_MAX = 0x05; 
        public const byte OCCUPIED_FILTER_DEF = 0x00;
        /// <summary>
        /// Applies to each of the five occupied algorithm parameters; 0x64 equals the default of
        /// 100 those fields get in CIVSRegion.
        /// </summary>
        public const byte OCCUPIED_ALGORITHM_PARA_MIN = 0x00;
        public const byte OCCUPIED_ALGORITHM_PARA_MAX = 0x64;

        public const byte OCCUPIED_NUM_MIN = 0x01;
        public const byte OCCUPIED_NUM_MAX = 0x0A;
        public const byte OCCUPIED_NUM_DEF = 0x01;

        public const byte FLAME_DNN_MIN = 0x01;
        public const byte FLAME_DNN_MAX = 0x05;
        public const byte FLAME_DNN_DEF = 0x04;

        public const byte FLAME_DWT_MIN = 0x01;
        public const byte FLAME_DWT_MAX = 0x05;
        public const byte FLAME_DWT_DEF = 0x04;
        #endregion

        #region Clone

        /// <summary>
        /// The copy is re-parsed from this object's own encoding, with a one-entry dictionary for
        /// its type. If defination is null the dictionary is empty, so the copy comes back with
        /// isValid false, no regions and only channel and type set.
        /// </summary>
        public object Clone()
        {
            Dictionary<IVSTypes, CIVSDefinations> temp_definations = new Dictionary<IVSTypes, CIVSDefinations>();
            if (this.defination != null)
                temp_definations.Add(this.ivsType, this.defination);
            byte[] data = this.ToDescriptorData();
            return new CIVSSettings(temp_definations, data, 0, data.Length);
        }

        #endregion

        #region Public method

        /// <summary>
        /// Returns the 1-based region number, or "name(number)" when that region has a non-empty
        /// name. Index 0 named "Gate" gives "Gate(1)"; an unnamed or out-of-range index 4 gives
        /// "5".
        /// </summary>
        public string GetRegionNameDisplayText(int regionIndex)
        {
            string answer = (regionIndex + 1).ToString();

            if (null == Regions) return answer;
            if (regionIndex < 0) return answer;
            if (regionIndex >= Regions.Count) return answer;

            CIVSRegion region = Regions[regionIndex];
            if (!region.hasNameSettings || string.IsNullOrEmpty(region.name)) return answer;

            return string.Format("{0}({1})", region.name, regionIndex + 1);
        }

        /// <summary>
        /// Held as an int but encoded as one byte, so only its low 8 bits survive ToDescriptorData.
        /// </summary>
        public int channel;
        public IVSTypes ivsType;
        /// <summary>
        /// InitRegions and AddEmptyROI read max_ROI_Count from this, so it must be set before
        /// either runs.
        /// </summary>
        public CIVSDefinations defination = null;
        public bool enabled = true;
        public List<CIVSRegion> Regions = new List<CIVSRegion>(); //regions

        public int block_width;
        public int block_height;
        /// <summary>
        /// The parser sets this to whether the type was in the definitions dictionary; the other
        /// constructors leave it false.
        /// </summary>
        public bool isValid = false;

        /// <summary>
        /// Value for the Tampering trailer; the default equals TAMPERING_SENSITIVITY_DEF.
        /// </summary>
        public byte cameraTamperingSensitivity = 0x05;
        public byte parallel_num = PEOPLECOUNTING_PARALLEL_NUM_DEF;

        public byte fightingSensitivity = FIGHTING_SENSITIVITY_DEF;
        public ushort fightingAlarmInterval = FIGHTING_ALARM_INTERVAL_DEF;
        public ushort fightingHumanHeight = FIGHTING_HUMAN_HEIGHT_DEF;
        
        /// <summary>
        /// LPR calibration box, carried in the trailer as four 16-bit edges.
        /// </summary>
        public Rectangle calibrate_rect = Rectangle.Empty;
        public bool isCalibrateRectSizeEditable = false;

        #endregion
        #region ctors

        private CIVSSettings() { }

        /// <summary>
        /// Parses dataLength bytes from offset. The definitions must contain the encoded type, or
        /// the object stays invalid with no regions.
        /// </summary>
        public CIVSSettings(Dictionary<IVSTypes, CIVSDefinations> definations, byte[] descriptorData, int offset, int dataLength)
        {
            using (BEMemoryStream ms = new BEMemoryStream(descriptorData, offset, dataLength))
            {
                ParsingDescriptorData(definations, ms);
            }
        }

        #endregion

        #region Constructor + InitRegions

        /// <summary>
        /// Builds default settings for editing. Regions gets max_ROI_Count empty regions with
        /// per-type defaults from AddEmptyROI, and def must not be null.
        /// </summary>
        public CIVSSettings(IVSTypes IVSType, CIVSDefinations def)
        {
            defination = def;
            this.ivsType = IVSType;
            enabled = true;
            InitRegions();
        }

        /// <summary>
        /// Replaces any existing list, so calling it discards parsed or edited regions.
        /// </summary>
        private void InitRegions()
        {
            Regions = new List<CIVSRegion>();
            for (int i = 0; i < defination.max_ROI_Count; i++)
                AddEmptyROI();
        }

        #endregion

        #region Regional parameters parsing

        private void ParsingROIParameters_DetectionZone(BEMemoryStream ms_roi_para, CIVSRegion region)
        {
            region.enabled = ms_roi_para.ReadBoolean();
        }

        private void ParsingROIParameters_Abandon(BEMemoryStream ms_roi_para, CIVSRegion region)
        {
            region.enabled = ms_roi_para.ReadBoolean();
        }

        /// <summary>
        /// Each ROI parser reads from a stream bounded by its parameter block. When Position
        /// reaches Length, the block was shorter and later fields keep their CIVSRegion defaults. A
        /// one-byte block here sets only the sensitivity, clamped to 1..5.
        /// </summary>
        private void ParsingROIParameters_Removal(BEMemoryStream ms_roi_para, CIVSRegion region)
        {
            region.sensitivity = (byte)ms_roi_para.ReadByte();
            CheckSensitivity(ivsType, ref region.sensitivity);

            if (ms_roi_para.Position >= ms_roi_para.Length) return;
            region.enabled = (ms_roi_para.ReadBoolean());
        }

        /// <summary>
        /// A name is read only when bytes remain after the enabled flag. hasNameSettings records
        /// this so the writer sends the name again.
        /// </summary>
        private void ParsingROIParameters_LPR(BEMemoryStream ms_roi_para, CIVSRegion region)
        {
            region.enabled = (ms_roi_para.ReadBoolean());
            if (ms_roi_para.Position >= ms_roi_para.Length) return;
            region.hasNameSettings = true;
            region.name = ms_roi_para.ReadStringAndLength();
        }

        /// <summary>
        /// Reads all six fields without checking the remaining length; both sense values are
        /// clamped to 1..5.
        /// </summary>
        private void ParsingROIParameters_Flame(BEMemoryStream ms_roi_para, CIVSRegion region)
        {
            region.fire_enable = ms_roi_para.ReadBoolean();
            region.smoke_enable = ms_roi_para.ReadBoolean();
            region.fireRule = (FlameRules)(byte)ms_roi_para.ReadByte();
            region.smokeRule = (FlameRules)(byte)ms_roi_para.ReadByte();

            region.DNNSenseVal = (byte)ms_roi_para.ReadByte(); //@2022-08-23 Flame
            CheckAndSetValue(ref region.DNNSenseVal, FLAME_DNN_MIN, FLAME_DNN_MAX);
            region.DWTSenseVal = (byte)ms_roi_para.ReadByte(); //@2022-08-23 Flame
            CheckAndSetValue(ref region.DWTSenseVal, FLAME_DWT_MIN, FLAME_DWT_MAX);
        }

        private void ParsingROIParameters_Fall(BEMemoryStream ms_roi_para, CIVSRegion region)
        {
            region.sensitivity = (byte)ms_roi_para.ReadByte();
            CheckSensitivity(ivsType, ref region.sensitivity);

            if (ms_roi_para.Position >= ms_roi_para.Length) return;
            region.enabled = (ms_roi_para.ReadBoolean());
        }

        /// <summary>
        /// seconds is a 4-byte integer clamped to 0..900, so 1200 becomes 900 and -5 becomes 0. The
        /// enabled flag is optional.
        /// </summary>
        private void ParsingROIParameters_Loitering(BEMemoryStream ms_roi_para, CIVSRegion region)
        {
            region.sensitivity = (byte)ms_roi_para.ReadByte();
            CheckSensitivity(ivsType, ref region.sensitivity);

            region.seconds = ms_roi_para.ReadInt32();
            CheckAndSetValue(ref region.seconds, LOITERING_SECONDS_MIN, LOITERING_SECONDS_MAX);

            if (ms_roi_para.Position >= ms_roi_para.Length) return;
            region.enabled = (ms_roi_para.ReadBoolean());
        }

        /// <summary>
        /// Fields are optional from the enabled flag onward and must appear in this order. Each
        /// group that is present sets its has* flag. Examples: a filter of 9 becomes 5, an
        /// algorithm parameter of 150 becomes 100, and an occupied_num of 0 becomes 1.
        /// </summary>
        private void ParsingROIParameters_Occupied(BEMemoryStream ms_roi_para, CIVSRegion region)
        {
            region.sensitivity = (byte)ms_roi_para.ReadByte();
            CheckSensitivity(ivsType, ref region.sensitivity);

            if (ms_roi_para.Position >= ms_roi_para.Length) return;
            region.enabled = (ms_roi_para.ReadBoolean());

            if (ms_roi_para.Position >= ms_roi_para.Length) return;
            region.filter = (byte)ms_roi_para.ReadByte();
            CheckAndSetValue(ref region.filter, OCCUPIED_FILTER_MIN, OCCUPIED_FILTER_MAX);

            // Any remaining byte marks the algorithm parameters as present, and all five are then
            // read.
            if (ms_roi_para.Position >= ms_roi_para.Length) return;
            region.hasAlgorithmParameters = true;
            region.complex = (byte)ms_roi_para.ReadByte();
            region.car_front = (byte)ms_roi_para.ReadByte();
            region.licenseplate = (byte)ms_roi_para.ReadByte();
            region.wheel = (byte)ms_roi_para.ReadByte();
            region.background = (byte)ms_roi_para.ReadByte();
            CheckAndSetValue(ref region.complex, OCCUPIED_ALGORITHM_PARA_MIN, OCCUPIED_ALGORITHM_PARA_MAX);
            CheckAndSetValue(ref region.car_front, OCCUPIED_ALGORITHM_PARA_MIN, OCCUPIED_ALGORITHM_PARA_MAX);
            CheckAndSetValue(ref region.licenseplate, OCCUPIED_ALGORITHM_PARA_MIN, OCCUPIED_ALGORITHM_PARA_MAX);
            CheckAndSetValue(ref region.wheel, OCCUPIED_ALGORITHM_PARA_MIN, OCCUPIED_ALGORITHM_PARA_MAX);
            CheckAndSetValue(ref region.background, OCCUPIED_ALGORITHM_PARA_MIN, OCCUPIED_ALGORITHM_PARA_MAX);

            if (ms_roi_para.Position >= ms_roi_para.Length) return;
            region.hasNameSettings = true;
            region.name = ms_roi_para.ReadStringAndLength();

            if (ms_roi_para.Position >= ms_roi_para.Length) return;
            region.hasOccupiedNum = true;
            region.occupied_num = (byte)ms_roi_para.ReadByte();
            CheckAndSetValue(ref region.occupied_num, OCCUPIED_NUM_MIN, OCCUPIED_NUM_MAX);
        }
        #endregion

        #region Regional parameters writing

        /// <summary>
        /// Returns the type's parameter block. Face, Tampering and types with no case, such as
        /// PeopleCounting and Fighting, give an empty array. That array is written as length 0,
        /// which the parser skips.
        /// </summary>
        private byte[] GetROIParameters(CIVSRegion region)
        {
            using (BEMemoryStream ms_roi_para = new BEMemoryStream())
            {
                switch (ivsType)
                {
                    case IVSTypes.DetectionZone:
                        WriteROIParameters_DetectionZone(region, ms_roi_para);
                        break;
                    case IVSTypes.Abandon:
                        WriteROIParameters_Abandon(region, ms_roi_para);
                        break;
                    case IVSTypes.Removal:
                        WriteROIParameters_Removal(region, ms_roi_para);
                        break;
                    case IVSTypes.LPR:
                        WriteROIParameters_LPR(region, ms_roi_para);
                        break;
                    case IVSTypes.Fall:
                        WriteROIParameters_Fall(region, ms_roi_para);
                        break;
                    case IVSTypes.Loitering:
                        WriteROIParameters_Loitering(region, ms_roi_para);
                        break;
                    case IVSTypes.Occupied:
                        WriteROIParameters_Occupied(region, ms_roi_para);
                        break;
                    case IVSTypes.Flame:
                        WriteROIParameters_Flame(region, ms_roi_para);
                        break;
                    case IVSTypes.Face:
                        break;
                    case IVSTypes.Tampering:
                        break;
                }

                return ms_roi_para.ToArray();
            }
        }

        private void WriteROIParameters_DetectionZone(CIVSRegion region, BEMemoryStream ms_roi_para)
        {
            ms_roi_para.WriteBoolean(region.enabled);
        }

        private void WriteROIParameters_Abandon(CIVSRegion region, BEMemoryStream ms_roi_para)
        {
            ms_roi_para.WriteBoolean(region.enabled);
        }

        private void WriteROIParameters_Removal(CIVSRegion region, BEMemoryStream ms_roi_para)
        {
            ms_roi_para.WriteByte(region.sensitivity);
            ms_roi_para.WriteBoolean(region.enabled);
        }

        /// <summary>
        /// The name is sent only when the region has one, matching the parser's optional trailing
        /// name.
        /// </summary>
        private void WriteROIParameters_LPR(CIVSRegion region, BEMemoryStream ms_roi_para)
        {
            ms_roi_para.WriteBoolean(region.enabled);
            if (!region.hasNameSettings) return;
            ms_roi_para.WriteStringWithLength(region.name);
        }

        private void WriteROIParameters_Flame(CIVSRegion region, BEMemoryStream ms_roi_para)
        {
            ms_roi_para.WriteBoolean(region.fire_enable);
            ms_roi_para.WriteBoolean(region.smoke_enable);
            ms_roi_para.WriteByte((byte)region.fireRule);
            ms_roi_para.WriteByte((byte)region.smokeRule);

            ms_roi_para.WriteByte(region.DNNSenseVal); //@2022-08-23 Flame
            ms_roi_para.WriteByte(region.DWTSenseVal); //@2022-08-23 Flame
        }

        private void WriteROIParameters_Fall(CIVSRegion region, BEMemoryStream ms_roi_para)
        {
            ms_roi_para.WriteByte(region.sensitivity);
            ms_roi_para.WriteBoolean(region.enabled);
        }

        /// <summary>
        /// Same order the parser reads: sensitivity, 4-byte seconds, then enabled.
        /// </summary>
        private void WriteROIParameters_Loitering(CIVSRegion region, BEMemoryStream ms_roi_para)
        {
            ms_roi_para.WriteByte(region.sensitivity);
            ms_roi_para.WriteInt32(region.seconds);
            ms_roi_para.WriteBoolean(region.enabled);
        }

        /// <summary>
        /// The optional groups are nested because the parser reads them by position. A name is sent
        /// only after the algorithm parameters, and occupied_num only after a name. A region with
        /// hasOccupiedNum set but no name therefore has no occupied_num in its encoding.
        /// </summary>
        private void WriteROIParameters_Occupied(CIVSRegion region, BEMemoryStream ms_roi_para)
        {
            ms_roi_para.WriteByte(region.sensitivity);
            ms_roi_para.WriteBoolean(region.enabled);
            ms_roi_para.WriteByte(region.filter);
            if (!region.hasAlgorithmParameters) return;
            ms_roi_para.WriteByte(region.complex);
            ms_roi_para.WriteByte(region.car_front);
            ms_roi_para.WriteByte(region.licenseplate);
            ms_roi_para.WriteByte(region.wheel);
            ms_roi_para.WriteByte(region.background);
            if (!region.hasNameSettings) return;
            ms_roi_para.WriteStringWithLength(region.name);
            if (!region.hasOccupiedNum) return;
            ms_roi_para.WriteByte(region.occupied_num);
        }
        #endregion

        #region Parsing and creating

        protected void ParsingDescriptorData(Dictionary<IVSTypes, CIVSDefinations> definations, BEMemoryStream ms)
        {
            channel = ms.ReadByte();    /*1:Channel*/
            ivsType = (IVSTypes)(byte)ms.ReadByte();/*1:ivsType*/
            // Unknown types leave isValid false and stop parsing, so Regions stays empty for them.
            isValid = definations.ContainsKey(ivsType);
            if (!isValid) return;

            defination = definations[ivsType];
            // Regions is pre-filled before the ROI loop so each record can replace the slot at its
            // index. Slots with no record keep the defaults from AddEmptyROI.
            InitRegions();
            // The enabled byte is read so the next read lands on the ROI count. The value is then
            // replaced with true, so parsed settings are always enabled.
            enabled = ms.ReadBoolean(BEMemoryStream.ReadBooleanModes.BE); /*1:Enabled or not*/
            enabled = true;
            byte num_of_ROI = (byte)ms.ReadByte(); /*1:ROI-Count*/
            for (int region_index = 0; region_index < num_of_ROI; region_index++)
            {
                // More records than slots ends the ROI loop with a console warning.
                if (Regions.Count < region_index + 1)
                {
                    Console.WriteLine("Warring! type: {0}, region Index = {1}, num_of_ROI = {2}, Regions.Count = {3}", ivsType, region_index, num_of_ROI, Regions.Count);
                    break;
                }
                CIVSRegion region = new CIVSRegion();
                byte ROI_Index = (byte)ms.ReadByte(); /*1:index for the ROI*/
                // A mismatch is only logged. The record still goes to slot ROI_Index, so records
                // may arrive out of order.
                if (ROI_Index != region_index)
                {
                    Console.WriteLine("Warring! type: {0}, ROI_Index = {1}, region Index = {2}", ivsType, ROI_Index, region_index);
                }
                // An index outside the slots ends the loop, and nothing is stored for it.
                if (ROI_Index >= Regions.Count)
                {
                    Console.WriteLine("Warring! type: {0}, ROI_Index = {1}, num_of_ROI = {2}, Regions.Count = {3}", ivsType, ROI_Index, num_of_ROI, Regions.Count);
                    break;
                }

                // The fresh region replaces the default slot. Per-type defaults from AddEmptyROI,
                // such as the Removal sensitivity of 3, are lost, and fields missing from the
                // block take CIVSRegion defaults instead.
                Regions[ROI_Index] = region;
                // Points are a count byte followed by an X and a Y of four bytes each, so 4 points
                // take 1 + 32 bytes.
                byte num_of_point = (byte)ms.ReadByte(); /*1:Points-Count*/
                for (int point_index = 0; point_index < num_of_point; point_index++)
                {
                    int x = ms.ReadInt32(); /*4:X*/
                    int y = ms.ReadInt32(); /*4:Y*/
                    region.Points.Add(new Point(x, y));
                }

                #region 区域参数

                // The block is copied into its own stream so each per-type parser can see how much
                // was sent and stop at its end. A length of 0 leaves the region at its defaults.
                byte parameters_len = (byte)ms.ReadByte(); /*1:Length of parameter*/
                if (parameters_len > 0)
                {
                    byte[] data_roi_para = new byte[parameters_len];
                    ms.Read(data_roi_para, 0, data_roi_para.Length);
                    using (BEMemoryStream ms_roi_para = new BEMemoryStream(data_roi_para))
                    {
                        switch (ivsType)
                        {
                            case IVSTypes.DetectionZone:
                                ParsingROIParameters_DetectionZone(ms_roi_para, region);
                                break;
                            case IVSTypes.Abandon:
                                ParsingROIParameters_Abandon(ms_roi_para, region);
                                break;
                            case IVSTypes.Removal:
                                ParsingROIParameters_Removal(ms_roi_para, region);
                                break;
                            case IVSTypes.LPR:
                                ParsingROIParameters_LPR(ms_roi_para, region);
                                break;
                            case IVSTypes.Fall:
                                ParsingROIParameters_Fall(ms_roi_para, region);
                                break;
                            case IVSTypes.Loitering:
                                ParsingROIParameters_Loitering(ms_roi_para, region);
                                break;
                            case IVSTypes.Occupied:
                                ParsingROIParameters_Occupied(ms_roi_para, region);
                                break;
                            case IVSTypes.Flame:
                                ParsingROIParameters_Flame(ms_roi_para, region);
                                break;
                            case IVSTypes.Face:
                                break;
                            case IVSTypes.Tampering:
                                break;
                        }

                    }
                }

                #endregion
            }
            // The trailer after the last ROI depends on the type; types not listed here have none.
            switch (ivsType)
            {
                case IVSTypes.DetectionZone:/*4Byte-Width, 4Byte-Height*/
                    block_width = ms.ReadInt32();
                    block_height = ms.ReadInt32();
                    break;
                case IVSTypes.Tampering:
                    // The tampering trailer is optional; when present it is clamped to 1..10.
                    if (ms.Position >= ms.Length) return;
                    cameraTamperingSensitivity = (byte)ms.ReadByte();
                    CheckSensitivity(IVSTypes.Tampering, ref cameraTamperingSensitivity);
                    break;
                case IVSTypes.PeopleCounting:
                    // Clamped to 1..5 inline, so 0 becomes 1 and 8 becomes 5.
                    parallel_num = (byte)ms.ReadByte();
                     if (parallel_num < PEOPLECOUNTING_PARALLEL_NUM_MIN) parallel_num = PEOPLECOUNTING_PARALLEL_NUM_MIN;
                    if (parallel_num > PEOPLECOUNTING_PARALLEL_NUM_MAX) parallel_num = PEOPLECOUNTING_PARALLEL_NUM_MAX;
                   break;
                case IVSTypes.Fighting:
                    fightingSensitivity = (byte)ms.ReadByte();
                    fightingAlarmInterval = ms.ReadUInt16();
                    fightingHumanHeight = ms.ReadUInt16();
                    break;
                case IVSTypes.LPR:
                    // The LPR trailer is 9 bytes: a one-byte flag plus four 2-byte edges. With
                    // fewer bytes left, calibrate_rect stays Empty.
                    if (ms.Position + 9 > ms.Length) return;
                    isCalibrateRectSizeEditable = ms.ReadBoolean();
                    int x = ms.ReadInt16();
                    int y = ms.ReadInt16();
                    int r = ms.ReadInt16();
                    int b = ms.ReadInt16();
                    // Edges are left, top, right, bottom, so 10, 20, 110, 70 gives a 100 by 50
                    // rectangle at (10, 20).
                    calibrate_rect = Rectangle.FromLTRB(x, y, r, b);
                    break;
            }
        }

        /// <summary>
        /// Encodes the current state in the same layout ParsingDescriptorData reads.
        /// </summary>
        public byte[] ToDescriptorData()
        {
            using (BEMemoryStream ms = new BEMemoryStream())
            {
                this.WriteDescriptorData(ms);
                return ms.ToArray();
            }
        }

        private void WriteDescriptorData(BEMemoryStream ms)
        {
            ms.WriteByte((byte)channel);   /*1:Channel*/
            ms.WriteByte((byte)ivsType);    /*1:ivsType*/
            ms.WriteBoolean(enabled);      /*1:Enabled or not*/
            // The count and each per-region byte field are cast to byte, keeping only the low 8
            // bits.
            ms.WriteByte((byte)Regions.Count);  /*1:ROI-Count*/
            for (int region_index = 0; region_index < this.Regions.Count; ++region_index)
            {
                CIVSRegion region = this.Regions[region_index];
                // Regions are numbered by list position, so re-parsing puts each region back in
                // the same slot.
                ms.WriteByte((byte)region_index);       /*1:按照regions index来顺排*/
                ms.WriteByte((byte)region.Points.Count);    /*1:Points count*/
                for (int point_index = 0; point_index < region.Points.Count; ++point_index)
                {
                    ms.WriteInt32(region.Points[point_index].X);    /*4:X*/
                    ms.WriteInt32(region.Points[point_index].Y);    /*4:Y*/ 
                }

                byte[] data_roi_para = GetROIParameters(region);
                // The parameter length is one byte, so a block must stay under 256 bytes.
                ms.WriteByte((byte)data_roi_para.Length);   /*1:Length of parameter*/
                ms.Write(data_roi_para, 0, data_roi_para.Length);
            }
            switch (ivsType)
            {
                case IVSTypes.DetectionZone: /*4Byte-Width, 4Byte-Height*/
                    ms.WriteInt32(block_width);
                    ms.WriteInt32(block_height);
                    break;
                case IVSTypes.Tampering:
                    // Written whenever the type is Tampering, although the parser treats this byte
                    // as optional.
                    ms.WriteByte(cameraTamperingSensitivity);
                    break;
                case IVSTypes.PeopleCounting:
                    ms.WriteByte(parallel_num);
                    break;
                case IVSTypes.Fighting:
                    ms.WriteByte(fightingSensitivity);
                    ms.WriteUInt16(fightingAlarmInterval);
                    ms.WriteUInt16(fightingHumanHeight);
                    break;
                case IVSTypes.LPR:
                    // Same 9-byte layout the parser expects, with each edge cast to short.
                    ms.WriteBoolean(isCalibrateRectSizeEditable);
                    ms.WriteInt16((short)calibrate_rect.Left);
                    ms.WriteInt16((short)calibrate_rect.Top);
                    ms.WriteInt16((short)calibrate_rect.Right);
                    ms.WriteInt16((short)calibrate_rect.Bottom);
                    break;
            }
        }
        #endregion

        /// <summary>
        /// Adds one default region unless the list already holds max_ROI_Count. Removal starts at
        /// REMOVAL_SENSITIVITY_DEF and Occupied at OCCUPIED_THRESHOLD_DEF; other types keep the
        /// CIVSRegion defaults.
        /// </summary>
        private void AddEmptyROI()
        {
            if (Regions.Count >= defination.max_ROI_Count) return;
            CIVSRegion region = new CIVSRegion();
            switch (ivsType)
            {
                case IVSTypes.Removal:
                    region.sensitivity = REMOVAL_SENSITIVITY_DEF;
                    break;
                case IVSTypes.Occupied:
                    region.sensitivity = OCCUPIED_THRESHOLD_DEF;
                    break;
            }
            region.enabled = true;
            Regions.Add(region);
        }

        /// <summary>
        /// Clamps a sensitivity to the range for its type. Types without a case, such as Face and
        /// DetectionZone, are left unchanged. For Fall, 9 becomes 5 and 0 becomes 1.
        /// </summary>
        private static void CheckSensitivity(IVSTypes type, ref byte sensitivity)
        {
            switch (type)
            {
                case IVSTypes.Removal:
                    CheckAndSetValue(ref sensitivity, REMOVAL_SENSITIVITY_MIN, REMOVAL_SENSITIVITY_MAX);
                    break;
                case IVSTypes.Tampering:
                    CheckAndSetValue(ref sensitivity, TAMPERING_SENSITIVITY_MIN, TAMPERING_SENSITIVITY_MAX);
                    break;
                case IVSTypes.Fall:
                    CheckAndSetValue(ref sensitivity, FALL_SENSITIVITY_MIN, FALL_SENSITIVITY_MAX);
                    break;
                case IVSTypes.Loitering:
                    CheckAndSetValue(ref sensitivity, LOITERING_SENSITIVITY_MIN, LOITERING_SENSITIVITY_MAX);
                    break;
                case IVSTypes.Occupied:
                    CheckAndSetValue(ref sensitivity, OCCUPIED_THRESHOLD_MIN, OCCUPIED_THRESHOLD_MAX);
                    break;
                case IVSTypes.Face:
                    break;
            }

        }

        /// <summary>
        /// Raises to min and then lowers to max. With 1..5, 0 gives 1, 7 gives 5 and 3 stays 3.
        /// </summary>
        private static void CheckAndSetValue(ref byte value, byte min, byte max)
        {
            value = Math.Max(value, min);
            value = Math.Min(value, max);
        }

        /// <summary>
        /// Int version, used for loitering seconds.
        /// </summary>
        private static void CheckAndSetValue(ref int value, int min, int max)
        {
            value = Math.Max(value, min);
            value = Math.Min(value, max);
        }
    }
}
