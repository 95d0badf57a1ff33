/*
 * Validates framed UDP packets exchanged with network modules, decodes them into ResponseInfo
 * values and hands the results to subscribers. Parse checks the marker bytes at both ends, the
 * command code in bytes 1 and 2, and the checksum in the next-to-last byte. It then copies the
 * frame and builds a ResponseInfo from it. The ResponseInfo constructor fills defaults and then
 * reads fields at fixed offsets chosen by the command code. Only results with IsCMD_OK set reach
 * OnDeviceResponse handlers, which run on the thread that called Parse.
 */
using System;
using System.Collections.Generic;
using System.Net ;
using System.Net.Sockets;
using System.Net.NetworkInformation;
using System.Text;
using System.Threading;
using System.Data; 
using System.Data.SqlClient;


namespace AlneNix
{
	public class CTxUDPParser
	{
        #region -------- 預設對外封包種類 --------
        /// <summary>
        /// Parse reads neither this list nor InResponses: any code declared in UDPResponses passes
        /// its command check, and the arrays are public, static and writable.
        /// </summary>
        public static UDPResponses[] OutResponses = new UDPResponses[]
        {
            UDPResponses.QueryDevice,        //QueryDevice
            UDPResponses.QuaryIPLockState,   //QuaryIPLockState
            UDPResponses.DeviceResponse,     //DeviceResponse
        };
        #endregion

        #region -------- 預設接收封包種類 --------
        public static UDPResponses[] InResponses = new UDPResponses[]
        {
            UDPResponses.SetIPPort,              //setIP
            UDPResponses.SetSubMask,             //setSubnet
            UDPResponses.SetIPPortLock,          //setIpLock
            UDPResponses.SetAccount,             //SetAccount
            UDPResponses.Reboot,                 //Reboot
            UDPResponses.Reset,                  //Reset
            UDPResponses.QueryNumberOfDevicesConnected,     //QueryNumberOfDevicesConnected
        };
        #endregion 

        #region -------- 其他列舉型別 --------        
        /// <summary>
        /// No constructor case reads this code from a frame, so TIMSCode in results built by Parse
        /// holds its default TIMS_Vehicle_Stop.
        /// </summary>
        public enum EMU_TIMS_CODE : ushort
        {
            TIMS_Zero_Speed = 0,                  //零速
            TIMS_Next_Station = 1,                //下一站
            TIMS_Door_Close  = 2,                 //關門
            TIMS_KM10_Speed = 3,                  //通過10公里限速
            TIMS_Skip_Station = 4,                //越站
            TIMS_Vehicle_Stop = 5,                //抵達或越站
            TIMS_Arrive_one_quarter = 6,          //剩餘1/4站距
            TIMS_Arrive_one_half = 7,             //剩餘1/2站距
            TIMS_Arrive_three_quarter = 8,        //剩餘3/4站距
        }
        #endregion 

