/*
 * Wraps one UDP socket bound to an adapter's endpoint with broadcast enabled. Start opens and
 * binds the socket, hooks the parser and posts an asynchronous receive. Each datagram is copied
 * out, parsed, and the next receive is posted from the callback. Parsed responses are filtered by
 * the adapter's MAC before OnDeviceResponse is raised. CloseSocket ends the receive loop through
 * the _Cleanup flag and raises OnClosed so the owner can rebuild the socket.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;


namespace AlneNix
{
    public class CBroadCastUDP:IDisposable
    {
        /// <summary>
        /// Pairs a buffer with its destination for one SendTo call in Send.
        /// </summary>
        public struct SendPackage
        {
            public byte[] buf;
            public EndPoint ep;
        }
        private const Int32 SENDPORT_ = 6750;
        public string name = "";
        private Socket _client;
        private EndPoint _bkEP = new IPEndPoint(IPAddress.Broadcast, SENDPORT_);
        private byte[] _ReceiveBuffer;

        private byte[] _UDPLock = new byte[1];

        private Queue<byte[]> _FirstRecevQueue = new Queue<byte[]>();
        private Queue<byte[]> _SecondRecevQueue = new Queue<byte[]>();

        /// <summary>
        /// Turns raw datagrams into ResponseInfo values; its event is hooked in Start.
        /// </summary>
        private CTxUDPParser Parser = new CTxUDPParser();
        public event UDPEventHandler OnClosed;
        /// <summary>
        /// Adapter this socket binds to: bindEP is the local endpoint, and the MAC of ni is used to
        /// filter responses.
        /// </summary>
        private CNICInfo _NIC;
        public CNICInfo NIC
        {
            get { return _NIC; }
        }
        public CBroadCastUDP(CNICInfo nic)
        {
            _NIC = nic;
        }
        /// <summary>
        /// True while no socket is active. Start and Receive clear it, CloseSocket sets it, and
        /// ReceiveCallback and Send do nothing while it is set. It also limits CloseSocket to one
        /// run per open.
        /// </summary>
        private bool _Cleanup = true;
        
        /// <summary>
        /// Errors are swallowed, so a failed socket creation or bind leaves IsBound false for
        /// CBroadCastMgr.CheckBind to detect. _Cleanup is cleared first so CloseSocket still runs
        /// after a partial start.
        /// </summary>
        public void Start()
        {
            try
            {
                _Cleanup = false;
                _client = new Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp);

                // This Windows control stops ICMP port-unreachable replies from surfacing as
                // connection-reset errors on later receives; the zero input value turns that
                // reporting off.
                int SIO_UDP_CONNRESET = -1744830452;

                
                byte[] inValue = new byte[] { 0, 0, 0, 0 };
                byte[] outValue = new byte[] { 0, 0, 0, 0 };

                // Windows only: Mono on Linux has no such control and throws, and Linux reports no
                // such errors on an unconnected socket, so the bind below goes on without it.
                try { _client.IOControl(SIO_UDP_CONNRESET, inValue, outValue); } catch (Exception) { }
                _client.EnableBroadcast = true;
                _client.Bind(_NIC.bindEP);
                // One buffer, sized to the socket's ReceiveBufferSize, is reused for every
                // receive.
                _ReceiveBuffer = new byte[_client.ReceiveBufferSize];
                Parser.OnDeviceResponse += new CTxUDPParser.EH_DeviceResponse(Parser_OnDeviceResponse);
                Receive();
                CLog.WriteLine(CLog.LogType.System, "Socket Bind UDP Port = {0} , IP={1}",
                    _NIC.bindEP.Port, _NIC.bindEP.Address.ToString());
            }
            catch
            {
            }
        }
        /// <summary>
        /// Logs, closes the socket if it is bound, drops it and raises OnClosed. A second call
        /// finds _Cleanup set and does nothing.
        /// </summary>
        public void CloseSocket()
        {
            if (!_Cleanup)
            {
                if (_client != null)
                {
                    CLog.WriteLine(CLog.LogType.System, "Close Socket UDP Port = {0} , IP={1}",
                        _NIC.bindEP.Port, _NIC.bindEP.Address.ToString());
                   if (_client.IsBound)
                    {
                        _client.Close();
                    }
                    _client = null;
                }
                _Cleanup = true;
                if (OnClosed != null)
                {
                    OnClosed(this);
                }
            }

        }
        /// <summary>
        /// Reports false when no socket exists, so a closed or never-started wrapper looks the same
        /// to callers as a failed bind.
        /// </summary>
        public bool IsBound
        {
            get
            {
                if (_client == null)
                {
                    return false;
                }
                else
                {
                    return _client.IsBound;
                }

            }
        }
        private void Receive()
        {
            _Cleanup = false;
            try
            {
                if (_client != null)
                {
                    _client.BeginReceive(_ReceiveBuffer, 0, _ReceiveBuffer.Length, SocketFlags.None,
                        new AsyncCallback(ReceiveCallback), _ReceiveBuffer);
                }
            }
            catch
            {
                CloseSocket();
            }
        }
        /// <summary>
        /// A zero-length datagram is skipped and the next receive is posted. Any exception closes
        /// the socket and notifies the owner.
        /// </summary>
        private void ReceiveCallback(IAsyncResult ar)
        {
            try
            {
                if (!_Cleanup && (_client != null))
                {
                    int length = _client.EndReceive(ar);
                    if (length > 0)
                    {
                        // The data is copied into an array of exactly the received length, because
                        // _ReceiveBuffer is reused by the next BeginReceive.
                        byte[] breceive = new byte[length];
                        Array.Copy(_ReceiveBuffer, breceive, breceive.Length);
                        Parser.Parse(breceive, breceive.Length);
                    }
                    // The next receive is posted only after parsing, so datagrams are handled one
                    // at a time in arrival order.
                    if (_client != null)
                    {
                        _client.BeginReceive(_ReceiveBuffer, 0, _ReceiveBuffer.Length,
                            SocketFlags.None, new AsyncCallback(ReceiveCallback), _ReceiveBuffer);
                    }
                }
            }
            catch
            {
                CloseSocket();
            }
        }
        /// <summary>
        /// Each buffer goes out as its own datagram to ep. Once the socket is closed nothing is
        /// sent, and the first send error is logged and stops the remaining buffers.
        /// </summary>
        public void Send(List<byte[]> data, EndPoint ep)
        {
            for (int i = 0; i < data.Count; ++i )
            {
                if ((_client != null) && (!_Cleanup))
                {
                    SendPackage _buf;
                    _buf.buf = data[i];
                    _buf.ep = ep;
                    try
                    {
                        _client.SendTo(_buf.buf, 0, _buf.buf.Length, SocketFlags.None, _buf.ep);
                    }
                    catch (Exception e)
                    {
                        CLog.WriteLine(CLog.LogType.Execption, "CBrocastUDP::Send msg = {0}", e.Message);
                        break;
                    }
                }
            }
                

        }
        public delegate void DeviceResponseHandler(CBroadCastUDP sender, CTxUDPParser.ResponseInfo info);
        public delegate void UDPEventHandler(CBroadCastUDP sender);
        public event DeviceResponseHandler OnDeviceResponse;
        /// <summary>
        /// Types in OutResponses are dropped when they carry this adapter's own MAC, and types in
        /// InResponses are dropped unless they carry it; the MAC is compared as twelve hex digits,
        /// such as "001A2B3C4D5E". Types in neither list always pass.
        /// </summary>
        private void Parser_OnDeviceResponse(CTxUDPParser.ResponseInfo arg)
        {
           if (OnDeviceResponse != null)
            {
                if (Array.IndexOf(CTxUDPParser.OutResponses, arg.ResponseCMD) >= 0)
                {
                    if (arg.mac == NIC.ni.GetPhysicalAddress().ToString())
                    {
                        return;
                    }
                }
                else if (Array.IndexOf(CTxUDPParser.InResponses, arg.ResponseCMD) >= 0)
                {
                    if (arg.mac != NIC.ni.GetPhysicalAddress().ToString())
                    {
                        return;
                    }
                }
                OnDeviceResponse(this, arg);
            }
        }
        private bool _disposed = false;
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        /// <summary>
        /// Closing the socket is the only cleanup, and once _disposed is set, further calls do
        /// nothing.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!_disposed)
            {

                CloseSocket();
                _disposed = true;
            }
        }
        ~CBroadCastUDP()
        {
            Dispose(false);
        }
    }
}
