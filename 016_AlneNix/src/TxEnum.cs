/*
 * Declares the program's shared numeric codes as enums nested in TxEnum, most with an explicit
 * byte, int or UInt32 base type and explicit values. Each member therefore stands for a fixed
 * number that other code writes or compares. Two static tables are built before either is first
 * read. __StreamIDs, filled by SetStreamIDs, lists the StreamIDs members for each channel, and
 * __ChIDs, filled by SetChIDs, maps each StreamIDs member back to the channel number parsed from
 * its name. An exception in either builder surfaces as TypeInitializationException when those
 * tables are accessed.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace AlneNix
{
    public class TxEnum
    {
        /// <summary>
        /// Numbered from 0 with New first, which puts each value one below the same name in
        /// HDStatus (Used is 1 here and 2 there). The two enums cannot be converted by casting, and
        /// an unset FileStatus reads as New.
        /// </summary>
        public enum FileStatus 
        {
          New           = 0,
          Used          = 1,
          Full          = 2,
          Bad           = 3,
          Recycle       = 4,
          Fixed         = 5,
          Conversion    = 6,
          ConversionFinish  = 7,
        }

        public enum HDStatus
        {
           /// <summary>
           /// Unlike FileStatus, zero is None, so an unset disk status reads as None rather than
           /// New.
           /// </summary>
           None           = 0,
           New            = 1,
           Used           = 2,
           Full           = 3,
           Bad            = 4,
           Recycle        = 5,
           Standby        = 6,  // Redundant且HD滿才會出現此狀態, 接著會發EventNotify.RedundantStart
           Rebuild        = 7,  // for DiskRebuildMgr使用
           Loss           = 8,  // for pass event from xxx HW into HighPointMgr::CallBackProcEx use
           Warring        = 9,  // for pass event from xxx Warring into HighPointMgr::CallBackProcEx use 
           Unknown        = 10,
        }

        /// <summary>
        /// Values are a sequence, not RAID level numbers: Raid_5 is 4 and Raid_10 is 3, so the
        /// level cannot be read from the value.
        /// </summary>
        public enum HDRaidMode
        {
           None           = 0,
           Raid_0         = 1,
           Raid_1         = 2,
           Raid_10        = 3,
           Raid_5         = 4,
           Raid_50        = 5,
        }

        public enum HDDSlotStatus
        {
          None            = 0,
          Offline         = 1,
          Online          = 2,
        }
        /// <summary>
        /// Indexed by channel, then by stream position: __StreamIDs[3][2] is ch_3_2 (0x42). It
        /// holds 16 arrays of 6 members each.
        /// </summary>
        public static List<StreamIDs[]> __StreamIDs = SetStreamIDs();
        /// <summary>
        /// Reverse lookup from a stream to its channel: __ChIDs[StreamIDs.ch_3_2] is 3, and
        /// __ChIDs[StreamIDs.ch_15_1] is 15 even though that member's value is 0x01.
        /// </summary>
        public static Dictionary<StreamIDs, int> __ChIDs = SetChIDs();
        /// <summary>
        /// Rows are written out by hand and added in channel order from 0, so the list index is the
        /// channel number. A new StreamIDs member must be added here too.
        /// </summary>
        private static List<StreamIDs[]> SetStreamIDs()
        {
            List<StreamIDs[]> rets = new List<StreamIDs[]>();

            rets.Add(new StreamIDs[] { StreamIDs.ch_0_0, StreamIDs.ch_0_1, StreamIDs.ch_0_2, StreamIDs.ch_0_3, StreamIDs.ch_0_4, StreamIDs.ch_0_5 });
            rets.Add(new StreamIDs[] { StreamIDs.ch_1_0, StreamIDs.ch_1_1, StreamIDs.ch_1_2, StreamIDs.ch_1_3, StreamIDs.ch_1_4, StreamIDs.ch_1_5 });
            rets.Add(new StreamIDs[] { StreamIDs.ch_2_0, StreamIDs.ch_2_1, StreamIDs.ch_2_2, StreamIDs.ch_2_3, StreamIDs.ch_2_4, StreamIDs.ch_2_5 });
            rets.Add(new StreamIDs[] { StreamIDs.ch_3_0, StreamIDs.ch_3_1, StreamIDs.ch_3_2, StreamIDs.ch_3_3, StreamIDs.ch_3_4, StreamIDs.ch_3_5 });
            rets.Add(new StreamIDs[] { StreamIDs.ch_4_0, StreamIDs.ch_4_1, StreamIDs.ch_4_2, StreamIDs.ch_4_3, StreamIDs.ch_4_4, StreamIDs.ch_4_5 });
            rets.Add(new StreamIDs[] { StreamIDs.ch_5_0, StreamIDs.ch_5_1, StreamIDs.ch_5_2, StreamIDs.ch_5_3, StreamIDs.ch_5_4, StreamIDs.ch_5_5 });
            rets.Add(new StreamIDs[] { StreamIDs.ch_6_0, StreamIDs.ch_6_1, StreamIDs.ch_6_2, StreamIDs.ch_6_3, StreamIDs.ch_6_4, StreamIDs.ch_6_5 });
            rets.Add(new StreamIDs[] { StreamIDs.ch_7_0, StreamIDs.ch_7_1, StreamIDs.ch_7_2, StreamIDs.ch_7_3, StreamIDs.ch_7_4, StreamIDs.ch_7_5 });
            rets.Add(new StreamIDs[] { StreamIDs.ch_8_0, StreamIDs.ch_8_1, StreamIDs.ch_8_2, StreamIDs.ch_8_3, StreamIDs.ch_8_4, StreamIDs.ch_8_5 });
            rets.Add(new StreamIDs[] { StreamIDs.ch_9_0, StreamIDs.ch_9_1, StreamIDs.ch_9_2, StreamIDs.ch_9_3, StreamIDs.ch_9_4, StreamIDs.ch_9_5 });
            rets.Add(new StreamIDs[] { StreamIDs.ch_10_0, StreamIDs.ch_10_1, StreamIDs.ch_10_2, StreamIDs.ch_10_3, StreamIDs.ch_10_4, StreamIDs.ch_10_5 });
            rets.Add(new StreamIDs[] { StreamIDs.ch_11_0, StreamIDs.ch_11_1, StreamIDs.ch_11_2, StreamIDs.ch_11_3, StreamIDs.ch_11_4, StreamIDs.ch_11_5 });
            rets.Add(new StreamIDs[] { StreamIDs.ch_12_0, StreamIDs.ch_12_1, StreamIDs.ch_12_2, StreamIDs.ch_12_3, StreamIDs.ch_12_4, StreamIDs.ch_12_5 });
            rets.Add(new StreamIDs[] { StreamIDs.ch_13_0, StreamIDs.ch_13_1, StreamIDs.ch_13_2, StreamIDs.ch_13_3, StreamIDs.ch_13_4, StreamIDs.ch_13_5 });
            rets.Add(new StreamIDs[] { StreamIDs.ch_14_0, StreamIDs.ch_14_1, StreamIDs.ch_14_2, StreamIDs.ch_14_3, StreamIDs.ch_14_4, StreamIDs.ch_14_5 });
            rets.Add(new StreamIDs[] { StreamIDs.ch_15_0, StreamIDs.ch_15_1, StreamIDs.ch_15_2, StreamIDs.ch_15_3, StreamIDs.ch_15_4, StreamIDs.ch_15_5 });

            return rets;
        }
    
        /// <summary>
        /// Walks every StreamIDs member and takes its channel from the member name, not from its
        /// value. This is why channels 0 and 15 come out right even though their values break the
        /// nibble pattern.
        /// </summary>
        private static Dictionary<StreamIDs,int> SetChIDs()
        {
            Dictionary<StreamIDs, int> dic = new Dictionary<StreamIDs, int>();

            foreach(StreamIDs id in Enum.GetValues(typeof(StreamIDs)))
            {
                // For ch_12_4, Split('_') gives ch, 12 and 4, and element 1 parses to 12. A member
                // name without the ch_<number>_<number> shape makes int.Parse or the index throw
                // during type initialisation.
                int chNO = int.Parse(Enum.GetName(typeof(StreamIDs),id).Split('_')[1]);
                // GetValues returns one entry per member, so two members sharing a value would
                // give the same key twice and make Add throw ArgumentException.
                dic.Add(id,chNO);
            }

            return dic;
        }


        /// <summary>
        /// The high nibble groups a feature (0x0_, 0x1_, 0x2_, 0x3_), and the low nibble gives the
        /// operation: 0 set, 1 get, 2 response, 3 alarm response. The 0x2_ group has only get and
        /// response.
        /// </summary>
        public enum IVSFunctionCodes : byte
        {
            Detection_Info_Set = 0x00,
            Detection_Info_Get = 0x01,
            Detection_Info_Response = 0x02,
            IVS_Alarm_Response = 0x03,

            CurrentDetection_Set = 0x10,
            CurrentDetection_Get = 0x11,
            CurrentDetection_Response = 0x12,

            IVS_Definations_Get = 0x21,
            IVS_Definations_Response = 0x22,

            MotionEnhanced_Info_Set = 0x30,
            MotionEnhanced_Info_Get = 0x31,
            MotionEnhanced_Info_Response = 0x32,
            MotionEnhanced_Alarm_Response = 0x33,
        }


        public enum PlaybackWay : byte
        {
            Forward  = 0x00,    
            Backward = 0x01,    
            Pause    = 0x02    
        }
        public enum PlayStreamType : byte
        { 
            Stream_S  = 0x00 ,  
            Stream_B  = 0x01 ,  
            Stream_SA = 0x02 ,  
            Stream_BA = 0x03 ,
            Stream_BS = 0x04 ,         
        }

        public enum PlayResponseCode : byte
        {
            Action                = 0x00,  
            OutOfRange            = 0x01,  
            NoData                = 0x02,  
            AviExportOutOfRange   = 0x03,  
            NotifyVideoAck        = 0x04,  
            Seek_OK               = 0x05,  
            Seek_NoData           = 0x06, 
            ClearBuffer           = 0x07,
            ChangeRecordTimeRange = 0x08,
            StartSendData         = 0x09,  
        }
        /// <summary>
        /// Farward is 0, so an unset seek mode is forward. It has the same value as
        /// PlaybackWay.Forward despite the different spelling.
        /// </summary>
        public enum PlaySeekMode: byte
        {
            Farward  = 0x00,  
            Backward = 0x01,
        }

        /// <summary>
        /// Each value equals its multiplier and is a power of two, so (int)X8 is 8 and doubling X4
        /// gives 8, which is X8. Doubling X64 gives 128, which has no member.
        /// </summary>
        public enum PlaySpeed:int
        {
            X1 = 1 ,
            X2 = 2 ,
            X4 = 4 ,
            X8 = 8 ,
            X16= 16,
            X32= 32,
            X64= 64,
        } 

       
        /// <summary>
        /// Zero is ADPCM here and H264 in RecVideoCodec, so an unset codec byte reads as those.
        /// </summary>
        public enum RecAudioCodec:byte
        { 
            ADPCM = 0x00, 
            PCMA  = 0x01, 
            PCMU  = 0x02, 
        }

        public enum RecVideoCodec:byte
        { 
            H264    = 0x00,
            MPEG4   = 0x01, 
            JPEG    = 0x02, 
            HEVC    = 0x03,
        }

        /// <summary>
        /// Holds the 6-bit NAL unit type of an HEVC NAL header, which is (first header byte
        /// &gt;&gt; 1) &amp; 0x3F. For example, 0x40 gives 32 (NAL_VPS), 0x42 gives 33 (NAL_SPS)
        /// and 0x26 gives 19 (NAL_IDR_W_RADL). Types 10–15 and 22–31 have no member, so casting one
        /// of them gives an unnamed value rather than an error.
        /// </summary>
        public enum H265_NALUnitTypes : byte
        {
            NAL_TRAIL_N = 0,
            NAL_TRAIL_R = 1,
            NAL_TSA_N = 2,
            NAL_TSA_R = 3,
            NAL_STSA_N = 4,
            NAL_STSA_R = 5,
            NAL_RADL_N = 6,
            NAL_RADL_R = 7,
            NAL_RASL_N = 8,
            NAL_RASL_R = 9,
            /// <summary>
            /// 16 to 21 are the random-access picture types (BLA, IDR, CRA), so the single range
            /// test 16 &lt;= type &lt;= 21 matches all of them.
            /// </summary>
            NAL_BLA_W_LP = 16,
            NAL_BLA_W_RADL = 17,
            NAL_BLA_N_LP = 18,
            NAL_IDR_W_RADL = 19,
            NAL_IDR_N_LP = 20,
            NAL_CRA_NUT = 21,
            NAL_VPS = 32,
            NAL_SPS = 33,
            NAL_PPS = 34,
            NAL_AUD = 35,
            NAL_EOS_NUT = 36,
            NAL_EOB_NUT = 37,
            NAL_FD_NUT = 38,
            NAL_SEI_PREFIX = 39,
            NAL_SEI_SUFFIX = 40,
        }

        /// <summary>
        /// Names read ch_&lt;channel&gt;_&lt;stream&gt;. For channels 1 to 14, the value puts
        /// channel + 1 in the high nibble and the stream in the low nibble: ch_9_3 is (9 + 1)
        /// &lt;&lt; 4 | 3 = 0xA3. ch_0_0 and the channel 15 members do not fit that rule, so
        /// channel and stream should come from __ChIDs or __StreamIDs, not from shifting the value.
        /// </summary>
        public enum StreamIDs : byte
        {
            ch_0_0 = 0,
            ch_0_1 = 0x11,
            ch_0_2 = 0x12,
            ch_0_3 = 0x13,
            ch_0_4 = 0x14,
            ch_0_5 = 0x15,

            ch_1_0 = 0x20,
            ch_1_1 = 0x21,
            ch_1_2 = 0x22,
            ch_1_3 = 0x23,
            ch_1_4 = 0x24,
            ch_1_5 = 0x25,

            ch_2_0 = 0x30,
            ch_2_1 = 0x31,
            ch_2_2 = 0x32,
            ch_2_3 = 0x33,
            ch_2_4 = 0x34,
            ch_2_5 = 0x35,

            ch_3_0 = 0x40,
            ch_3_1 = 0x41,
            ch_3_2 = 0x42,
            ch_3_3 = 0x43,
            ch_3_4 = 0x44,
            ch_3_5 = 0x45,

            ch_4_0 = 0x50,
            ch_4_1 = 0x51,
            ch_4_2 = 0x52,
            ch_4_3 = 0x53,
            ch_4_4 = 0x54,
            ch_4_5 = 0x55,

            ch_5_0 = 0x60,
            ch_5_1 = 0x61,
            ch_5_2 = 0x62,
            ch_5_3 = 0x63,
            ch_5_4 = 0x64,
            ch_5_5 = 0x65,

            ch_6_0 = 0x70,
            ch_6_1 = 0x71,
            ch_6_2 = 0x72,
            ch_6_3 = 0x73,
            ch_6_4 = 0x74,
            ch_6_5 = 0x75,

            ch_7_0 = 0x80,
            ch_7_1 = 0x81,
            ch_7_2 = 0x82,
            ch_7_3 = 0x83,
            ch_7_4 = 0x84,
            ch_7_5 = 0x85,

            ch_8_0 = 0x90,
            ch_8_1 = 0x91,
            ch_8_2 = 0x92,
            ch_8_3 = 0x93,
            ch_8_4 = 0x94,
            ch_8_5 = 0x95,

            ch_9_0 = 0xA0,
            ch_9_1 = 0xA1,
            ch_9_2 = 0xA2,
            ch_9_3 = 0xA3,
            ch_9_4 = 0xA4,
            ch_9_5 = 0xA5,

            ch_10_0 = 0xB0,
            ch_10_1 = 0xB1,
            ch_10_2 = 0xB2,
            ch_10_3 = 0xB3,
            ch_10_4 = 0xB4,
            ch_10_5 = 0xB5,

            ch_11_0 = 0xC0,
            ch_11_1 = 0xC1,
            ch_11_2 = 0xC2,
            ch_11_3 = 0xC3,
            ch_11_4 = 0xC4,
            ch_11_5 = 0xC5,

            ch_12_0 = 0xD0,
            ch_12_1 = 0xD1,
            ch_12_2 = 0xD2,
            ch_12_3 = 0xD3,
            ch_12_4 = 0xD4,
            ch_12_5 = 0xD5,

            ch_13_0 = 0xE0,
            ch_13_1 = 0xE1,
            ch_13_2 = 0xE2,
            ch_13_3 = 0xE3,
            ch_13_4 = 0xE4,
            ch_13_5 = 0xE5,

            ch_14_0 = 0xF0,
            ch_14_1 = 0xF1,
            ch_14_2 = 0xF2,
            ch_14_3 = 0xF3,
            ch_14_4 = 0xF4,
            ch_14_5 = 0xF5, 

            /// <summary>
            /// Channel 15 uses the low range: ch_15_0 is 0x10, and ch_15_1 to ch_15_5 are 0x01 to
            /// 0x05. Sorting by value therefore does not sort by channel.
            /// </summary>
            ch_15_0 = 0x10,
            ch_15_1 = 0x01, 
            ch_15_2 = 0x02, 
            ch_15_3 = 0x03, 
            ch_15_4 = 0x04, 
            ch_15_5 = 0x05,
        };


        public enum CameraConnectType : int 
        {
           Dynamic = 0,
           Static  = 1,
           RTSP    = 2,
        }

        /// <summary>
        /// A separate numbering from StreamIDs: 96 members, 0x01 to 0x60, one for each channel 0–15
        /// and stream 0–5, with no zero member. Streams 0–2 come in blocks of six for each channel
        /// pair, in the order a_0, a_1, b_0, b_1, a_2, b_2. The pair 4/5 starts at 0x0D, so
        /// OTHERCH_STRM_5_2 is 0x0D + 5 = 0x12.
        /// </summary>
        public enum OtherChannelID:byte
        {
              OTHERCH_STRM_0_0 = 0x01,
              OTHERCH_STRM_0_1 = 0x02,
              OTHERCH_STRM_1_0 = 0x03,
              OTHERCH_STRM_1_1 = 0x04,
              OTHERCH_STRM_0_2 = 0x05,
              OTHERCH_STRM_1_2 = 0x06,
              OTHERCH_STRM_2_0 = 0x07,
              OTHERCH_STRM_2_1 = 0x08,
              OTHERCH_STRM_3_0 = 0x09,
              OTHERCH_STRM_3_1 = 0x0A,
              OTHERCH_STRM_2_2 = 0x0B,
              OTHERCH_STRM_3_2 = 0x0C,
              OTHERCH_STRM_4_0 = 0x0D,
              OTHERCH_STRM_4_1 = 0x0E,
              OTHERCH_STRM_5_0 = 0x0F,
              OTHERCH_STRM_5_1 = 0x10,
              OTHERCH_STRM_4_2 = 0x11,
              OTHERCH_STRM_5_2 = 0x12,
              OTHERCH_STRM_6_0 = 0x13,
              OTHERCH_STRM_6_1 = 0x14,
              OTHERCH_STRM_7_0 = 0x15,
              OTHERCH_STRM_7_1 = 0x16,
              OTHERCH_STRM_6_2 = 0x17,
              OTHERCH_STRM_7_2 = 0x18,
            
              /// <summary>
              /// Streams 3–5 for channels 0–7 run stream by stream, eight channels at a time:
              /// OTHERCH_STRM_3_4 is 0x21 + 3 = 0x24.
              /// </summary>
              OTHERCH_STRM_0_3 = 0x19,
              OTHERCH_STRM_1_3 = 0x1A,
              OTHERCH_STRM_2_3 = 0x1B,
              OTHERCH_STRM_3_3 = 0x1C,
              OTHERCH_STRM_4_3 = 0x1D,
              OTHERCH_STRM_5_3 = 0x1E,
              OTHERCH_STRM_6_3 = 0x1F,
              OTHERCH_STRM_7_3 = 0x20,
              OTHERCH_STRM_0_4 = 0x21,
              OTHERCH_STRM_1_4 = 0x22,
              OTHERCH_STRM_2_4 = 0x23,
              OTHERCH_STRM_3_4 = 0x24,
              OTHERCH_STRM_4_4 = 0x25,
              OTHERCH_STRM_5_4 = 0x26,
              OTHERCH_STRM_6_4 = 0x27,
              OTHERCH_STRM_7_4 = 0x28,
              OTHERCH_STRM_0_5 = 0x29,
              OTHERCH_STRM_1_5 = 0x2A,
              OTHERCH_STRM_2_5 = 0x2B,
              OTHERCH_STRM_3_5 = 0x2C,
              OTHERCH_STRM_4_5 = 0x2D,
              OTHERCH_STRM_5_5 = 0x2E,
              OTHERCH_STRM_6_5 = 0x2F,
              OTHERCH_STRM_7_5 = 0x30,
              /// <summary>
              /// Channels 8–15 repeat both layouts 0x30 higher: OTHERCH_STRM_13_2 is 0x42, which is
              /// 0x30 above OTHERCH_STRM_5_2 (0x12), and OTHERCH_STRM_8_3 is 0x49.
              /// </summary>
              OTHERCH_STRM_8_0 = 0x31,
              OTHERCH_STRM_8_1 = 0x32,
              OTHERCH_STRM_9_0 = 0x33,
              OTHERCH_STRM_9_1 = 0x34,
              OTHERCH_STRM_8_2 = 0x35,
              OTHERCH_STRM_9_2 = 0x36,
              OTHERCH_STRM_10_0 = 0x37,
              OTHERCH_STRM_10_1 = 0x38,
              OTHERCH_STRM_11_0 = 0x39,
              OTHERCH_STRM_11_1 = 0x3A,
              OTHERCH_STRM_10_2 = 0x3B,
              OTHERCH_STRM_11_2 = 0x3C,
              OTHERCH_STRM_12_0 = 0x3D,
              OTHERCH_STRM_12_1 = 0x3E,
              OTHERCH_STRM_13_0 = 0x3F,
              OTHERCH_STRM_13_1 = 0x40,
              OTHERCH_STRM_12_2 = 0x41,
              OTHERCH_STRM_13_2 = 0x42,
              OTHERCH_STRM_14_0 = 0x43,
              OTHERCH_STRM_14_1 = 0x44,
              OTHERCH_STRM_15_0 = 0x45,
              OTHERCH_STRM_15_1 = 0x46,
              OTHERCH_STRM_14_2 = 0x47,
              OTHERCH_STRM_15_2 = 0x48,
              OTHERCH_STRM_8_3 = 0x49,
              OTHERCH_STRM_9_3 = 0x4A,
              OTHERCH_STRM_10_3 = 0x4B,
              OTHERCH_STRM_11_3 = 0x4C,
              OTHERCH_STRM_12_3 = 0x4D,
              OTHERCH_STRM_13_3 = 0x4E,
              OTHERCH_STRM_14_3 = 0x4F,
              OTHERCH_STRM_15_3 = 0x50,
              OTHERCH_STRM_8_4 = 0x51,
              OTHERCH_STRM_9_4 = 0x52,
              OTHERCH_STRM_10_4 = 0x53,
              OTHERCH_STRM_11_4 = 0x54,
              OTHERCH_STRM_12_4 = 0x55,
              OTHERCH_STRM_13_4 = 0x56,
              OTHERCH_STRM_14_4 = 0x57,
              OTHERCH_STRM_15_4 = 0x58,
              OTHERCH_STRM_8_5 = 0x59,
              OTHERCH_STRM_9_5 = 0x5A,
              OTHERCH_STRM_10_5 = 0x5B,
              OTHERCH_STRM_11_5 = 0x5C,
              OTHERCH_STRM_12_5 = 0x5D,
              OTHERCH_STRM_13_5 = 0x5E,
              OTHERCH_STRM_14_5 = 0x5F,
              OTHERCH_STRM_15_5 = 0x60,
        }

        /// <summary>
        /// No explicit values, so Get, Set and Response are 0, 1 and 2 by position, the same
        /// numbers DescDirections spells out. Reordering the members changes the codes.
        /// </summary>
        public enum BuzzerDurationType : byte
        {
           Get,
           Set,
           Response,
        }

        /// <summary>
        /// Works as a bit set without the Flags attribute. Stream_Big 1, Stream_Small 2 and
        /// Stream_Rec 4 combine into the other members: Big | Rec is 5 (Stream_BR), and all three
        /// give 7 (Stream_BSR). A test such as (value &amp; Stream_Small) != 0 matches every mode
        /// that includes the small stream.
        /// </summary>
        public enum VideoSelectType : byte
        {
            Disable    = 0x00,
            Stream_Big = 0x01,
            Stream_Small = 0x02,
            Stream_BS = 0x03,
            Stream_Rec = 0x04,
            Stream_BR = 0x05,
            Stream_SR = 0x06,
            Stream_BSR = 0x07,
        }

        public enum MacListType : int
        {
           NonWork = 0,
           Work    = 1,
           All     = 2,
        }

        public enum EventNotify : int
        {
           SetWorkMacList    = 0,
           SetScheduleList   = 1,
           RedundantStart    = 2,
           RedundantStop     = 3,
        }

        /// <summary>
        /// Every member except None is a single bit, so values can be OR-ed into a mask: Motion |
        /// Hdd is 0x18. Without the Flags attribute, ToString on that combination prints 24 rather
        /// than the names.
        /// </summary>
        public enum AlarmLogType : int
        {
           None         = 0,
           IODevice     = 0x00000001,
           Sensor       = 0x00000002,
           VLoss        = 0x00000004,
           Motion       = 0x00000008,
           Hdd          = 0x00000010,
           Disconnect   = 0x00000020,
           Lost         = 0x00000040,  // IVS-A 無訊號
        }

        public enum NetConnectStatus : int
        {
           Disconnected = 0,
           Connected    = 1,
        }
        
        /// <summary>
        /// All is 9, not the next number after VLossAlarm, so a loop over 0–3 never reaches it.
        /// </summary>
        public enum ScheduleType : int
        {
           Record       = 0, 
           SensorAlarm  = 1,
           MotionAlarm  = 2,
           VLossAlarm   = 3,
           All          = 9,
        }

        public enum CardStringEncodings : int
        {
           /// <summary>
           /// Big5 is 0, so an unset encoding reads as Big5.
           /// </summary>
           Big5 = 0,
           UTF8 = 1,
        }
        /// <summary>
        /// Contiguous codes 0x00 to 0x13 (20 members), so a received byte above 0x13 casts to an
        /// unnamed value. Enum.IsDefined tells the two apart.
        /// </summary>
        public enum CardStatus : byte
        {
           Unknown           = 0x00,
           In                = 0x01,
           Out               = 0x02,
           Invalid_CardNo    = 0x03,
           Invalid_PIN       = 0x04,
	       Normal_Open       = 0x05,
           Pass_Back         = 0x06,
           Invalid_Time      = 0x07,
           Invalid_Card      = 0x08,
           Patrol_Log        = 0x09,
           Threaten_Entry    = 0x0A,
           Armed             = 0x0B,
           Sub_reader_Open   = 0x0C,
           Disarm            = 0x0D,
           Expired_Card      = 0x0E,
           Force_Entry       = 0x0F,
           Fire_Alarm_Open   = 0x10,
           ReEntry           = 0x11,
           Access_Granted    = 0x12,
           Tamper_Alarm      = 0x13,
        };

        public enum CardSubFunc : byte
        {
          CardNumber      = 0x00,
          CardIO          = 0x01,
          CardNumberAndPic= 0x02,
          StringEncoding  = 0x03,
        }

        public enum DescDirections : int
        {
            Get         = 0,
            Set         = 1,
            Response    = 2,
        }
        public enum RAIDTypes : byte
        {
            None        = 0,
            HighPoint   = 1,
            ARC1264     = 2,
        }
        public enum NVRAlarmTypes : byte
        {
            HDD_IO_DownGraded   = 0,
            Network_DownGraded  = 1,
        }
        
        /// <summary>
        /// Per-setting codes 0x01 to 0x08 are a sequence, not single bits, so they cannot be OR-ed
        /// into a mask. All_Settings is its own code at 0xFF, and there is no zero member.
        /// </summary>
        public enum CMSSettingsMode : byte
        {
            Sensor_Installed    = 0x01,
            PTZ_Enabled         = 0x02,
            AudioIn_Enabled     = 0x03,
            AudioOut_Enabled    = 0x04,
            DNS_Reg_Enabled     = 0x05,
            AudioIn_Volumn      = 0x06,
            MappingNo           = 0x07,
            SensorPreset        = 0x08,
            All_Settings        = 0xFF,        
        }

        /// <summary>
        /// CS sockets 只傳 high byte, low byte 固定為 0
        /// </summary>
        [Flags]
        public enum TTLChannels: UInt32
        {
            /// <summary>
            /// Ch01–Ch16 take the low 16 bits, one per channel, and each ChNN_Normal is the same
            /// bit shifted left by 16. Ch03 is 0x4 and Ch03_Normal is 0x40000, so Ch03 |
            /// Ch03_Normal is 0x00040004.
            /// </summary>
            Ch01 = 0x00000001,
            Ch02 = 0x00000002,
            Ch03 = 0x00000004,
            Ch04 = 0x00000008,
            Ch05 = 0x00000010,
            Ch06 = 0x00000020,
            Ch07 = 0x00000040,
            Ch08 = 0x00000080,
            Ch09 = 0x00000100,
            Ch10 = 0x00000200,
            Ch11 = 0x00000400,
            Ch12 = 0x00000800,
            Ch13 = 0x00001000,
            Ch14 = 0x00002000,
            Ch15 = 0x00004000,
            Ch16 = 0x00008000,

            Ch01_Normal = 0x00010000,
            Ch02_Normal = 0x00020000,
            Ch03_Normal = 0x00040000,
            Ch04_Normal = 0x00080000,
            Ch05_Normal = 0x00100000,
            Ch06_Normal = 0x00200000,
            Ch07_Normal = 0x00400000,
            Ch08_Normal = 0x00800000,
            Ch09_Normal = 0x01000000,
            Ch10_Normal = 0x02000000,
            Ch11_Normal = 0x04000000,
            Ch12_Normal = 0x08000000,
            Ch13_Normal = 0x10000000,
            Ch14_Normal = 0x20000000,
            Ch15_Normal = 0x40000000,
            /// <summary>
            /// 0x80000000 is beyond int's range and needs the UInt32 base type.
            /// </summary>
            Ch16_Normal = 0x80000000,
        }

        public enum Raid5Control : byte
        {
            Create      = 0,
            Delete      = 1,
            Rebuild     = 2,
            GetStatus   = 3,
        }
        public enum Raid5Response : byte
        {
            /// <summary>
            /// Sccess is 0, so a zeroed response byte reads as success.
            /// </summary>
            Sccess          = 0,
            Fail            = 1,
            NoAnyHdd        = 2,
            AlreadyCreate   = 3,
            AlreadyDelete   = 4,
            Initialzing     = 5,
        }

        public enum PackageType :int
        {
            Video = 0,
            Audio = 1,
        }
        /// <summary>
        /// Only RecordingStream has an explicit value, and the rest count up from it, so IsHISI is
        /// 9. Inserting or reordering members shifts every later value.
        /// </summary>
        public enum PDSupports : byte
        {
            RecordingStream = 0,
            Huago509,
            Zoom,
            Trap,
            RTSP,
            FbZone,
            NVS8Alarm,
            HybridDog,
            I2CSelf,
            IsHISI,
        }

        public enum VideoProperties : byte
        {
            Brightness =  0x0,
            Contrast = 0x01,
            Saturation = 0x02,
            Sharpness = 0x03,
            Hue = 0x04,
            Gamma = 0x05,
        }

        public enum WMCopyCmd:int
        {
            None            = 0,
            HighPointInfo   = 1,

        }

        public enum AlarmLogSortBy:byte
        {
            StartTime       = 0,
            EndTime         = 1,
            CameraName      = 2,
            AlarmType       = 3,
            AlarmStatus     = 4,
        }
        public enum AlarmLogSortOrder:byte
        {
           /// <summary>
           /// DESC is 0, so an unset sort order is descending.
           /// </summary>
           DESC             = 0,
           ASC              = 1,
        }
        /// <summary>
        /// Stream of a recorded frame (FrameTail.PackType); the values of CNVRRecChannel.enumFrameType.
        /// </summary>
        public enum FrameType : byte
        {
            None        = 0,
            MasterStrm  = 1,
            SlaveStrm   = 2,
            RecordStrm  = 3,
            AudioStrm   = 4,
        }
        /// <summary>
        /// Type byte of each block that CNVRRecChannel appends after a recorded frame's tail; the
        /// tags that TxNVRPlayer.ParseRecTags reads.
        /// </summary>
        public enum TailExtendType : byte
        {
            /// <summary>
            /// The values are sparse (1, 5, 13, 15, 16, 18, 21), so a tag byte such as 2 casts to
            /// an unnamed value. New members need an explicit number.
            /// </summary>
            MotionAlarm                 = 1,
            CardReaderText              = 5,
            VideoFilter                 = 13,
            IVSAlarmData                = 15,
            IVSAlarmObjectInformation   = 16,
            LPR                         = 18,
            BlocksValue                 = 21,
        }
    }

 
}