        #region -------- 其他結構 --------
        /// <summary>
		/// Created 2009/12/02
		/// 用來傳達一個完整的解碼後封包對象
		/// </summary>
        public struct ResponseInfo
        {
            public String DeviceName;
            public UDPResponses ResponseCMD;
            public CTxUDPDefine.TypeIDs TypeID;
            public String mac;
            public String ip;
            public int port;
            public TxStruct.AccountInfo MD5Account;
            public NetworkInfo network;
            public IpLockType LockType;
            public List<ChannelInfo> Channels;
            public String FwVer;
            /// <summary>
            /// Set only at the end of a case that read every field it needs. A command with no
            /// case, such as QueryNumberOfDevicesConnected, never sets it, so Parse drops those
            /// packets.
            /// </summary>
            public bool IsCMD_OK; //如果可以代表接收到的指令為所知道狀態。    
            public UInt16 VehicleID;
            public EMU_TIMS_CODE TIMSCode; //TIMS回傳代碼
            /// <summary>
            /// Bytes is the whole frame, with the start marker at 0 and the command at 1 and 2.
            /// Each field gets a default before the switch because a struct constructor must assign
            /// all fields. A case that breaks early keeps these defaults with IsCMD_OK false.
            /// </summary>
            public ResponseInfo(UDPResponses CMD, byte[] Bytes)
            {
                ResponseCMD = CMD;
                TypeID = CTxUDPDefine.TypeIDs.Empty;
                DeviceName = "";
                mac = "";
                ip = "";
                port = 0;
                MD5Account.Username = "";
                MD5Account.Password = "";
                FwVer = "";
                network.dhcpTimeOut = 0;
                // These defaults remain for commands whose case reads no gateway or mask, so
                // ToString still prints both for them.
                network.gw = IPAddress.Parse("192.168.2.254");
                network.mask = IPAddress.Parse("255.255.255.0");
                Channels = new List<ChannelInfo>();
                LockType = IpLockType.UnLock;
                VehicleID = 0;
                TIMSCode = EMU_TIMS_CODE.TIMS_Vehicle_Stop;
                IsCMD_OK = false;
                switch (CMD)
                {
                    case UDPResponses.QueryDevice:
                    case UDPResponses.DeviceResponse:
                        #region -------- 解析EMU網路模組回應封包 --------
                        // Twenty bytes is enough to reach the MAC, which ends at index 19.
                        if (Bytes.Length < 20)
                            break;
                        TypeID = (CTxUDPDefine.TypeIDs)Bytes[7];
                        ip = Bytes[11].ToString() + "." + Bytes[10].ToString() + "." + Bytes[9].ToString() + "." + Bytes[8].ToString();
                        // BitConverter reads in host byte order, so on a little-endian host the
                        // bytes 0x50, 0x00 give port 80.
                        port = BitConverter.ToUInt16(Bytes, 12);
                        mac = GetMac(Bytes, 14);
                        IsCMD_OK = true;
                        Bytes = null;
                        break;
                        #endregion
                    case UDPResponses.QuaryIPLockState:
                        #region -------- 解析查詢網路模組設定封包 後面有MAC長度為6 --------
                        // Thirteen bytes cover the six MAC bytes at 7 to 12, the only field this
                        // command carries.
                        if (Bytes.Length < 13)
                            break;
                        mac = GetMac(Bytes, 7);
                        IsCMD_OK = true;
                        Bytes = null;
                        break;
                        #endregion
                    case UDPResponses.Reboot:
                    case UDPResponses.Reset:
                        #region -------- 解析命令 後面有MAC長度為6 --------
                        if (Bytes.Length < 13)
                            break;
                        mac = GetMac(Bytes, 7);
                        IsCMD_OK = true;
                        Bytes = null;
                        break;
                        #endregion
                    case UDPResponses.NameMappingNoFwVerResponse:
                        #region -------- 解析查詢MAC/Device Name/Mapping No --------
                        // Layout: the MAC at 8 to 13 and the channel count at 14. Each channel
                        // then has a length byte, that many UTF-8 name bytes and a two-byte
                        // mapping number. A length byte and the firmware version come last.
                        if (Bytes.Length < 15)
                            break;
                        ChannelInfo CI;
                        Int32 iNo, iStart = 8;
                        byte len;
                        mac = GetMac(Bytes, iStart);
                        iStart += 6;
                        iNo = Bytes[iStart]; iStart++;
                        bool channelsComplete = true;
                        // Example: a count of 1 with a name length of 3 moves iStart from 15 to
                        // 16, then 19, then 21. The frame then needs more than 21 bytes for the
                        // version length. Channels read before a failed bound check stay in
                        // Channels, but IsCMD_OK stays false.
                        for (int i = 0; i < iNo; i++)
                        {
                            if (iStart >= Bytes.Length)
                            {
                                channelsComplete = false;
                                break;
                            }
                            CI = new ChannelInfo();
                            len = Bytes[iStart]; iStart++;
                            // Adding 2 makes room for the mapping number, so the name and the
                            // number are checked against the frame together.
                            if (iStart + len + 2 > Bytes.Length)
                            {
                                channelsComplete = false;
                                break;
                            }
                            CI.DeviceName = Encoding.UTF8.GetString(Bytes, iStart, len); iStart += len;
                            CI.MappingNo = BitConverter.ToUInt16(Bytes, iStart); iStart += 2;
                            Channels.Add(CI);
                        }
                        if (!channelsComplete || iStart >= Bytes.Length)
                            break;
                        len = Bytes[iStart]; iStart++;
                        // A version length of zero passes and gives an empty FwVer with IsCMD_OK
                        // true.
                        if (iStart + len > Bytes.Length)
                            break;
                        FwVer = Encoding.UTF8.GetString(Bytes, iStart, len); iStart += len;
                        IsCMD_OK = true;
                        Bytes = null;
                        break;
                        #endregion
                    case UDPResponses.SetIPPort:
                        #region -------- 設定網路模組IP及TCP Port --------
                        // Layout: MAC at 7 to 12, IP at 13 to 16 (lowest octet first), port at 17
                        // and 18, DHCP timeout at 19 and 20, and gateway at 21 to 24. Twenty-five
                        // bytes reach the end of the gateway.
                        if (Bytes.Length < 25)
                            break;
                        mac = GetMac(Bytes, 7);
                        ip = Bytes[16].ToString() + "." + Bytes[15].ToString() + "." + Bytes[14].ToString() + "." + Bytes[13].ToString();
                        port = BitConverter.ToUInt16(Bytes, 17);
                        network.dhcpTimeOut = BitConverter.ToUInt16(Bytes, 19);
                        byte[] btGW = new byte[4];
                        Array.Copy(Bytes, 21, btGW, 0, 4);
                        // Reversing puts the gateway in dotted order, as IPAddress(byte[]) takes
                        // the first byte as the first octet. Indexes 21 to 24 holding 4, 3, 2, 1
                        // become 1.2.3.4.
                        Array.Reverse(btGW);
                        network.gw = new IPAddress(btGW);
                        IsCMD_OK = true;
                        Bytes = null;
                        break;
                        #endregion
                    case UDPResponses.SetSubMask:
                        #region -------- 設定網路模組子遮罩及mac位置的其他資訊 --------
                        // Eighteen bytes reach the mask at 14 to 17. The packet is also left
                        // unparsed unless byte 7 is zero, and the MAC then starts one byte later
                        // than in most commands, at 8.
                        if (Bytes.Length < 18)
                            break;
                        //Bytes[7] Device命令
                        if (Bytes[7] != 0) break;

                        mac = GetMac(Bytes, 8);
                        byte[] btMask = new byte[4];
                        Array.Copy(Bytes, 14, btMask, 0, 4);
                        Array.Reverse(btMask);
                        network.mask = new IPAddress(btMask);
                        IsCMD_OK = true;
                        Bytes = null;
                        break;
                        #endregion
                    case UDPResponses.SetIPPortLock:
                        #region -------- 設定網路模組是否有ip,tcp鎖定功能及ip,port設定值 --------
                        // Same layout as SetIPPort, shifted by the lock-type byte at 13: IP at 14
                        // to 17, port at 18 and 19, timeout at 20 and 21, and gateway at 22 to 25.
                        if (Bytes.Length < 26)
                            break;
                        mac = GetMac(Bytes, 7);
                        // The enum cast checks no range, so a byte above 2 gives an IpLockType
                        // with no named member.
                        LockType = (IpLockType)Bytes[13];
                        ip = Bytes[17].ToString() + "." + Bytes[16].ToString() + "." + Bytes[15].ToString() + "." + Bytes[14].ToString();
                        port = BitConverter.ToUInt16(Bytes, 18);
                        network.dhcpTimeOut = BitConverter.ToUInt16(Bytes, 20);
                        byte[] btGWa = new byte[4];
                        Array.Copy(Bytes, 22, btGWa, 0, 4);
                        Array.Reverse(btGWa);
                        network.gw = new IPAddress(btGWa);
                        IsCMD_OK = true;
                        Bytes = null;
                        break;
                        #endregion
                    case UDPResponses.SetAccount:
                        #region -------- 設定網路模組的帳號密碼 --------
                        // Username and password are fixed eight-byte ASCII fields at 13 and 29.
                        // TrimEnd strips their NUL padding. No MAC is read for this command.
                        if (Bytes.Length < 45)
                            break;
                        MD5Account.Username = Encoding.ASCII.GetString(Bytes, 13, 8).TrimEnd(new char[] { '\x0' });
                        MD5Account.Password = Encoding.ASCII.GetString(Bytes, 29, 8).TrimEnd(new char[] { '\x0' });
                        IsCMD_OK = true;
                        Bytes = null;
                        break;
                        #endregion

                }
            }

