/*
 * Manages one UDP discovery socket for a device type: it sends queries and "alive" replies, and
 * answers or forwards the requests and responses that arrive. CheckBind picks an adapter and
 * starts a CBroadCastUDP on it. That object's parsed responses come back through
 * udp_OnDeviceResponse, which either replies itself through the send methods or raises
 * OnDeviceResponse for subscribers. All sends and every change of the shared _bcUDP reference
 * happen under _bcUDPLock. When the socket closes, udp_OnClosed clears the reference, and a later
 * CheckBind call builds a new socket.
 */
using System;
using System.Collections.Generic;
using System.Net;

namespace AlneNix
{
    public class CBroadCastMgr:IDisposable
    {
        /// <summary>
        /// UDP port for discovery traffic, used both by the default broadcast endpoint and by
        /// unicast replies to a querying device.
        /// </summary>
        private const Int32 SENDPORT_   = 6750;

        /// <summary>
        /// Adapters found by CheckBind. Only the first entry is used to build the socket, and its
        /// bindEP may be replaced by DiscoveryIP.
        /// </summary>
        private List<CNICInfo> _NICs;
        public event EH_DeviceResponse OnDeviceResponse;
        /// <summary>
        /// Device type written into every query and alive command this manager builds.
        /// </summary>
        private CTxUDPDefine.TypeIDs _DeviceTypeID;

        /// <summary>
        /// The single socket wrapper. It is null before an adapter is found and after the socket
        /// closes, and it is read and changed under _bcUDPLock.
        /// </summary>
        private CBroadCastUDP _bcUDP;

        /// <summary>
        /// When false, incoming QueryDevice requests get no alive reply. Name-mapping requests are
        /// answered either way.
        /// </summary>
        private bool _IsResponseAlive;

        /// <summary>
        /// Address details of the bound adapter, read by GetResponseAliveExCMD for DHCP state, IP
        /// and gateway. It is set in the same step that creates _bcUDP, so it is present whenever
        /// that method can run.
        /// </summary>
        private TxStruct.NICInfo _nic;
        public bool IsResponseAlive
        {
            get { return _IsResponseAlive; }
            set { _IsResponseAlive = value; }
        }
        EndPoint _epBroadCast = new IPEndPoint(CGlobal.Config.Basic.DiscoveryIP == "" ? IPAddress.Broadcast : IPAddress.Parse(CGlobal.Config.Basic.DiscoveryIP), SENDPORT_);
        /// <summary>
        /// Lock guarding _bcUDP. Monitor locks are reentrant, so QueryNow and the Response methods
        /// can call BroadCast while already holding it.
        /// </summary>
        private byte[] _bcUDPLock = new byte[1];
        /// <summary>
        /// Binds at once, so the manager can send as soon as it exists if an adapter was found.
        /// </summary>
        public CBroadCastMgr(CTxUDPDefine.TypeIDs TypeID)
        {
            _DeviceTypeID = TypeID;
            CheckBind();
        }
        /// <summary>
        /// Can be called repeatedly to recover the socket. With no socket, it prefers the adapter
        /// named by CGlobal.nic and falls back to any adapter when that name yields none. With a
        /// socket that is no longer bound, it disposes it: CloseSocket raises OnClosed,
        /// udp_OnClosed sets _bcUDP to null, and the next call builds a new socket.
        /// </summary>
        public void CheckBind()
        {
            lock (_bcUDPLock)
            {
                if (_bcUDP == null)
                {
                    if (CGlobal.nic == null)
                    {
                        _NICs = CNICInfo.GetNICInfo("");
                    }
                    else
                    {
                        _NICs = CNICInfo.GetNICInfo(CGlobal.nic.Name);
                    }
                    if (_NICs.Count == 0)
                    {
                        _NICs = CNICInfo.GetNICInfo("");
                    }
                    // If no adapter is found, nothing is created and every send method stays a
                    // no-op.
                    if (_NICs.Count > 0)
                    {
                        // A set DiscoveryIP takes the place of the NIC's address and of the
                        // broadcast address; the NIC still gives the MAC.
                        if (CGlobal.Config.Basic.DiscoveryIP != "")
                        {
                            _NICs[0].bindEP = new IPEndPoint(IPAddress.Parse(CGlobal.Config.Basic.DiscoveryIP), _NICs[0].bindEP.Port);
                        }
                        _bcUDP = new CBroadCastUDP(_NICs[0]);
                        _bcUDP.name = _NICs[0].ni.Name;
                        // Handlers are attached before Start so responses parsed right after the
                        // bind reach this manager.
                        AddUDPEvents(_bcUDP);
                        _bcUDP.Start();
                        _nic = CMachine.GetNICInfo(_NICs[0].ni.Name);
                    }
                }
                else if (!_bcUDP.IsBound)
                {
                    _bcUDP.Dispose();
                }
            }
        }
        /// <summary>
        /// Wraps one command in the list form that CBroadCastUDP.Send takes. The udp argument is
        /// not read; the current _bcUDP is used.
        /// </summary>
        private void BroadCast(CBroadCastUDP udp, byte[] cmd, EndPoint ep)
        {
            lock (_bcUDPLock)
            {
                if (_bcUDP != null)
                {
                    List<byte[]> ls = new List<byte[]>();
                    ls.Add(cmd);
                    _bcUDP.Send(ls, ep);
                }
            }
        }

