/*
 * Holds the data shapes the program passes between its parts: camera records, disk and file rows,
 * card-reader logs and query conditions, playback requests, network and system settings, and media
 * frame packages. Most of these are plain field holders with no behavior. The members that
 * serialize data form three chains. CRTSPInfo writes a descriptor of fixed fields plus
 * length-prefixed device-info and ONVIF blocks, then reads them back in the same order with bounds
 * checks. CMS_REC_Structures turns a FramePackage into one sample (payload, a packed header built
 * from the frame's tail, optional tag-length-value entries and a trailing length), while
 * CMacInFile gathers per-MAC entries and sample counts into a header-and-table block.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Runtime.InteropServices;
using libIVSDataStruct;
using libTools;

namespace AlneNix
{
	public class TxStruct
	{
		public struct VideoHeaderInfo
		{
			public int FccType;
			public int FccHandler;
			public short Priority;
			public short SamplePerSec;
			public int Quality;
			public int SampleSize;
			public int Stream_Id;
			public int Width;
			public int Height;
			public bool Interlace;
			public short BitCount;
			public int Compression;
			public int SizeImage;

			/// <summary>
			/// Casts FccHandler directly with no range check, so any integer comes back as a
			/// CAvi.fccCodec value even when no named member matches it.
			/// </summary>
			public CAvi.fccCodec Codec
			{
				get { return (CAvi.fccCodec)(FccHandler); }
			}
		}

		public struct AccountInfo
		{
			public string Username;//USERNAME 鎖住的第一個使用者名稱密碼
			public string Password;
			public AccountInfo(string uid, string pwd)
			{
				this.Username = uid;
				this.Password = pwd;
			}

			/// <summary>
			/// Builds the text from non-empty fields only. Username "a" with an empty Password
			/// gives "Username = a". An empty Username with Password "p" gives ",Password = p",
			/// because the comma belongs to the second format. A null field is not equal to "", so
			/// it still appends its label with nothing after it.
			/// </summary>
			public override string ToString()
			{
				System.Text.StringBuilder b = new System.Text.StringBuilder();
				if (this.Username != "") { b.AppendFormat("Username = {0}", this.Username); }
				if (this.Password != "") { b.AppendFormat(",Password = {0}", this.Password); }
				return b.ToString();
			}
		}

		/// <summary>
		/// 設定檔記錄資訊
		/// </summary>		
		public class RecordInfo
		{
			public int RecNo;
			public string mac = "000000000000";
			public string ip = "127.0.0.1";
			public int Port = 34000;//AVCLAN_PORT
			public string uid = "";
			public string pwd = "";
			public string CameraName = "";
			public bool Static;
			public bool IsWork;
			public CTxUDPDefine.TypeIDs TypeID;
			public TxEnum.NetConnectStatus NetStatus;
			public bool ssl;
			/// <summary>
			/// Not initialized here, so it stays null until a caller assigns it.
			/// </summary>
			public CRTSPInfo rtspInfo;
		}

		/// <summary>
		/// Keeps per-camera stream settings and converts them to and from a byte descriptor.
		/// toDescriptor and ParseFromDescriptor must stay field-for-field in step. The nested
		/// device-info and ONVIF blocks each go through their own writer/reader pair and are
		/// wrapped in a length prefix by the outer pair.
		/// </summary>
		public class CRTSPInfo
		{
			/// <summary>
			/// Stored as a single byte in the descriptor. Value 2 has no name here, so a descriptor
			/// carrying 2 parses into an unnamed ModelNos value rather than failing.
			/// </summary>
			public enum ModelNos : byte
			{
				Default,
				/// <summary>
				/// 過去傳圖所使用，已不使用
				/// </summary>
				nCam_6435X,

				iBox800 = 3,

				ACTi_E32 = 4,

				ACTi_KCM5211 = 5,
				ACTi_KCM5211_PTZ = 6,
				Arecont_Vision = 7,
				ACTi_Default = 8,
				DLink_DCS_N70M_21H2 = 9,//夜視鏡頭
				VivoTek = 10,
				ND736E = 11,
			}
			public ModelNos model_no;
			public bool supportOnvif;
			public bool tcpInterleaved;//是否使用TCP interleaved模式傳送
			public int mapNo;		//NVR搆娃號碼
			/// <summary>
			/// Per the bit layout noted alongside, device id 5 with the port enabled is stored as
			/// (5 &lt;&lt; 1) | 1 = 11.
			/// </summary>
			public int rs485_id;	//bit0:是否啟用,bit1~7:rs485 device id
			public byte ptz_type;	//speed dome底座  1:PELCO P 2:PELCO D

			public class COnvifInfo
			{
				public string uri = string.Empty;
				public bool supportPTZ;
				public string profile = string.Empty;
				public string profile_name = string.Empty;
				public string username = string.Empty;
				public string password = string.Empty;
				public bool supportImaging;

				/// <summary>
				/// Writes the seven fields in declaration order. ParseFromDescriptor reads that
				/// exact order, so a new field must be appended at the same position in both
				/// methods.
				/// </summary>
				public byte[] toDescriptor()
				{
					using (BEMemoryStream ms = new BEMemoryStream())
					{
						ms.WriteStringWithLength(this.uri);
						ms.WriteBoolean(this.supportPTZ);
						ms.WriteStringWithLength(this.profile);
						ms.WriteStringWithLength(this.profile_name);
						ms.WriteStringWithLength(this.username);
						ms.WriteStringWithLength(this.password);
						ms.WriteBoolean(this.supportImaging);
						return ms.ToArray();
					}
				}

				/// <summary>
				/// Reads its own stream over the block it was given, so the outer descriptor stays
				/// aligned even if this block has trailing bytes it does not consume.
				/// </summary>
				public void ParseFromDescriptor(byte[] data)
				{
					using (BEMemoryStream ms = new BEMemoryStream(data))
					{
						this.uri = ms.ReadStringAndLength();
						this.supportPTZ = ms.ReadBoolean();
						this.profile = ms.ReadStringAndLength();
						this.profile_name = ms.ReadStringAndLength();
						this.username = ms.ReadStringAndLength();
						this.password = ms.ReadStringAndLength();
						this.supportImaging = ms.ReadBoolean();
					}
				}
			}

			public COnvifInfo onvifInfo;

			public String mac = String.Empty;

			/// <summary>
			/// Serializes the four device fields into a standalone array so toDescriptor can write
			/// its length first. readDeviceInfo consumes the same sequence.
			/// </summary>
			private byte[] writeDeviceInfo()
			{
				using (BEMemoryStream ms = new BEMemoryStream())
				{
					ms.WriteBoolean(this.tcpInterleaved);
					ms.WriteInt32(this.mapNo);
					ms.WriteInt32(this.rs485_id);
					ms.WriteByte(this.ptz_type);
					return ms.ToArray();
				}
			}

			/// <summary>
			/// Works on a separate stream over the already-extracted block, so a block longer than
			/// these four fields is accepted and its extra bytes are ignored.
			/// </summary>
			private void readDeviceInfo(byte[] data)
			{
				using (BEMemoryStream ms = new BEMemoryStream(data))
				{
					this.tcpInterleaved = ms.ReadBoolean();
					this.mapNo = ms.ReadInt32();
					this.rs485_id = ms.ReadInt32();
					this.ptz_type = (byte)ms.ReadByte();
				}
			}

			/// <summary>
			/// Layout: MAC, model byte, ONVIF flag, then a length-prefixed device-info block. A
			/// length-prefixed ONVIF block follows, with a zero length when onvifInfo is null. Nested blocks carry their
			/// own lengths, so a reader can skip or bounds-check each one. ParseFromDescriptor must
			/// read the fields in this same order.
			/// </summary>
			public byte[] toDescriptor()
			{
				using (BEMemoryStream ms = new BEMemoryStream())
				{
					ms.WriteMac(this.mac);
					ms.WriteByte((byte)this.model_no);
					ms.WriteBoolean(this.supportOnvif);
					var f1 = this.writeDeviceInfo();
					ms.WriteInt32(f1.Length);
					ms.Write(f1, 0, f1.Length);
					if (this.onvifInfo != null)
					{
						var d2 = this.onvifInfo.toDescriptor();
						ms.WriteInt32(d2.Length);
						ms.Write(d2, 0, d2.Length);
					}
					else
					{
						ms.WriteInt32(0);
					}
					return ms.ToArray();
				}
			}

			/// <summary>
			/// Consumes one descriptor from the caller's stream and leaves the position after the
			/// ONVIF block, so descriptors can be read back to back. A device-info length of zero
			/// or less skips that block and leaves tcpInterleaved, mapNo, rs485_id and ptz_type at
			/// their current values. An ONVIF length of zero or less sets onvifInfo to null.
			/// </summary>
			public void ParseFromDescriptor(BEMemoryStream ms)
			{
				this.mac = ms.ReadMac(true);
				this.model_no = (ModelNos)ms.ReadByte();
				this.supportOnvif = ms.ReadBoolean();
				int len = ms.ReadInt32();
				if (len > 0)
				{
					// Checked before allocating so a corrupt length cannot ask for more than
					// remains. With 100 bytes left, len 4096 throws InvalidDataException instead
					// of creating a 4096-byte buffer.
					checkBlockLength(ms, len);
					byte[] d1 = new byte[len];
					ms.Read(d1, 0, d1.Length);
					this.readDeviceInfo(d1);
				}

				// Read regardless of supportOnvif; the flag and the presence of the ONVIF block
				// are independent of each other.
				len = ms.ReadInt32();
				if (len > 0)
				{
					checkBlockLength(ms, len);
					var d2 = new byte[len];
					ms.Read(d2, 0, d2.Length);
					this.onvifInfo = new COnvifInfo();
					this.onvifInfo.ParseFromDescriptor(d2);
				}
				else
				{
					this.onvifInfo = null;
				}
			}

			/// <summary>
			/// Compares against the bytes left after the current position, not the whole stream
			/// length. Equality passes, so a block ending exactly at the end of the data is
			/// accepted.
			/// </summary>
			private static void checkBlockLength(BEMemoryStream ms, int len)
			{
				if (len > ms.Length - ms.Position)
				{
					throw new InvalidDataException("Descriptor block length exceeds the available data.");
				}
			}
		}

		public class StorageMacInfo
		{
			public int ShowNo;
			public int RecNo;
			public string MAC;
			public int StartTime;
			public int EndTime;
			public string CameraName;
		}

		/// <summary>
		/// 硬碟資訊
		/// </summary>
		public class HDDInfo
		{
			public uint SerialNumber;
			public int Slot;
			public bool Alarm;
			public bool Work;
			public int ExceptionCount;
			public bool Online;
			/// <summary>
			/// Each instance gets its own Stopwatch, created stopped; nothing in this type starts
			/// it.
			/// </summary>
			public System.Diagnostics.Stopwatch sw_exception = new System.Diagnostics.Stopwatch();


			public string Driver = "";// DRIVER 硬碟磁碟代號
			public string BeforeDriver = "";// BEFOREDRIVER 硬碟原磁碟代號
			public string Volume = "";// VOLUME 硬碟磁碟標籤
			public string BeforeVolume = "";// BEFOREVOLUME 硬碟原磁碟標籤
			public long MaxFileNo;// MAXFILENO 每個磁碟Driver檔案數量總合
			public long FreeSpace;// FREESPACE 每個磁碟Driver剩餘空間
			public long TotalSpace;// TOTALSPACE 磁碟Driver總容量大小
			public TxEnum.TTLChannels TTL = TxEnum.TTLChannels.Ch01;//TTL通道開啟的編號
			public TxEnum.TTLChannels TTL_Normal = TxEnum.TTLChannels.Ch01_Normal;//TTL通道正常時的訊號
			public TxEnum.HDStatus Status;//HD_UNKNOWN	未知狀態，HD_OK 正常,HD_WARNING 警告,HD_ERROR	損壞,HD_SWITCHING		更換HD中,HD_SKIP	跳過該硬碟
		}

		/// <summary>
		/// 設定檔裏頭記錄硬碟的資訊
		/// </summary>
		public class HDDDefineInfo
		{
			public uint SerialNumber;

			public string Driver = "";// DRIVER 硬碟磁碟代號
			public string Volume = "";// VOLUME 硬碟磁碟標籤
			public int Slot;
			public bool SlotOn;
			public bool WaitConfirm;//是否等待確認(HD_SWITCHING相關)
		}

		/// <summary>
		/// 門禁刷卡記錄(CardInfoLog)
		/// </summary>
		public class CardInfoLog
		{
			public int id;
			public DateTime AccessTime;
			public string DoorName = string.Empty;
			public string CamMac = string.Empty;
			public CTxUDPDefine.TypeIDs CamType;
			public int CamCh;
			public string Uid = string.Empty;
			public string CardNo = string.Empty;
			public TxEnum.CardStatus CardState;

			/// <summary>
			/// Leaves the strings at string.Empty, id and CamCh at zero and AccessTime at
			/// DateTime's default value.
			/// </summary>
			public CardInfoLog() { }

			/// <summary>
			/// Copies one reader event. DoorName goes through CCardReaderInfo's getter, so a reader
			/// with no name is logged under its ReaderNo as text.
			/// </summary>
			public CardInfoLog(CCardReaderInfo info, string camMac, CTxUDPDefine.TypeIDs camType, int camCh)
			{
				this.AccessTime = info.TrigTime;
				this.DoorName = info.DoorName;
				this.CamMac = camMac;
				this.CamType = camType;
				this.CamCh = camCh;
				this.Uid = info.UserName;
				this.CardNo = info.CardId;
				this.CardState = info.CardState;
			}

			/// <summary>
			/// Maps one SQLite row by column name, so the query's column order does not matter but
			/// every named column must exist. AccessTime is read as a signed 32-bit value and
			/// reinterpreted as uint before conversion. CamType and CardState are cut to a byte
			/// before the enum cast, so a stored 258 becomes 2.
			/// </summary>
			public CardInfoLog(System.Data.SQLite.SQLiteDataReader reader)
			{
				this.id = reader.GetInt32(reader.GetOrdinal("id"));
				this.AccessTime = BitConverterEx.FromTime_T((uint)reader.GetInt32(reader.GetOrdinal("AccessTime")));
				this.DoorName = reader.GetString(reader.GetOrdinal("DoorName"));
				this.CamMac = reader.GetString(reader.GetOrdinal("CamMac"));
				this.CamType = (CTxUDPDefine.TypeIDs)(byte)reader.GetInt32(reader.GetOrdinal("CamType"));
				this.CamCh = reader.GetInt32(reader.GetOrdinal("CamCh"));
				this.Uid = reader.GetString(reader.GetOrdinal("Uid"));
				this.CardNo = reader.GetString(reader.GetOrdinal("CardNo"));
				this.CardState = (TxEnum.CardStatus)(byte)reader.GetInt32(reader.GetOrdinal("CardState"));
			}
		}//end of CardInfoLog

		/// <summary>
		/// 門禁記錄查詢條件(CardReaderLogInfo)
		/// </summary>
		public class CardReaderLogInfo
		{
			/// <summary>
			/// Both time bounds start at Constants.BaseTime, and both lists start empty rather than
			/// null.
			/// </summary>
			public DateTime AccessTime_start = Constants.BaseTime;
			public DateTime AccessTime_end = Constants.BaseTime;
			public List<string> DoorNames = new List<string>();
			public List<string> UIDs = new List<string>();
		}//end of CardReaderLogInfo

		public class CardReaderLogConditions : CardReaderLogInfo
		{
			public const int DEF_ROWS_PER_PAGE = 100;

			//搜尋條件結構要把搜尋條件的參數扣除掉 2013-12-16
			public enum Columns
			{
				None = 0,
				AccessTime = 1,
				doorName = 2,
				camMac = 3,
				camType = 4,
				camCh = 5,
				Uid = 6,
				CardNo = 7,
				cardState = 8
			}

			public Columns orderBy;
			public System.Windows.Forms.SortOrder sortOrder;
			public int rowsPerPage = DEF_ROWS_PER_PAGE;
			public int currentPage;

			//是否有使用過濾條件 2013-12-12
			public bool filter_AccessTime;
			public bool filter_DoorNames;
			public bool filter_UIDs;

			/// <summary>
			/// Leaves rowsPerPage positive afterward: 0 or -5 become 100, while 7 stays 7.
			/// </summary>
			internal void CheckRowsPerPage()
			{
				if (this.rowsPerPage <= 0) { this.rowsPerPage = DEF_ROWS_PER_PAGE; }
			}
		}//end of CardReaderLogConditions

		public class CardReaderLogs
		{
			public int lastPage;
			public int currentPage;
			public List<CardInfoLog> logs = new List<CardInfoLog>();
		}//end of CardReaderLogs

		public static class CMS_REC_Structures
		{
			public enum PackTypes
			{
				NONE,
				BStrm,
				LStrm,
				AUDIO,
				RStrm,
			}

			/// <summary>
			/// Maps only Audio and Video. Video always becomes BStrm, so this method never yields
			/// LStrm or RStrm, and every other package type becomes NONE.
			/// </summary>
			public static PackTypes GetPackType(FramePackage frame)
			{
				switch (frame.type)
				{
					case TxEnum.PackageType.Audio:
						return PackTypes.AUDIO;
					case TxEnum.PackageType.Video:
						return PackTypes.BStrm;
					default:
						return PackTypes.NONE;
				}
			}

			/// <summary>
			/// Video and audio names share the numbers 0 to 2 (H264 and ADPCM are both 0), so a
			/// bare value does not say which codec is meant and ToString may return either name.
			/// The pack type gives the context.
			/// </summary>
			public enum CodecMaps : byte
			{
				H264 = 0,
				JPEG = 1,
				MPEG4 = 2,
				HEVC = 3,
				ADPCM = 0,
				PCMA = 1,
				PCMU = 2,
			}

			/// <summary>
			/// One byte at the start of each tag-length-value entry. Of these, only MotionRect,
			/// VideoNeedFilter and CameraName are written by the methods in this class.
			/// </summary>
			public enum Tags : byte
			{
				MotionRect = 1,
				ExtInfo = 2,//PAL,NTSC type, Recorder ID, Fast Backward and Forward, Keyframe Or Not
				TrapAlarm = 3,
				FzAlarm = 4,
				DavidDoorTxt = 5,
				RefSize = 6,
				POSData = 7,
				POSEMFDData = 8,
				DTOffset = 9,
				PosOsd = 10,
				Fisheye = 11,
				EJLines = 12,
				VideoNeedFilter = 13,
				CameraName = 14,
				IBoxAlarmInfo = 15,
				MotionEnhancedAlarm = 16,
				[Obsolete]
				LPR = 17,
				ROI_LPRInfo = 18,
				IsReconnectFrame = 19,
				LocalAudio = 20,
			}

			/// <summary>
			/// 寫進檔案的「SAMPLE_HEADER」結構
			/// </summary>
			[StructLayout(LayoutKind.Sequential, Pack = 1)]
			public struct SAMPLE_HEADER
			{
				/// <summary>
				/// With Pack = 1 the header marshals to 68 bytes with no padding. PackType counts
				/// as a 4-byte int because PackTypes has no declared underlying type, while
				/// CodecMap is one byte because CodecMaps is declared as byte.
				/// </summary>
				public PackTypes PackType;
				/// <summary>
				/// The byte arrays are copied inline at their fixed SizeConst widths. GetHeader
				/// supplies AlarmStat and CameraName at exactly 4 and 32 bytes.
				/// </summary>
				[MarshalAs(UnmanagedType.ByValArray, SizeConst = 6, ArraySubType = UnmanagedType.I1)]
				public byte[] MacAddr;
				public int Time_T;
				public byte IsKeyFrame;
				[MarshalAs(UnmanagedType.ByValArray, SizeConst = 4, ArraySubType = UnmanagedType.I1)]
				public byte[] AlarmStat;
				[MarshalAs(UnmanagedType.ByValArray, SizeConst = 32, ArraySubType = UnmanagedType.I1)]
				public byte[] CameraName;
				public byte CamNo;
				public int LastFrame;// 有3種用法，分別是：『此Camera 觸發的Record 點』 or 『前一個Keyframe』 or 『前一段Audio 定位點』

				//Video 用到的參數
				public byte FormatMap;
				public CodecMaps CodecMap;
				public byte DeInterlace;
				public int LastIFrame;	//only for encode
				public byte FPS;
				public short FrameWidth;
				public short FrameHeight;
			}

			/// <summary>
			/// Pins the managed buffer so the garbage collector cannot move it while StructureToPtr
			/// writes through the raw address, then unpins it. Passing false is correct because the
			/// fresh buffer holds no earlier structure to release. Multi-byte fields come out in
			/// native byte order.
			/// </summary>
			public static byte[] HeaderToArray(SAMPLE_HEADER header)
			{
				byte[] bytes = new byte[Marshal.SizeOf(header)];
				GCHandle obj_handle = GCHandle.Alloc(bytes, GCHandleType.Pinned);
				Marshal.StructureToPtr(header, obj_handle.AddrOfPinnedObject(), false);
				obj_handle.Free();
				return bytes;
			}

			/// <summary>
			/// CamNo, LastFrame, FormatMap and LastIFrame are not assigned and stay 0, and
			/// DeInterlace is set to 0 explicitly. CodecMap is the tail's raw byte cast to
			/// CodecMaps.
			/// </summary>
			public static SAMPLE_HEADER GetHeader(FramePackage frame)
			{
				return new SAMPLE_HEADER
				{
					PackType = GetPackType(frame),
					CodecMap = (CodecMaps)frame.Tail.CodecMap,
					MacAddr = BigEndianConverter.MacToBytes(frame.mac),
					Time_T = frame.Time,
					IsKeyFrame = (byte)(frame.IsKeyFrame ? 1 : 0),
					AlarmStat = GetAlarmStat(frame),
					CameraName = GetCameraName(frame),
					DeInterlace = 0,
					FrameWidth = frame.Tail.FrameWidth,
					FrameHeight = frame.Tail.FrameHeight,
					FPS = frame.Tail.FPS,
				};
			}

			/// <summary>
			/// Packs three tail flags into bits 1 to 3 of the first byte, leaving bit 0 clear.
			/// Sensor and Motion set gives 0b1010 = 10. The other three bytes stay zero to fill the
			/// header's 4-byte field.
			/// </summary>
			private static byte[] GetAlarmStat(FramePackage frame)
			{
				byte stat = 0;
				if (frame.Tail.AlarmStat_Sensor != 0)
				{
					stat |= (1 << 1);
				}
				if (frame.Tail.AlarmStat_VLoss != 0)
				{
					stat |= (1 << 2);
				}
				if (frame.Tail.AlarmStat_Motion != 0)
				{
					stat |= (1 << 3);
				}

				byte[] arr = new byte[4];
				arr[0] = stat;
				return arr;
			}

			/// <summary>
			/// Trims trailing NULs from the tail's char array, encodes the rest as UTF-8, then
			/// Array.Resize cuts or zero-pads it to the header's 32 bytes. A 40-byte name loses its
			/// last 8 bytes; a 10-byte name gets 22 zero bytes.
			/// </summary>
			private static byte[] GetCameraName(FramePackage frame)
			{
				var enc = System.Text.Encoding.UTF8;
				var str = new string(frame.Tail.CameraName).TrimEnd('\0');
				var ret = enc.GetBytes(str);
				Array.Resize(ref ret, 32);
				return ret;
			}

			//-------------------------------------
			//Tag 說明
			//每個Tag 的格式均為 tag(1 byte) + length(4 byte) + value(X byte)
			//-------------------------------------
			//Tag.MotionRect
			//	value:
			//		left(4 byte) + top(4 byte) + right(4 byte) + bottom(4 byte)
			//		(共 4 組 * 每組 16 byte = 64 byte)
			private static void WriteTag_Motion(BinaryWriter writer, FramePackage frame)
			{
				// A null or empty list writes no tag at all, not an empty one.
				if (frame.RectList == null) { return; }
				if (frame.RectList.Count <= 0) { return; }

				writer.Write((byte)Tags.MotionRect);	//tag
				writer.Write((int)64);				//length
				for (int i = 0; i < frame.RectList.Count; i++)
				{
					var rt = frame.RectList[i];
					// Left, Top, Right and Bottom are ints, so BinaryWriter writes 4 little-endian
					// bytes for each. Right and Bottom are X + Width and Y + Height.
					writer.Write(rt.Left);
					writer.Write(rt.Top);
					writer.Write(rt.Right);
					writer.Write(rt.Bottom);
				}

				//補足不足的宏範圍
				for (int i = frame.RectList.Count; i < 4; i++)
				{
					// With 2 rectangles, the first loop writes 32 bytes and this loop adds two
					// zero groups of 16, filling the 64 bytes stated as the length.
					writer.Write(0);
					writer.Write(0);
					writer.Write(0);
					writer.Write(0);
				}
			}

			//Tag.VideoNeedFilter
			//	value:
			//		bool,視訊品質不好(訊號不穩或編碼設定差)
			private static void WriteTag_VideoNeedFilter(BinaryWriter writer, FramePackage frame)
			{
				// The tag is left out when the flag is false, so a missing tag means false. When
				// present it takes 6 bytes: the tag byte, an Int32 length of 1 and a value byte of
				// 1.
				if (!frame.VideoNeedFilter) { return; }

				writer.Write((byte)Tags.VideoNeedFilter);	//tag
				writer.Write((int)1);			//value length
				writer.Write((byte)1);			//value
			}

			//Tag.CameraName
			//	value:
			//		string, camera name
			private static void WriteTag_CameraName(BinaryWriter writer, FramePackage frame)
			{
				var str = new string(frame.Tail.CameraName).TrimEnd('\0');
				// An empty or all-NUL name writes no tag. The length is the UTF-8 byte count, so
				// "Gate" gives 4, and multi-byte characters give more bytes than characters.
				// Unlike the header's 32-byte field, the name is not truncated here.
				if (string.IsNullOrEmpty(str)) { return; }
				var buffer = System.Text.Encoding.UTF8.GetBytes(str);

				writer.Write((byte)Tags.CameraName);	//tag
				writer.Write(buffer.Length);			//length
				writer.Write(buffer, 0, buffer.Length);	//value
			}

			/// <summary>
			/// Lays out one sample in four parts: the payload, the 68-byte header, the tag entries,
			/// then a 4-byte trailer. The trailer counts header plus tag bytes, excluding the
			/// payload and itself, so a reader can find the header from the end. For a 1000-byte
			/// payload and one 6-byte VideoNeedFilter tag, the trailer is 74 and the array is 1078
			/// bytes, so the header starts at 1078 - 4 - 74 = 1000.
			/// </summary>
			public static byte[] GetFrameData(FramePackage frame, SAMPLE_HEADER sampleHeader)
			{
				using (MemoryStream ms = new MemoryStream())
				using (BinaryWriter writer = new BinaryWriter(ms))
				{
					// frame.data must not be null. Its length is also subtracted below so the
					// trailer excludes the payload.
					writer.Write(frame.data, 0, frame.data.Length);

					//序列化 SAMPLE_HEADER結構
					var bytes = CMS_REC_Structures.HeaderToArray(sampleHeader);
					writer.Write(bytes, 0, bytes.Length);

					//以下使用tag長度value做序列化
					WriteTag_Motion(writer, frame);
					WriteTag_VideoNeedFilter(writer, frame);
					WriteTag_CameraName(writer, frame);

					// Flushed first so ms.Position counts every byte written before the trailer.
					writer.Flush();

					//最後再把 總元素長度 序列化，最後索引即可倒推回來
					writer.Write((Int32)(ms.Position - frame.data.Length));

					writer.Flush();
					return ms.ToArray();
				}
			}

			/// <summary>
			/// Collects per-MAC, per-pack-type entries and sample counts for one file. It
			/// serializes them as a fixed header followed by an entry table.
			/// </summary>
			public class CMacInFile
			{
				public uint fileStartTime;
				public uint fileEndTime;
				/// <summary>
				/// Seeded with all four non-NONE pack types at zero because Write reads them
				/// through the indexer, which throws KeyNotFoundException for a missing key. NONE
				/// has no entry.
				/// </summary>
				public Dictionary<PackTypes, int> sampleCount = new Dictionary<PackTypes, int>
				{
						{PackTypes.BStrm,0},
						{PackTypes.LStrm,0},
						{PackTypes.AUDIO,0},
						{PackTypes.RStrm,0},
			};
				/// <summary>
				/// Keyed through GetKey, so one MAC can hold a separate entry for each pack type.
				/// </summary>
				Dictionary<string, CMacInfo> _info = new Dictionary<string, CMacInfo>();

				public class CMacInfo
				{
					public byte CamNo;
					public string CameraName;
					public uint StartTime;
					public uint EndTime;
				}//end of CMacInfo 


				/// <summary>
				/// Appends the pack type's number to the MAC: "001122334455" with BStrm gives
				/// "0011223344551". MacInFileToArray splits the key at position 12 and reads one
				/// digit, so it relies on a 12-character MAC and pack types below 10.
				/// </summary>
				public static string GetKey(string mac, PackTypes packType)
				{
					return string.Format("{0}{1}", mac, (byte)packType);
				}

				/// <summary>
				/// Returns null when the pair has no entry, rather than throwing.
				/// </summary>
				public CMacInfo GetValue(string mac, PackTypes packType)
				{
					string key = GetKey(mac, packType);
					if (_info.ContainsKey(key)) { return _info[key]; }
					return null;
				}

				/// <summary>
				/// Overwrites any entry already stored for the same MAC and pack type.
				/// </summary>
				public void Add(string mac, PackTypes packType, CMacInfo macInfo)
				{
					_info[GetKey(mac, packType)] = macInfo;
				}

				/// <summary>
				/// Produces the whole block through Write: two uint times, three Int32 counts, then
				/// MacInFileToArray's output.
				/// </summary>
				public byte[] ToArray_AVI()
				{
					using (var ms = new MemoryStream())
					using (var writer = new BinaryWriter(ms))
					{
						this.Write(writer);
						writer.Flush();
						return ms.ToArray();
					}
				}

				/// <summary>
				/// Writes a version byte of 0, then one 66-byte entry per key: 6 MAC bytes parsed
				/// from hex pairs, the pack type byte, CamNo, a 50-byte UTF-8 name, StartTime and
				/// EndTime. No entry count is written, so (length - 1) / 66 gives it; two entries
				/// make 133 bytes. Entries follow the dictionary's enumeration order.
				/// </summary>
				public byte[] MacInFileToArray()
				{
					using (var ms = new MemoryStream())
					{
						using (var writer = new BinaryWriter(ms))
						{
							int version = 0;
							writer.Write((byte)version);
							foreach (string key in _info.Keys)
							{
								string macStr = key.Substring(0, 12);
								// Convert.ToByte with base 16 turns each two-character pair into
								// one byte, so "1A" becomes 26. A non-hex character throws
								// FormatException.
								for (int i = 0; i < 6; i++) { writer.Write(Convert.ToByte(macStr.Substring(i * 2, 2), 16)); }
								writer.Write((byte)int.Parse(key.Substring(12, 1)));
								var macInfo = _info[key];
								writer.Write(macInfo.CamNo);  //型態：ubyte NumOfStream DEFAULT 0;
								var bName = System.Text.Encoding.UTF8.GetBytes(macInfo.CameraName);
								// Resized to exactly 50 bytes, truncating a longer UTF-8 name and
								// zero-padding a shorter one, so every entry keeps the same width.
								Array.Resize(ref bName, 50);
								writer.Write(bName, 0, 50);//型態：CHAR[50] CAMERANAME DEFAULT '';
								writer.Write(macInfo.StartTime);
								writer.Write(macInfo.EndTime);
							}
							return ms.ToArray();
						}
					}
				}

				void Write(BinaryWriter writer)
				{
					writer.Write(fileStartTime);
					writer.Write(fileEndTime);
					// BStrm and RStrm share the first count; LStrm and AUDIO each get their own.
					writer.Write(sampleCount[PackTypes.BStrm] + sampleCount[PackTypes.RStrm]);
					writer.Write(sampleCount[PackTypes.LStrm]);
					writer.Write(sampleCount[PackTypes.AUDIO]);
					var bytes = MacInFileToArray();
					writer.Write(bytes, 0, bytes.Length);
				}
			}
		}

		public class SyncPlayInfo
		{
			public CTxTcp.PlayActionCode Action;
			public TxEnum.PlayStreamType type;
			public int SeekTime;
			public int StartTime;
			public int EndTime;
			public TxEnum.PlaySeekMode SeekMode;
			public TxEnum.PlaybackWay Way;
			public TxEnum.AlarmLogType AlarmLogType;
			public int ActionSN;
			/// <summary>
			/// Not initialized here, so it stays null until assigned.
			/// </summary>
			public List<SyncPlay> PlayList;
			public bool I_Frame_Only;
		}

		public class CLPRPointsInfo
		{
			public bool isWhite;

			//空間換取時間，塞四角形的四點
			public Point[] LPRPoints;

			public string LPRString = "";

			/// <summary>
			/// Copies pts into a new array, so later changes to the list do not reach LPRPoints.
			/// pts must not be null.
			/// </summary>
			public CLPRPointsInfo(List<Point> pts, string lprStr, bool isWhiteList)
			{
				LPRPoints = pts.ToArray();
				LPRString = lprStr;
				isWhite = isWhiteList;
			}
		}

		/// <summary>
		/// NIC網路連線設定
		/// </summary>
		public class NICSettings
		{
			public string Id = "{00000000-0000-0000-0000-000000000000}";
			public string Name = "LAN-WINNVR";
			public int DHCPTimeOut;			//0:啟動時一直到拿到IP為止，>0:啟動時會偵測網路卡更動、如果拿不到IP就走靜態IP
			public int TCPListenPort = 34000;		//TCP監聽PORT
			public string IP = "192.168.2.1";
			public string Gateway = "192.168.2.254";
			public string SubMask = "255.255.255.0";
			/// <summary>
			/// 1000000000 bps is 1 Gbps.
			/// </summary>
			public long Speed = 1000000000;	//bps
			public bool Lock;				//已挑選的NIC設定並鎖住，不因網路卡增減而改動
		}

		public class NICInfo
		{
			public long Speed;					//bps
			public string ID = "";		//Description
			public string Description = "";		//Description
			public string Name = "";			//Name
			public string IP = "";
			public string Submask = "";
			public string Gateway = "";
			public bool DHCPEnabled = true;		//是否是DHCP
			public string mac = "";
		}

		/// <summary>
		/// NVR系統資訊記錄
		/// </summary>
		public class NVRBasicInfo
		{
			public string DeviceName = "Default";			//NVR名稱
			public string FwVersion = "6.0.0.0";			//韌體版本
			public string MD5UID = "DEFAULT_UID_HASH";
			public string MD5PWD = "DEFAULT_PWD_HASH";
			public int TCPListenPort = 34000;				//Listen PORT
			public int TCPListenNum = 16;					//Listen個數目，才能同時接受多個TCP連線
			public string TimeZoneID = "";			//ex. Taipei UTC+8
			public int MaxBufferSec = 10;					//影音封包的緩衝記憶體計算（多久的時間）
			/// <summary>
			/// 1048576 is 1024 × 1024 bytes.
			/// </summary>
			public int MaxBufferSize = 1048576;			//不管MaxBufferSec幾秒，最少要保存 1048576=1MB * 10
			/// <summary>
			/// Under the stated formula, 128 gives 800 MB, the reboot threshold 256 gives 1600 MB,
			/// and ThresholdWriteSize 64 gives 400 MB.
			/// </summary>
			public int ThresholdBuzzerWriteSize = 128;		//0:不啟用， filesize = ThresholdWriteSize * 6.25MB
			public int ThresholdRebootWriteSize = 256;	//0:不啟用， filesize = ThresholdWriteSize * 6.25MB
			public int ThresholdWriteSize = 64;			//每個硬碟大約可寫入檔案數X，X*6.25(MB)=?
			public string NTPServer = "";					//time.stdtime.gov.tw
			public int MaxClearBuffer = 10;				//sec
			/// <summary>
			/// These three timings are bytes, so each ranges from 0 to 255 seconds.
			/// </summary>
			public byte PreAlarm;//預錄 Interval時間，單位為秒(s)
			public byte AfterAlarm;//後錄 Trigger開始後的錄製，單位為秒(s)
			public byte KeepAlarm;//續錄 Trigger結束後繼續錄製，單位為秒(s)
			public bool AlarmFullSpeed;//忘記定義
			public bool AlarmRecordWholeCourse;//忘記定義
			public int MappingNo;//NVR搆娃號碼
			public bool BuzzerEnable;//警報器是否打開 0:未打開, 1:打開
			public short BuzzerDuration;//警報器時間長度,-1代表ToggleMode
			public int DaylightStart;
			public int DaylightEnd;
			public bool DaylightEnable;//啟用日光節約時間 0:停用, 1:啟用
			public short UTCOffset;
			public int RecycleStartTime;
			public bool DNSUsed;//NVREnableDDNS
			public bool NTPEnable;//啟用時間校正 0:停用, 1:啟用
		}

		/// <summary>
		/// 檔案復原
		/// </summary>
		public class CRecoveryFileEventArgs : EventArgs
		{
			public enum Status : byte
			{
				Start,
				Success,
				Failed,
				Finished,
			}

			public string local_mac;
			public string redundant_mac;
			public int fileCount;
			public int currentFile;
			public Status status;
		}

		/// <summary>
		/// 讀卡資訊類別 2014-04-25
		/// </summary>
		public class CCardReaderInfo : EventArgs
		{
			/// <summary>
			/// The five-second limit that showDuration is measured against.
			/// </summary>
			public static readonly TimeSpan SHOW_DUR_MAX = TimeSpan.FromSeconds(5);

			public ushort ReaderNo;
			public TxEnum.CardStatus CardState;
			/// <summary>
			/// Falls back to ReaderNo as text when no name is set. Reader 3 with an empty or null
			/// name reports "3", so DoorName is never empty.
			/// </summary>
			public string DoorName
			{
				get
				{
					return string.IsNullOrEmpty(this._doorName) ? ReaderNo.ToString() : this._doorName;
				}
				set
				{
					this._doorName = value;
				}
			}
			public string UserName = string.Empty;//UID
			public string CardId = string.Empty;
			public DateTime TrigTime;

			public Stopwatch showDuration = new Stopwatch();//顯示秒數(超過預設SHOW_DUR_MAX則關閉畫面提示)
			public string camMac = string.Empty;//NVR_mac 2013-12-25

			/// <summary>
			/// Backing store for DoorName; it may be empty even though the property is not.
			/// </summary>
			private string _doorName = string.Empty;
		}

		//microBlock資料結構(64BYTE header + nBlooks(element=1 byte)) 2014-07-24
		public class CMicroBlocks
		{
			public int ch;
			public Size blockSize;
			public Size frameSize;
			/// <summary>
			/// Not initialized, so a CMicroBlocks created by CMicroBlocksLog starts with
			/// blockValues null.
			/// </summary>
			public List<byte> blockValues;
		}

		/// <summary>
		/// 極微變化記錄
		/// </summary>
		public class CMicroBlocksLog
		{
			public int LogIndex;
			public int frameTime;				//檔案時間(time_t)
			public int fileNo;					//檔案編號
			public int frameIndex;				//frame編號
			public CMicroBlocks blocks = new CMicroBlocks();
		}

		public class CBlockSearchCondition
		{
			public int recNo;
			public DateTime startTime_utc;
			public DateTime endTime_utc;
			public int delta_sec = 1;
			public byte threshold;
			public byte block_col_count;
			public byte block_row_count;
			public List<int> checking_block_indexes = new List<int>();

			public CBlockSearchCondition() { }

			/// <summary>
			/// Reads fields in the order WriteToDescriptor writes them. The index count is checked
			/// against the remaining bytes divided by 4 because each index is one Int32: with 20
			/// bytes left, 5 indexes pass and 6 throw. A negative count passes the check and reads
			/// no indexes.
			/// </summary>
			public CBlockSearchCondition(BEMemoryStream ms)
			{
				this.recNo = ms.ReadInt32();
				this.startTime_utc = ms.ReadTimeT();
				this.endTime_utc = ms.ReadTimeT();
				this.delta_sec = ms.ReadInt32();
				this.threshold = (byte)ms.ReadByte();
				this.block_col_count = (byte)ms.ReadByte();
				this.block_row_count = (byte)ms.ReadByte();
				var cnt = ms.ReadInt32();
				if (cnt > (ms.Length - ms.Position) / 4)
				{
					throw new InvalidDataException("Block index count exceeds the available data.");
				}
				for (int i = 0; i < cnt; i++) { this.checking_block_indexes.Add(ms.ReadInt32()); }
			}

			/// <summary>
			/// Writes into the caller's stream without a length prefix, so the reader must start
			/// exactly at this condition. Both times go through one WriteTimeT call, which the
			/// constructor reads back with two ReadTimeT calls.
			/// </summary>
			public void WriteToDescriptor(BEMemoryStream ms)
			{
				ms.WriteInt32(this.recNo);
				ms.WriteTimeT(this.startTime_utc, this.endTime_utc);
				ms.WriteInt32(this.delta_sec);
				ms.WriteByte(this.threshold);
				ms.WriteByte(this.block_col_count);
				ms.WriteByte(this.block_row_count);
				ms.WriteInt32(this.checking_block_indexes.Count);
				foreach (var i in this.checking_block_indexes) { ms.WriteInt32(i); }
			}
		} //CBlockSearchCondition

		public struct AlarmInfo
		{
			public TxEnum.AlarmLogType Type;
			public bool IsAlarmOn;
			public byte ChannelID;
			public List<Rectangle> RectList;
		}

		/// <summary>
		/// 記錄Log報警的訊息
		/// </summary>
		[Serializable]
		public struct AlarmLogInfo
		{
			public int RecNo;
			public string MAC;
			public int StartTime;
			public int EndTime;
			public TxEnum.AlarmLogType Type;
			public string CameraName;//Camera Name 需從NVR的Record中尋找對應的名字
		}

		public struct AlarmSetting
		{
			public string MAC;
			public byte PreAlarm;
			public byte PostAlarm;
			public byte KeepAlarm;
			public bool FullSpeed;
			public bool AlarmRecordWholeCourse;
		}

		/// <summary>
		/// 聲音訊號封包
		/// </summary>
		public struct AudioFrameInfo
		{
			public ushort TotalPackets;// TOTALPACKETS 聲音資料的封包總數
			public uint Length;// LENGTH 聲音資料的封包總長度
			public byte[] Data;// 聲音資料
			public GCHandle GCH;
			public IntPtr Ptr;
		}

		/// <summary>
		/// 聲音訊號標頭sample Header
		/// dwFlags = 0x10
		/// dwStreamCnt = 1
		/// </summary>
		public struct AudioHeaderInfo
		{
			public int FccType;// FCCTYPE 類型 "auds" 忘記定義
			public int FccHandler;//CHANNELS + BITSPERSAMPLE
			public short Priority;//串流的優先程度 忘記定義
			public short Language;//語言 忘記定義
			public int StreamId;//聲音 忘記定義
			public short Channels;// (1/2/4/8/16/32) 單聲道(1)/雙聲道(2)/四聲道(4)/八聲道(8)/十六聲道(16)
			public short BitsPerSample;// (4/8)
		}

		public struct CMSSettings
		{
			public bool Sensor_Installed;	//PTZ是否有裝設sensor
			public bool PTZ_Enabled;		//是否支援PTZ
			public bool AudioIn_Enabled;	//是否支援Audio
			public bool AudioOut_Enabled;	//是否支援Audio
			public bool DNS_Register_Enabled;//是否支援DNS註冊
			//----------
			public byte AudioIn_Volumn;		//錄音輸入音量調整
			public short MappingNo;			//NVR綁定號碼
			public short SensorPreset;		//sensor index 初始位置
		}

		/// <summary>
		/// IPC間傳送訓息用
		/// </summary>
		public struct CopyDataStruct
		{
			public IntPtr dwData;
			public int cbData;
			public IntPtr lpData;
		}

		/// <summary>
		/// DB紀錄錄影檔案信息
		/// </summary>
		[Serializable, StructLayout(LayoutKind.Sequential, Pack = 1)]
		public struct DBFileInfo
		{
			public uint SerialNumber;
			public int RecNo;
			public string Driver;			// DRIVER 記錄檔 檔名
			public string Volume;			// VOLUME 磁碟標籤
			public string mac;				// 型態：VARCHAR(12) MAC DEFAULT '';				
			public string CameraName;		// CAMERANAME varchar(50)
			public string FileName;			// 型態：VARCHAR(20) FILENAME DEFAULT '';
			public string FullFileName;		// 型態：VARCHAR(80) FULLFILENAME DEFAULT ''
			public long UseSpace;			// 型態：INT USESPACE DEFAULT 0	
			public int StartTime;			// 型態：INT STARTTIME DEFAULT 0	 
			public int EndTime;				// 型態：INT ENDTIME DEFAULT 0	  
			public TxEnum.FileStatus Status;// FILE_OK""->正常檔案 ,FILE_Lock-"LOCK"->鎖住檔案無法re-write ,FILE_REDUNTANT-"REDUNTANT"->Redundant檔案 ,FILE_INDEX-"INDEX"->Index檔案
			public int AviFrameIndex;		// 型態：INT AVIFRAMEINDEX DEFAULT 0	
			public int MasterTime;			// 型態：INT MASTERTIME DEFAULT 0	 
			public int SlaveTime;			// 型態：INT SLAVETIME DEFAULT 0	
			public bool OpenFlag;			// 型態：TINYINT OPENFLAG DEFAULT 0	 
			public int ErrNum;				// 型態：INT ERRNUM DEFAULT 0	
			public string RedundantMac;
			public long RedundantFileNo;
			public string DirName;          // 型態：TEXT DIRNAME DEFAULT NULL 
		}

		/// <summary>
		/// DB紀錄HD硬碟信息
		/// </summary>
		public struct DBHDInfo
		{
			public string Driver; // 型態：VARCHAR(10) DRIVER DEFAULT 
			public string Volume; // 型態：VARCHAR(20) VOLUME DEFAULT 
			public long UseSpace; // 型態：INT USESPACE DEFAULT 0
			public long TotalSpace; // 型態：INT TOTALSPACE DEFAULT 0
			public int TotalFiles; // 型態：INT TOTALFILES
			public long StartNo; // 型態：INT STARTNO DEFAULT 0
			public long EndNo; // 型態：INT ENDNO DEFAULT 0
			public int Order; // 型態：INT ORDERID DEFAULT 0
			public int Slot; // 型態：INT SLOT DEFAULT 0
			public TxEnum.HDStatus Status; // 主要定義於HD_UNKNOWN	未知狀態，HD_OK 正常,HD_WARNING 警告,HD_ERROR	損壞,HD_SWITCHING		更換HD中,HD_SKIP	跳過該硬碟
		}

		/// <summary>
		/// 影音封包
		/// </summary>
		public struct FramePackage
		{
			/// <summary>
			/// FramePackage is a struct, so assignment copies it. The reference fields, such as
			/// data, RectList and the dictionaries, are shared between copies, and all of them
			/// default to null.
			/// </summary>
			public TxEnum.PackageType type;		//是視訊 or 音訊
			public byte[] data;					//資料存放處
			public int ShowNo;					//VMS中顯示的次序號碼
			public int RecNo;					//NVR中MAC的權重
			public int FrameIndex;
			public int Time;
			public int SecTick;
			public bool IsKeyFrame;
			public string mac;
			public CTxTcp.PlayActionCode Mode;
			public FrameTail Tail;
			public List<Rectangle> RectList;
			public CNVRClientRead.PackageFlag Flag;
			public int ActionSN;
			public bool Reverse;				//反向播放
			public bool VideoNeedFilter;
			public bool CameraTampering;
			public Dictionary<IVSTypes, List<Point[]>> ivsPoints;
			public Dictionary<IVSTypes, List<CObjectRectInfo>> motionEnhancedInfo;
			public List<CLPRPointsInfo> lprInfos;
			public string cardText;
			public CMicroBlocks microBlocks;
		}

		[StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Unicode)]
		public struct FrameTail
		{
			public int PackType;
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 6)]
			public byte[] MAC;
			public int UTCTime;
			public byte IsKeyFrame;
			public byte NumStream;
			public byte RecNo;//NVR Mapping Num
			public byte Reserve1;
			public byte AlarmStat;
			public byte AlarmStat_Sensor;
			public byte AlarmStat_VLoss;
			public byte AlarmStat_Motion;
			/// <summary>
			/// With CharSet.Unicode, each of the 32 chars marshals as two bytes, so the name takes
			/// 64 bytes. GetCameraName and WriteTag_CameraName trim its trailing NULs.
			/// </summary>
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
			public char[] CameraName;
			public byte CamNo;
			public byte FormatMap;// 型態：ubyte FORMATMAP DEFAULT 0
			public byte CodecMap;// 型態：ubyte CODECMAP DEFAULT 0
			public byte DeInterlace;// 型態：ubyte DEINTERLACE DEFAULT 0	   
			public byte FPS;//型態：ubyte FPS DEFAULT 0
			public short FrameWidth;// 型態：uint16 FRAMEWIDTH DEFAULT 0	   
			public short FrameHeight;// 型態：uint16 FRAMEHEIGHT DEFAULT 0
			public short MotionRefWidth;
			public short MotionRefHeight;
		}//FrameTail

		[StructLayout(LayoutKind.Sequential, Pack = 1)]
		public struct HighPointInfo11111
		{
			public string A;//長度
			public string B;//Index Position
		}

		public struct NVRSysTime
		{
			// SYSDATE 型態：datetime SYSDATE DEFAULT NULL
			public System.DateTime UTCTime;

			// 型態：TINYINT UTCOFFSET MINVALUE -12 DEFAULT 8 單位為小時，約會-12~12之間
			public short UTCOffset;

			/// <summary>
			/// 夏令時間開始
			/// </summary>
			public DateTime DaylightStartTime;
			/// <summary>
			/// 冬令時間開始
			/// </summary>
			public DateTime DaylightEndTime;
			public ushort DaylightOffset;
			public bool DaylightEnabled;

			/// <summary>
			/// 時區(文字敍述)
			/// </summary>
			public string TimeZoneID;
		}

		public struct OtherChannelInfo
		{
			public TxEnum.OtherChannelID ChannelID;
			public int Width;
			public int Height;
			public int BitRate;
			public int IPInterval;
			public bool Interlace;
		}

		/// <summary>
		/// 遠端控制USER端播放控制的動作
		/// </summary>
		public struct PlayInfo
		{
			public CTxTcp.PlayActionCode Action;	//天使->(PLAY,BACKWARD,FORWARD,SEEK,STOP,PAUSE)，惡魔->(I_FRAME_MODE,ALL_FRAME_MODE,INFORM_NVR_SYNC_RECLOG), 忘記定義->(ST_REALTIME,STOP_REALTIME,ST_RECLOG,SEEK_RECLOG)
			public int ShowNo;
			public int RecNo;
			public string MAC;
			public TxEnum.PlayStreamType type;  //STREAM_H264=0 , STREAM_MPEG4 , STREAM_AUDIO , STREAM_MJPEG 
			public int SeekTime;
			public int StartTime;
			public int EndTime;
			public TxEnum.PlaySeekMode SeekMode;// SeekMode 忘記定義
			public TxEnum.PlaybackWay Way;		// Way 0:一般播放, 1:最大播放範圍錄影記錄S
			public TxEnum.AlarmLogType AlarmLogType;// LogType 0:一般播放, 其他值:Alarm觸發
			public int ActionCode;
			public bool I_Frame_Only;
		}

		/// <summary>
		/// 回應所使用的Camera Status資訊
		/// </summary>
		public struct ResponseCameraStatusInfo
		{
			public string mac;
			public string Name;
			public bool Connection;// True/False:目前Camera是否連線正常
			public bool Record;// True/False:目前Camera Mac是否有在錄影
		}

		/// <summary>
		/// 回應所使用的HD Status資訊
		/// </summary>
		public struct ResponseHDStatusInfo
		{
			public string Driver;
			public int TotalSpace;
			public int AvailableSpace;
			public TxEnum.HDStatus Status;
			public int Slot;
			public bool Work;
		}

		/// <summary>
		/// NVR排程設定時間，錄影記錄時間範圍
		/// </summary>
		public struct ScheduleInfo
		{
			public int RecNo;
			public string MAC;
			public TxEnum.ScheduleType Type;
			/// <summary>
			/// Under that bit layout, Monday and Wednesday set bits 0 and 2, giving 5.
			/// </summary>
			public byte Weekly;		//bit0=Mon,bit1=Tue,...,bit6=Week
			public int StartTime;
			public int EndTime;
		}

		/// <summary>
		/// 多個Frame
		/// </summary>
		public struct SyncPlay
		{
			public int ShowNo;
			public int RecNo;
			public string MAC;
		}

		[StructLayout(LayoutKind.Sequential, Pack = 1)]
		public struct HighPointInfo
		{
			/// <summary>
			/// Copied inline as exactly 32 bytes when marshaled.
			/// </summary>
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
			public byte[] SlotStatus;
			public int Status;
			public int SlotCount;
		}

		[StructLayout(LayoutKind.Sequential, Pack = 1)]
		public struct SystemInfo
		{
			/// <summary>
			/// A bool marshals as a 4-byte Win32 BOOL by default, so this struct is 4 bytes despite
			/// Pack = 1.
			/// </summary>
			public bool UseHighPoint2340;
		}

		/// <summary>
		/// 影像訊號封包
		/// </summary>
		public struct VideoFrameInfo
		{
			public ushort TotalPackets;// TOTALPACKETS 影像資料的封包總數
			public uint Length;// LENGTH 影像資料的封包總長度
			public byte[] Data;// 影像資料
			public GCHandle GCH;
			public bool IFrame;
			public IntPtr Ptr;
		}
	}
}