            /// <summary>
            /// TypeID is omitted when Empty and the MAC when blank. The network part is appended
            /// whenever NetworkInfo yields text. After this constructor that happens every time,
            /// since gw and mask are never left null.
            /// </summary>
            public override string ToString()
            {
                StringBuilder Msg = new StringBuilder();
                Msg.AppendFormat("CMD = {0}", ResponseCMD.ToString());
                if (TypeID != CTxUDPDefine.TypeIDs.Empty)
                    Msg.AppendFormat(",TypeID = {0}", TypeID.ToString());
                if (mac != "")
                    Msg.AppendFormat(",MacAddress = {0}", mac);
                String s = MD5Account.ToString();
                if (s != "")
                    Msg.AppendFormat(",{0}", s);
                s = network.ToString();
                if (s != "")
                    Msg.AppendFormat(",{0}", s);
                return Msg.ToString();
            }
            /// <summary>
            /// Created 2009/12/02
            /// 整理出ak的mac
            /// </summary>
            /// <param name="buf">封包內容</param>
            /// <param name="start">開始位置</param>
            /// <returns>mac位址</returns>
            private static string GetMac(byte[] buf, int start)
            {
                // Each of six bytes becomes uppercase hex padded to two digits, with no separator.
                // For example, 0x0A, 0x1B, 0x2C, 0x3D, 0x4E, 0x5F gives "0A1B2C3D4E5F". The caller
                // must ensure start + 5 is inside buf, which each case does with its length check.
                string mac = "";
                for (int i = 0; i < 6; ++i)
                {
                    mac += string.Format("{0:X}", buf[start + i]).PadLeft(2, '0');
                }
                return mac;
            }
            public struct NetworkInfo
            {
                public System.Net.IPAddress gw;
                public int dhcpTimeOut;
                public System.Net.IPAddress mask;
                /// <summary>
                /// Each part is added only when set. The gateway and mask parts carry a leading
                /// comma, so a zero timeout gives text that starts with a comma.
                /// </summary>
                public override string ToString()
                {
                    StringBuilder Msg = new StringBuilder();
                    if (dhcpTimeOut > 0)
                        Msg.AppendFormat("DHCP Time Out = {0}", dhcpTimeOut);
                    if (gw != null)
                        Msg.AppendFormat(",Gateway = {0}", gw.ToString());
                    if (mask != null)
                        Msg.AppendFormat(",SubMask = {0}", mask.ToString());
                    return Msg.ToString();
                }
            }
            /// <summary>
            /// One entry per channel of a NameMappingNoFwVerResponse, holding the UTF-8 name and
            /// the two-byte number read after it.
            /// </summary>
            public struct ChannelInfo
            {
                public String DeviceName;
                public int MappingNo;
            }
        }
        #endregion