        /// <summary>
        /// The query carries the local bind endpoint and the adapter's MAC bytes.
        /// </summary>
        private byte[] GetQueryCMD(CBroadCastUDP udp)
        {
            return CTxUDPCmd.QueryDevice(_DeviceTypeID, udp.NIC.bindEP, udp.NIC.ni.GetPhysicalAddress().GetAddressBytes());
        }
        public void QueryNow()
        {
            lock (_bcUDPLock)
            {
                if (_bcUDP != null)
                {
                    BroadCast(_bcUDP, GetQueryCMD(_bcUDP), _epBroadCast);
                }
            }
        }

        /// <summary>
        /// The alive reply pairs the bound IP with the configured TCP listen port, not the UDP
        /// port.
        /// </summary>
        private byte[] GetResponseAliveCMD(CBroadCastUDP udp)
        {
            byte[] br = null;
            IPEndPoint ep = new IPEndPoint(udp.NIC.bindEP.Address, CGlobal.Config.Basic.TCPListenPort);
            br = CTxUDPCmd.ResponseAlive(_DeviceTypeID, ep, udp.NIC.ni.GetPhysicalAddress().GetAddressBytes());
            return br;
            
        }
        /// <summary>
        /// A null endpoint means a broadcast to _epBroadCast.
        /// </summary>
        public void ResponseAlive(EndPoint ep)
        {
            lock (_bcUDPLock)
            {
                if (ep == null)
                {
                    ep = _epBroadCast;
                }
                if (_bcUDP != null)
                {
                    BroadCast(_bcUDP, GetResponseAliveCMD(_bcUDP), ep);
                }
            }
        }

        private byte[] GetResponseIPLockCMD(byte[] mac, byte Lock)
        {
            return CTxUDPCmd.QueryIPLock(mac, Lock);
        }
        /// <summary>
        /// The extended reply adds the adapter IP, the gateway, the DNS setting and a lock byte.
        /// That byte is 0 when DHCP is off and 30 when it is on. IPAddress.Parse throws if _nic.IP
        /// or _nic.Gateway is not a valid address.
        /// </summary>
        private byte[] GetResponseAliveExCMD(CBroadCastUDP udp)
        {
            byte[] br = null;
            IPEndPoint ep = new IPEndPoint(udp.NIC.bindEP.Address, CGlobal.Config.Basic.TCPListenPort);
            byte Islocked = 0;
            if (_nic.DHCPEnabled)
            {
                Islocked |= 30;
            }
            br = CTxUDPCmd.ResponseAliveEx(_DeviceTypeID, ep, udp.NIC.ni.GetPhysicalAddress().GetAddressBytes(), IPAddress.Parse(_nic.IP), IPAddress.Parse(_nic.Gateway), Islocked, CGlobal.Config.Basic.DNSUsed);
            return br;
        }
        public void ResponseAliveEx(EndPoint ep)
        {
            lock (_bcUDPLock)
            {
                if (ep == null)
                {
                    ep = _epBroadCast;
                }
                if (_bcUDP != null)
                {
                    BroadCast(_bcUDP, GetResponseAliveExCMD(_bcUDP), ep);
                }
            }
        }

