/*
 * Builds the byte frames for a UDP device discovery and status protocol. Each public method fills
 * a small argument struct and passes it, with a command code, to GetCommands; ResponseAliveEx
 * first wraps its struct in an object array with extra values. GetCommands writes a fixed header
 * and then a command-specific payload. It then patches in the payload length, an XOR checksum and
 * the end marker. Frames come back as new arrays; nothing is sent, and no state is kept between
 * calls.
 */
using System;
using System.Net;
using System.IO;
using System.Text;

namespace AlneNix
{
    public class CTxUDPCmd
    {
        /// <summary>
        /// Command codes are written as a ushort through BitConverter, so their two bytes follow
        /// the host's byte order.
        /// </summary>
        enum UDPCMDs : ushort
        {
            QueryDevice = 0x0100,
            ResponseAlive = 0x0200,
            ResponseAliveEx = 0x02c8,
            ResponseIPLock = 0x02AB,
            ResponseEMU_TIMS = 0x0250,
            QueryNameMappingNoFwVer = 0x01AC,
            ResponseNameMappingNoFwVer = 0x02AC,
            QueryNumberOfDevicesConnected = 0x0111,
            ResponseNumberOfDevicesConnected = 0x0211,
        }
        /// <summary>
        /// Shared by QueryDevice, ResponseAlive and ResponseAliveEx, whose payloads all begin with
        /// the type, address, port and MAC.
        /// </summary>
        private struct QueryDeviceCMD
        {
            public CTxUDPDefine.TypeIDs TypeID;
            public IPEndPoint ep;
            public Byte[] mac;
        }

        private struct QueryNumberOfDevicesConnectedCMD
        {
            public Byte[] mac;
            public Byte NumConnected;
            public Byte NumConnectedAndSendImage;
        }

        private struct QueryIPLockCMD
        {
            public Byte[] mac;
            public Byte Lock;
        }

        private struct EMU_TIMS_CMD
        {
            public CTxUDPDefine.TypeIDs TypeID;
            public UInt16 VehicleID;
            public UInt16 TIMSCode;
        }

        private struct QueryNameMappingNoFwVerCMD
        {
            public Byte[] mac;
            public string DeviceName;
            public string FwVer;
        }

        public static byte[] QueryDevice(CTxUDPDefine.TypeIDs TypeID, IPEndPoint LocalEP, byte[] mac)
        {
            QueryDeviceCMD arg;
            arg.TypeID = TypeID;
            arg.ep = LocalEP;
            arg.mac = mac;

            return GetCommands(UDPCMDs.QueryDevice, arg);
        }

        /// <summary>
        /// The frame is built under the ResponseIPLock code, and its payload is the MAC followed by
        /// the single Lock byte.
        /// </summary>
        public static byte[] QueryIPLock(byte[] mac, byte Lock)
        {
            QueryIPLockCMD arg;
            arg.mac = mac;
            arg.Lock = Lock;

            return GetCommands(UDPCMDs.ResponseIPLock, arg);
        }

        public static byte[] ResponseNumberOfDevicesConnected(byte[] mac, byte numConnected, byte numConnectedAndSendImage)
        {
            QueryNumberOfDevicesConnectedCMD arg;
            arg.mac = mac;
            arg.NumConnected = numConnected;
            arg.NumConnectedAndSendImage = numConnectedAndSendImage;

            return GetCommands(UDPCMDs.ResponseNumberOfDevicesConnected, arg);
        }
        /// <summary>
        /// GetCommands reads the extras by position: index 1 is the default IP, 2 the gateway, 3
        /// the DHCP timeout byte and 4 the DNS flag. The array order and the element types must
        /// therefore match those casts exactly.
        /// </summary>
        public static byte[] ResponseAliveEx(CTxUDPDefine.TypeIDs TypeID, IPEndPoint LocalEP, byte[] mac, 
            IPAddress DefaultIP, IPAddress DefGateway, byte DHCPTimeOut, bool DNSUsed)
        {
            QueryDeviceCMD arg;
            arg.TypeID = TypeID;
            arg.ep = LocalEP;
            arg.mac = mac;

            return GetCommands(UDPCMDs.ResponseAliveEx,
                new object[] { arg, DefaultIP, DefGateway, DHCPTimeOut, DNSUsed });
        }