        #region -------- 列舉 --------
        /// <summary>
		/// Created 2009/12/02
		/// 網路模組設定鎖定方式
		/// </summary>
		public enum IpLockType : byte
		{
			/// <summary>
			/// These are values 0, 1 and 2, cast from the lock-type byte of SetIPPortLock. The
			/// constructor default is UnLock.
			/// </summary>
			Lock,			//永久鎖定
			UnLock,			//永久解除
			LockAndSet		//鎖定及修改目前ip
		}

		/// <summary>
		/// Created 2009/12/02
		/// 網路模組對應的命令封包值
		/// </summary>
		public enum UDPResponses : ushort
		{
			/// <summary>
			/// Compared with the value BitConverter reads from bytes 1 and 2. On a little-endian
			/// host, QueryDevice arrives as byte 1 = 0x00 and byte 2 = 0x01.
			/// </summary>
			QueryDevice				= 0x0100, //PC portable 發出查詢EMU網路模組
			QuaryIPLockState        = 0x1AB,  //查詢網路模組是否有ip,tcp鎖定功能及ip,tcp port值
			DeviceResponse          = 0x0200, //EMU模組的回應封包
			SetIPPort				= 0x0101, //網路模組設定IP及TCP PORT
			SetIPPortLock           = 0x01AA, //網路模組設定是否有ip,tcp鎖定功能及ip,tcp port設定值
			SetAccount              = 0x0102, //網路模組設定帳號密碼,gw
			SetSubMask              = 0x01C9, //網路模組設定子遮罩及mac位置的其他資訊
			Reboot                  = 0x01FD, //網路模組重新開機
			Reset					= 0x01FF, //網路模組回廠重置
            QueryNameMappingNoFwVer = 0x01AC, //查詢MAC/Device Name/Mapping No./FwVer	
            NameMappingNoFwVerResponse = 0x02AC, //查詢MAC/Device Name/Mapping No./FwVer 回應
            QueryNumberOfDevicesConnected = 0x0111, //TIMS Set
            ResponseNumberOfDevicesConnected = 0x0211, //TIMS Set
            EMU_TIMS_Response = 0x0250, //EMU 列車狀態回傳指令
		}
		#endregion