        /// <summary>
        /// The name-mapping query and the two replies below always go to the broadcast endpoint,
        /// never to a requester. The command is built before the lock is taken.
        /// </summary>
        public void QueryNameMappingNoFwVer(byte[] mac)
        {
            byte[] cmd = CTxUDPCmd.QueryNameMappingNoFwVer(mac);
            lock (_bcUDPLock)
            {
                if (_bcUDP != null)
                {
                    List<byte[]> ls = new List<byte[]>();
                    ls.Add(cmd);
                    _bcUDP.Send(ls, _epBroadCast);
                }
            }
        }

        public void ResponseNumberOfDevicesConnected(byte[] mac,byte numConnected, byte numConnectedAndSendImage)
        {
            byte[] cmd = CTxUDPCmd.ResponseNumberOfDevicesConnected(mac, numConnected, numConnectedAndSendImage);
            lock (_bcUDPLock)
            {
                if (_bcUDP != null)
                {
                    List<byte[]> ls = new List<byte[]>();
                    ls.Add(cmd);
                    _bcUDP.Send(ls, _epBroadCast);
                }
            }
        }

        public void ResponseNameMappingNoFwVer(byte[] mac,string DeviceName, string FwVer)
        {
            byte[] cmd = CTxUDPCmd.ResponseMappingNoFwVer(mac, DeviceName, FwVer);
            lock (_bcUDPLock)
            {
                if (_bcUDP != null)
                {
                    List<byte[]> ls = new List<byte[]>();
                    ls.Add(cmd);
                    _bcUDP.Send(ls, _epBroadCast);
                }
            }
        }

        private void RemoveUDPEvents(CBroadCastUDP udp)
        {
            if (udp != null)
            {
                udp.OnDeviceResponse -= new CBroadCastUDP.DeviceResponseHandler(udp_OnDeviceResponse);
                udp.OnClosed -= new CBroadCastUDP.UDPEventHandler(udp_OnClosed);
            }
        }
        private void AddUDPEvents(CBroadCastUDP udp)
        {
            udp.OnDeviceResponse += new CBroadCastUDP.DeviceResponseHandler(udp_OnDeviceResponse);
            udp.OnClosed += new CBroadCastUDP.UDPEventHandler(udp_OnClosed);
        }
        private void udp_OnClosed(CBroadCastUDP sender)
        {
            lock (_bcUDPLock)
            {
                RemoveUDPEvents(sender);
                _bcUDP = null;
            }
        }