        public static byte[] ResponseAlive(CTxUDPDefine.TypeIDs TypeID, IPEndPoint LocalEP, byte[] mac)
        {
            QueryDeviceCMD arg;
            arg.TypeID = TypeID;
            arg.ep = LocalEP;
            arg.mac = mac;

            return GetCommands(UDPCMDs.ResponseAlive, arg);
        }
        public static byte[] ResponseEMU_TIMS(CTxUDPDefine.TypeIDs TypeID, UInt16 VehicleID, UInt16 TIMSCode)
        {
            EMU_TIMS_CMD arg;
            arg.TypeID = TypeID;
            arg.VehicleID = VehicleID;
            arg.TIMSCode = TIMSCode;

            return GetCommands(UDPCMDs.ResponseEMU_TIMS, arg);
        }

        public static byte[] ResponseMappingNoFwVer(byte[] mac, string DeviceName, string FwVer)
        {
            QueryNameMappingNoFwVerCMD arg;
            arg.mac = mac;
            arg.DeviceName = DeviceName;
            arg.FwVer = FwVer;

            return GetCommands(UDPCMDs.ResponseNameMappingNoFwVer, arg);
        }

        /// <summary>
        /// Only the MAC goes into the payload for this code; the empty strings set here are never
        /// written.
        /// </summary>
        public static byte[] QueryNameMappingNoFwVer(byte[] mac)
        {
            QueryNameMappingNoFwVerCMD arg;
            arg.mac = mac;
            arg.DeviceName = "";
            arg.FwVer = "";

            return GetCommands(UDPCMDs.QueryNameMappingNoFwVer, arg);
        }