        #region -------- 其他事件 --------
        public delegate void EH_DeviceResponse(ResponseInfo arg);
        private EH_DeviceResponse br;
        /// <summary>
        /// Add and remove lock the instance, so concurrent subscriptions do not lose handlers.
        /// Parse invokes the delegate directly, so an exception thrown by a handler propagates out
        /// of Parse.
        /// </summary>
        public event EH_DeviceResponse OnDeviceResponse
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add
            {
                br += value;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove
            {
                br -= value;
            }
        }
        #endregion
        
        #region -------- Methods --------
        /// <summary>
        /// Created 2009/12/02
        /// 解析過來的封包
        /// </summary>
        /// <param name="buf">封包內容</param>
        /// <param name="len">長度</param>
        public void Parse(byte[] buf, int len)
		{
			// Only the first len bytes of buf form the frame: byte 0 must be 0x23 and byte len - 1
			// must be 0x40. A receive buffer larger than the datagram can therefore be passed as
			// is.
			if( buf != null && len >= 3 && len <= buf.Length && buf[0] == 0x23 && buf[len - 1] == 0x40 )
			{				
				int cmd = BitConverter.ToUInt16(buf, 1);
				// A code with no declared member in UDPResponses stops here.
				if( System.Enum.GetName(typeof(UDPResponses), cmd) != null )
				{
					if(len > 2)
					{
						// What CTxUDPDefine.CheckSum returns for offset 0 and length len must
						// equal the next-to-last byte.
						if( CTxUDPDefine.CheckSum(buf, 0, len) == buf[len - 2] )
						{
							// Trimming the copy to len makes Bytes.Length inside the constructor
							// equal the frame length. Its minimum-length checks then test the
							// datagram, not the buffer.
							byte[] frame = new byte[len];
							Array.Copy(buf, frame, len);
							ResponseInfo ri = new ResponseInfo((UDPResponses)cmd, frame);
							if(ri.IsCMD_OK)
							{
                                // Handlers receive a copy of the struct, so a handler that changes
                                // its argument does not affect other handlers.
                                if (br != null)
                                    br(ri);
							}
						}
					}
				}
			}
			buf = null;
		}
		#endregion

    }


}