        /// <summary>
        /// Runs on the socket's receive path. Nothing happens unless OnDeviceResponse has a
        /// subscriber, and this includes the automatic replies to QueryDevice and name-mapping
        /// requests.
        /// </summary>
        private void udp_OnDeviceResponse(CBroadCastUDP sender, CTxUDPParser.ResponseInfo info)
        {
            if (OnDeviceResponse != null)
            {
                switch (info.ResponseCMD)
                {
                    case CTxUDPParser.UDPResponses.QueryDevice:
                        {
                            if (_IsResponseAlive)
                            {
                                if (sender != null && sender.NIC != null && sender.NIC.bindEP != null)
                                {
                                    int count = sender.NIC.bindEP.Address.ToString().LastIndexOf('.');
                                    string domain = sender.NIC.bindEP.Address.ToString().Substring(0, count);
                                    if (info.ip.StartsWith(domain))
                                    {
                                        EndPoint ep = new IPEndPoint(IPAddress.Parse(info.ip), SENDPORT_);
                                        ResponseAlive(ep);
                                        ResponseAliveEx(ep);
                                    }
                                    else
                                    {
                                        ResponseAlive(_epBroadCast);
                                        ResponseAliveEx(_epBroadCast);
                                    }
                                }
                                else
                                {
                                    CLog.WriteLine(CLog.LogType.Execption, "TxBrocast::udp_OnDeviceResponse sender=null");
                                }
                            }
                            break;
                        }
                    case CTxUDPParser.UDPResponses.QueryNameMappingNoFwVer:
                        {
                            if (sender != null && sender.NIC != null && sender.NIC.ni != null)
                            {
                                // PhysicalAddress.ToString gives twelve hex digits with no
                                // separators, such as "001A2B3C4D5E", which is split in pairs into
                                // 0x00, 0x1A, 0x2B, 0x3C, 0x4D, 0x5E. Any other length is logged
                                // and no reply is sent.
                                string mac = sender.NIC.ni.GetPhysicalAddress().ToString();
                                if (mac != null && mac.Length == 12)
                                {
                                    byte[] macbyte = new byte[6];
                                    macbyte[0] = Convert.ToByte(mac.Substring(0, 2), 16);
                                    macbyte[1] = Convert.ToByte(mac.Substring(2, 2), 16);
                                    macbyte[2] = Convert.ToByte(mac.Substring(4, 2), 16);
                                    macbyte[3] = Convert.ToByte(mac.Substring(6, 2), 16);
                                    macbyte[4] = Convert.ToByte(mac.Substring(8, 2), 16);
                                    macbyte[5] = Convert.ToByte(mac.Substring(10, 2), 16);
                                    ResponseNameMappingNoFwVer(macbyte, CGlobal.Config.Basic.DeviceName,CGlobal.Config.Basic.FwVersion);
                                }
                                else
                                {
                                    CLog.WriteLine(CLog.LogType.Execption, "TxBrocast::udp_OnDeviceResponse mac format error");
                                }
                            }
                            else
                            {
                                CLog.WriteLine(CLog.LogType.Execption, "TxBrocast::udp_OnDeviceResponse sender=null");
                            }
                            break;
                        }
                    // These response types go to subscribers together with the adapter of the
                    // socket that received them. Any type not listed is dropped.
                    case CTxUDPParser.UDPResponses.EMU_TIMS_Response:
                    case CTxUDPParser.UDPResponses.DeviceResponse:
                    case CTxUDPParser.UDPResponses.NameMappingNoFwVerResponse:
                    case CTxUDPParser.UDPResponses.QueryNumberOfDevicesConnected:
                    case CTxUDPParser.UDPResponses.Reboot:
                    case CTxUDPParser.UDPResponses.Reset:
                        {
                            OnDeviceResponse(sender.NIC, info);
                            break;
                        }
                    default:
                        {
                            break;
                        }
                }
            }
        }
        private bool _disposed   = false;
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        /// <summary>
        /// The handlers are removed before the socket is disposed, so its OnClosed does not call
        /// back into udp_OnClosed; the reference is cleared here instead. Once _disposed is set,
        /// further calls do nothing.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
             if (!_disposed)
             {
                 if (_bcUDP != null)
                 {
                     RemoveUDPEvents(_bcUDP);
                     lock (_bcUDPLock)
                     {
                        _bcUDP.Dispose();
                        _bcUDP = null;
                     }
                 }
                _disposed   = true;
             }
        }
        /// <summary>
        /// The finalizer runs the same cleanup when Dispose was never called.
        /// </summary>
        ~CBroadCastMgr()
        {
            Dispose(false);
        }
        /// <summary>
        /// Subscribers receive the adapter a response arrived on and the parsed response.
        /// </summary>
        public delegate void EH_DeviceResponse(CNICInfo nic,CTxUDPParser.ResponseInfo info);
    }
}