        /// <summary>
        /// The frame layout is a start byte, a 2-byte command, a 4-byte payload length, the
        /// payload, a checksum byte and an end byte. A code with no case below, such as
        /// QueryNumberOfDevicesConnected, returns null.
        /// </summary>
        private static byte[] GetCommands(UDPCMDs cmd, object args)
        {
            MemoryStream MS = new MemoryStream();
            Byte[] arrTx = null;

            MS.WriteByte(CTxUDPDefine.CMD_STA);

            byte[] bCmd = BitConverter.GetBytes((ushort)cmd);
            MS.Write(bCmd, 0, bCmd.Length);

            //..보낼 패킷 전체 길이는 일단 NULL로...
            MS.Write(new byte[4], 0, 4);
        
            switch (cmd)
            {
                case UDPCMDs.QueryDevice:
                case UDPCMDs.ResponseAliveEx:
                case UDPCMDs.ResponseAlive:
                    {
                        // For ResponseAliveEx the struct is element 0 of the object array; the
                        // other two codes pass the struct directly.
                        QueryDeviceCMD arg = (QueryDeviceCMD)((cmd == UDPCMDs.ResponseAliveEx)?((Object[])args)[0]:args);

                        //..장치 타입
                        MS.WriteByte((byte)arg.TypeID);

                        //..IP
                        byte[] byteIP = arg.ep.Address.GetAddressBytes();
                        // GetAddressBytes gives the most significant byte first, so reversing puts
                        // the lowest byte first on the wire.
                        Array.Reverse(byteIP);
                        MS.Write(byteIP, 0, byteIP.Length);

                        //..Port
                        byte[] arr_Port = BitConverter.GetBytes((ushort)arg.ep.Port);
                        // The port comes straight from BitConverter, so it follows host byte order
                        // and is not reversed like the address.
                        MS.Write(arr_Port, 0, arr_Port.Length);

                        //..MAC
                        MS.Write(arg.mac, 0, arg.mac.Length);
                        
                        // The extended fields follow the base payload: the default IP and the
                        // gateway, reversed like the address, then the timeout byte and the DNS
                        // flag as 1 or 0.
                        if (cmd == UDPCMDs.ResponseAliveEx)
                        {
                            //기본 IP, 게이트웨이 주소, DHCP 대기 시간, DNS 사용
                            byteIP = ((IPAddress)((Object[])args)[1]).GetAddressBytes();
                            Array.Reverse(byteIP);
                            MS.Write(byteIP, 0, byteIP.Length);

                            byteIP = ((IPAddress)((Object[])args)[2]).GetAddressBytes();
                            Array.Reverse(byteIP);
                            MS.Write(byteIP, 0, byteIP.Length);

                            MS.WriteByte((byte)((Object[])args)[3]);
                            MS.WriteByte(((bool)((Object[])args)[4]) ? (byte)1 : (byte)0);
                        }
                    }
                    break;
                case UDPCMDs.ResponseEMU_TIMS:
                    {
                        EMU_TIMS_CMD arg = (EMU_TIMS_CMD)args;

                        //..장치 타입
                        MS.WriteByte((byte)arg.TypeID);

                        //VID
                        byte[] arr_Port = BitConverter.GetBytes(arg.VehicleID);
                        // Reversing BitConverter output gives the opposite of host order; on a
                        // little-endian host, VehicleID 0x1234 is sent as 12 34.
                        Array.Reverse(arr_Port);
                        MS.Write(arr_Port, 0, arr_Port.Length);
                        //TIMS
                        arr_Port = BitConverter.GetBytes(arg.TIMSCode);
                        Array.Reverse(arr_Port);
                        MS.Write(arr_Port, 0, arr_Port.Length);
                    }
                    break;

                case UDPCMDs.ResponseIPLock:
                    {
                        QueryIPLockCMD arg = (QueryIPLockCMD)args;

                        //..MAC
                        MS.Write(arg.mac, 0, arg.mac.Length);

                        MS.WriteByte(arg.Lock);
                    }
                    break;
                case UDPCMDs.ResponseNumberOfDevicesConnected:
                    {
                        QueryNumberOfDevicesConnectedCMD arg = (QueryNumberOfDevicesConnectedCMD)args;

                        //..MAC
                        MS.Write(arg.mac, 0, arg.mac.Length);

                        MS.WriteByte(arg.NumConnected);
                        MS.WriteByte(arg.NumConnectedAndSendImage);
                    }
                    break;
                case UDPCMDs.ResponseNameMappingNoFwVer:
                    {
                        QueryNameMappingNoFwVerCMD arg = (QueryNameMappingNoFwVerCMD)args;

                        MS.WriteByte(2);    //..장치명, 버전..
                        MS.Write(arg.mac, 0, arg.mac.Length);
                        MS.WriteByte(1);
                        // Each string gets a one-byte length prefix from its UTF-8 byte count, so
                        // only lengths up to 255 are represented; an empty string writes just a 0.
                        byte[] bName = Encoding.UTF8.GetBytes(arg.DeviceName);
                        MS.WriteByte((byte)(bName.Length));
                        MS.Write(bName, 0, bName.Length);
                        // Two zero bytes sit between the device name and the firmware version
                        // field.
                        byte[] bNameMAPPING = new byte[2];
                        MS.Write(bNameMAPPING, 0, bNameMAPPING.Length);

                        bName = Encoding.UTF8.GetBytes(arg.FwVer);
                        MS.WriteByte((byte)(bName.Length));
                        MS.Write(bName, 0, bName.Length);
                    }
                    break;

                case UDPCMDs.QueryNameMappingNoFwVer:
                    {
                        QueryNameMappingNoFwVerCMD arg = (QueryNameMappingNoFwVerCMD)args;

                        MS.WriteByte(1);    //..장치명, 버전..
                        MS.Write(arg.mac, 0, arg.mac.Length);
                    }
                    break;

                default:
                    // Unhandled command codes yield null rather than a frame, so callers must
                    // check the result.
                    MS.Dispose();
                    return null;
            }

            if (MS.Length > 0)
            {
                arrTx = MS.ToArray();
                // Adds two trailing slots for the checksum and the end marker.
                Array.Resize(ref arrTx, arrTx.Length + 2);

                //..보낼 패킷 전체 길이
                int len = arrTx.Length - 9;

                // The length leaves out the 7 header bytes and the 2 trailer bytes, so it equals
                // the payload size. For example, an IP-lock frame with a 6-byte MAC is 7+7+2=16
                // bytes and stores 7. The value is copied in BitConverter order into offsets 3 to
                // 6.
                Array.Copy(BitConverter.GetBytes(len), 0, arrTx, 3, 4);

                // The checksum slot is still 0 here, and CheckSum skips the last two bytes anyway.
                // It therefore XORs offsets 1 through Length-3, which cover the command, the
                // length and the payload.
                arrTx[arrTx.Length - 2] = CTxUDPDefine.CheckSum(arrTx, 0, arrTx.Length);
                arrTx[arrTx.Length - 1] = CTxUDPDefine.CMD_END;
            }
            MS.Dispose();
            return arrTx;
        }

    }
}
