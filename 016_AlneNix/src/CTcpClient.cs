/*
 * Wraps one TCP connection, with optional TLS through SslStream. The connection is either dialled
 * out with Connect or ConnectSSL, or adopted from an already accepted socket with Accept or
 * AcceptSSL. Once connected, a dedicated thread runs ProcRecv, which does blocking reads and hands
 * each chunk to OnReceive. A separate watcher thread raises OnConnected after an outgoing connect,
 * or closes the socket when the connect times out. The _Cleanup flag is shared by every path. It
 * is cleared when a connection starts and set by CloseSocket, so each failure path closes and
 * raises OnDisconnected only if no other path has already done so.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Collections.Generic;
using System.Threading;

namespace AlneNix
{
    /// <summary>
    /// One instance holds one connection at a time. Connection settings are kept in fields, and the
    /// receive thread reads and writes the same fields as the caller's thread.
    /// </summary>
    public class CTcpClient : IDisposable
    {
        /// <summary>
        /// Connect replaces this with its IP argument, and Accept replaces it with the peer's
        /// address, so after either call it names the remote side.
        /// </summary>
        private string _RemoteIP = "127.0.0.1";

        public string RemoteIP
        {
            get { return _RemoteIP; }
            set { _RemoteIP = value; }
        }

        /// <summary>
        /// Like _RemoteIP, this is replaced by Connect's argument or by the accepted peer's port.
        /// </summary>
        private int _RemotePort = 34000;

        public int RemotePort
        {
            get { return _RemotePort; }
            set { _RemotePort = value; }
        }

        public delegate void EH_SckConnected(CTcpClient sender);
        /// <summary>
        /// Held in milliseconds. Connect always overwrites it with its own argument, whose default
        /// is 0, so the 15000 value here only matters to ConnectTimeoutProc if Connect is never
        /// called.
        /// </summary>
        private int _ConnectTimeOut = 15000;

        public int ConnectTimeOut
        {
            get { return _ConnectTimeOut; }
            set { _ConnectTimeOut = value; }
        }

        /// <summary>
        /// Applied to the socket only inside Connect. Changing the property after connecting does
        /// not change the live socket.
        /// </summary>
        private int _ReceiveTimeOut = 15000;

        public int ReceiveTimeOut
        {
            get { return _ReceiveTimeOut; }
            set { _ReceiveTimeOut = value; }
        }

        /// <summary>
        /// Connect overwrites this too. Accept ignores it and sets a fixed 5000 ms send timeout.
        /// </summary>
        private int _SendTimeOut = 15000;

        public int SendTimeOut
        {
            get { return _SendTimeOut; }
            set { _SendTimeOut = value; }
        }

        /// <summary>
        /// Size in bytes of each receive. A read never returns more than this many bytes.
        /// </summary>
        private int _ReceiveBufferSize = 8192;

        public int ReceiveBufferSize
        {
            get { return _ReceiveBufferSize; }
            set
            {
                // A new buffer is allocated only when the size actually changes, so setting the
                // same value again keeps the existing array.
                if (_ReceiveBufferSize != value)
                {
                    _ReceiveBufferSize = value;
                    _ReceiveBuffer = new byte[_ReceiveBufferSize];
                }
            }
        }

        private Queue<byte[]> _FirstRecevQueue = new Queue<byte[]>();

        private Queue<byte[]> _SecondRecevQueue = new Queue<byte[]>();

        /// <summary>
        /// Part of the ProcRecv loop condition. Each connect or accept sets it to true before
        /// starting the reader thread.
        /// </summary>
        private bool _TheardRecvFlag = true;

        /// <summary>
        /// True means there is no live connection to tear down. It starts true, Connect and Accept
        /// clear it, and CloseSocket sets it again, which makes later CloseSocket calls and
        /// disconnect notifications no-ops.
        /// </summary>
        private bool _Cleanup = true;
        /// <summary>
        /// Client Socket
        /// </summary>
        private Socket _client;
        /// <summary>
        /// Null before a connection exists and again after CloseSocket has run.
        /// </summary>
        public Socket socket
        {
            get { return _client; }
        }

        public delegate void EH_SckDisconnected(CTcpClient sender);


        public delegate void EH_SckReceive(CTcpClient sender, byte[] buf);
        /// <summary>
        /// Receive Buffer
        /// </summary>
        byte[] _ReceiveBuffer;

        // SSL
        private System.Net.Security.SslStream _sslStream = null;
        /// <summary>
        /// Static, so all instances share one certificate that is loaded once for the whole
        /// process.
        /// </summary>
        private static System.Security.Cryptography.X509Certificates.X509Certificate _cert = null;
        private static System.Security.Cryptography.X509Certificates.X509Certificate sslCert
        {
            get
            {
                // The certificate file is looked up in the application's startup folder, not the
                // current working directory.
                string sslFile = System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath, "welbeza.pfx");
                // Loaded on first access only. Later accesses return the cached object, so
                // replacing the file on disk has no effect until the process restarts.
                if (_cert == null)
                {
                    _cert = new System.Security.Cryptography.X509Certificates.X509Certificate(sslFile, "<PFX_PASSWORD>");
                }
                return _cert;
            }
        }
        /// <summary>
        /// ConnectSSL and AcceptSSL set this, and nothing shown resets it, so later Connect calls
        /// on the same instance also run the TLS handshake.
        /// </summary>
        private bool _ssl = false;

        /**
         * Events Interface
         * 
         */
        private event EH_SckConnected _ConnectedHandler;

        /// <summary>
        /// The lock serializes subscribe and unsubscribe. Raising the event elsewhere only checks
        /// the delegate for null and calls it.
        /// </summary>
        public event EH_SckConnected OnConnected
        {
            add
            {
                lock (this)
                {
                    _ConnectedHandler += value;
                }
            }
            remove
            {
                lock (this)
                {
                    _ConnectedHandler -= value;
                }
            }
        }

        private event EH_SckDisconnected _DisconnectedHandler;

        public event EH_SckDisconnected OnDisconnected
        {
            add
            {
                lock (this)
                {
                    _DisconnectedHandler += value;
                }
            }
            remove
            {
                lock (this)
                {
                    _DisconnectedHandler -= value;
                }
            }
        }

        private event EH_SckReceive _ReceiveHandler;

        public event EH_SckReceive OnReceive
        {
            add
            {
                lock (this)
                {
                    _ReceiveHandler += value;
                }
            }
            remove
            {
                lock (this)
                {
                    _ReceiveHandler -= value;
                }
            }
        }

        // connect configure

        private Thread _TheardRecv;
        /// <summary>
        /// Written by the connect paths and by CloseSocket, and polled by ConnectTimeoutProc on
        /// another thread to decide between a connect success and a timeout.
        /// </summary>
        private bool _IsConnected = false;
        private bool _disposed = false;

        /// <summary>
        /// Becomes true once the connection is up, and false again after CloseSocket.
        /// </summary>
        public bool IsConnected
        {
            get { return _IsConnected; }
        }
        public CTcpClient()
        {
        }
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        /// <summary>
        /// With disposing false, which is the finalizer path, the socket is not touched. Only the
        /// flag is set.
        /// </summary>
        private void Dispose(bool disposing)
        {
            if (!_disposed)
            {
                if (disposing)
                {
                    CloseSocket();
                }
                _disposed = true;
            }
        }
        /// <summary>
        /// Only marks the instance disposed. It closes nothing.
        /// </summary>
        ~CTcpClient()
        {
            Dispose(false);
        }
        /// <summary>
        /// Accept Secure Connection
        /// </summary>
        /// <param name="sck"></param>
        /// <returns></returns>
        public bool AcceptSSL(Socket sck)
        {
            // A null socket is rejected before any state is changed.
            if (sck == null)
            {
                return false;
            }
            else
            {
                // Set before the handshake, so the flag stays true even when the handshake fails.
                _ssl = true;
                // SSL
                NetworkStream ns = new NetworkStream(sck);
                _sslStream = new System.Net.Security.SslStream(ns, false);
                try
                {
                    // Server-side handshake with the shared certificate. No client certificate is
                    // required, TLS 1.0 to 1.2 are allowed, and revocation is checked.
                    _sslStream.AuthenticateAsServer(sslCert, false, System.Security.Authentication.SslProtocols.Tls | System.Security.Authentication.SslProtocols.Tls11 | System.Security.Authentication.SslProtocols.Tls12, true);
                }
                catch (Exception ex)
                {
                    CLog.WriteLine(CLog.LogType.Warring, "AcceptSSL Failed, msg = {0}", ex.Message);
                    // On failure the stream is discarded and false is returned. Accept is never
                    // reached, so no reader thread starts.
                    _sslStream.Dispose();
                    _sslStream = null;
                    return false;
                }
                // These limits apply to reads and writes on the TLS stream. If the peer stays
                // silent for more than 15 s, Read throws and ProcRecv closes the connection.
                _sslStream.ReadTimeout = 15000;
                _sslStream.WriteTimeout = 5000;

                // Accept runs after _sslStream is set, so the reader thread it starts reads
                // through TLS rather than from the raw socket.
                Accept(sck);
                return true;
            }

        }
        /// <summary>
        /// Accept Connection
        /// </summary>
        /// <param name="sck"></param>
        public void Accept(Socket sck)
        {
            try
            {
                if (sck != null)
                {
                    // Only a socket that is still connected is adopted. A disconnected one is
                    // closed at once.
                    if (sck.Connected)
                    {
                        _IsConnected = true;
                        // Clearing _Cleanup arms CloseSocket for this connection.
                        _Cleanup = false;
                        _ReceiveBuffer = new byte[_ReceiveBufferSize];
                        _client = sck;
                        _client.SendTimeout = 5000;

                        var remoteep = (IPEndPoint)_client.RemoteEndPoint;
                        _RemoteIP = remoteep.Address.ToString();
                        _RemotePort = remoteep.Port;

                        _TheardRecvFlag = true;
                        // The accept path starts the reader but never raises OnConnected, because
                        // no watcher thread is started here.
                        _TheardRecv = new Thread(ProcRecv);
                        _TheardRecv.Start();
                    }
                    else
                    {
                        sck.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                // Failures are logged and swallowed, so the caller cannot tell from this method
                // whether the socket was adopted.
                CLog.WriteLine(CLog.LogType.Execption, "CTcpClient::Accept mag={0}", ex.Message);
            }
        }
        /// <summary>
        /// Connect to Remote Host with SSL
        /// </summary>
        /// <param name="IP"></param>
        /// <param name="Port"></param>
        /// <param name="ConnectTimeOut"></param>
        /// <param name="SendTimeOut"></param>
        /// <param name="ReceiveTimeOut"></param>
        public void ConnectSSL(string IP, int Port, int ConnectTimeOut = 0, int SendTimeOut = 0, int ReceiveTimeOut = 0)
        {
            // Makes the connect run a client TLS handshake that presents the shared certificate.
            _ssl = true;
            // Only the flag differs from a plain Connect. The handshake itself runs inside Connect
            // or ConnectCallback.
            Connect(IP, Port, ConnectTimeOut, SendTimeOut, ReceiveTimeOut);
        }
        /// <summary>
        /// Connect to remote host
        /// </summary>
        /// <param name="IP">Host Address</param>
        /// <param name="Port">Host Port</param>
        /// <param name="ConnectTimeOut">Connect TimeOut for ms</param>
        /// <param name="SendTimeOut">Send/Write TimeOut for ms</param>
        /// <param name="ReceiveTimeOut">Receive/Read TimeOut for ms</param>
        public void Connect(string IP, int Port, int ConnectTimeOut = 0, int SendTimeOut = 0, int ReceiveTimeOut = 0)
        {
            // If a connected socket already exists, the call does nothing and does not report an
            // error.
            if (_client == null || !_client.Connected)
            {
                _Cleanup = false;
                _RemoteIP = IP;
                _RemotePort = Port;
                _SendTimeOut = SendTimeOut;
                _ReceiveTimeOut = ReceiveTimeOut;
                _ConnectTimeOut = ConnectTimeOut;
                _ReceiveBuffer = new byte[_ReceiveBufferSize];
                _client = new Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp);
                // A timeout of 0 here means the socket operation never times out, which is what
                // the default arguments give.
                _client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendTimeout, _SendTimeOut);
                _client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveTimeout, _ReceiveTimeOut);

            // The address must be a literal IPv4 address, because IPAddress.Parse does not resolve
            // host names and the socket is InterNetwork.
            IPEndPoint ep = new IPEndPoint(IPAddress.Parse(_RemoteIP), _RemotePort);
                // With a timeout of 0 the connect and handshake block the caller's thread. Any
                // other value takes the asynchronous path.
                if (ConnectTimeOut == 0)
                {
                    try
                    {
                        _client.Connect(ep);
                        if (_ssl)
                        {
                            AuthenticateAsClient(_client);
                        }
                    }
                    catch
                    {
                        CloseSocket();
                        // The blocking path closes the socket and rethrows to the caller without
                        // raising OnDisconnected.
                        throw;
                    }
                    _IsConnected = true;
                    _TheardRecvFlag = true;
                    _TheardRecv = new Thread(ProcRecv);
                    _TheardRecv.Start();
                    // By this point _IsConnected is already true, so the watcher skips its wait
                    // and raises OnConnected on its own thread.
                    _TheardConnectTimeout = new Thread(ConnectTimeoutProc);
                    _TheardConnectTimeout.Start();
                }
                else
                {
                    // The watcher starts before BeginConnect, so the timeout is measured from just
                    // before the connect attempt.
                    _TheardConnectTimeout = new Thread(ConnectTimeoutProc);
                    _TheardConnectTimeout.Start();
                    _client.BeginConnect(ep, new AsyncCallback(ConnectCallback), _client);
                }
            }
        }

        /// <summary>
        /// Polls _IsConnected about once a millisecond until it turns true or _ConnectTimeOut
        /// elapses. For example, with a value of 3000, a connect that has not completed within
        /// about 3000 ms counts as a timeout.
        /// </summary>
        void ConnectTimeoutProc()
        {
            System.Diagnostics.Stopwatch sw = new System.Diagnostics.Stopwatch();
            sw.Start();
            while (!_IsConnected)
            {
                if (sw.ElapsedMilliseconds >= _ConnectTimeOut)
                {
                    break;
                }

                Thread.Sleep(1);
            }
            sw.Stop();
            // On success, OnConnected runs on this watcher thread, not on the thread that called
            // Connect.
            if (_IsConnected)
            {
                if (_ConnectedHandler != null)
                {
                    _ConnectedHandler(this);
                }
            }
            else
            {
                // If a callback failure has already closed the socket, _Cleanup is true and the
                // timeout does nothing, so OnDisconnected is not raised a second time.
                if (!_Cleanup)
                {
                    CloseSocket();
                    if (_DisconnectedHandler != null)
                    {
                        _DisconnectedHandler(this);
                    }
                    CLog.WriteLine(CLog.LogType.Execption, "Connect To {0} Timeout", _RemoteIP);
                }
            }
        }


        /// <summary>
        /// Runs the client TLS handshake on a connected socket, presenting the shared certificate.
        /// The server certificate is accepted only when SslPolicyErrors is None, so a name
        /// mismatch with "Welbeza", an untrusted chain or a missing certificate all fail the
        /// handshake.
        /// </summary>
        private void AuthenticateAsClient(Socket sck)
        {
            // Accepts the server certificate only when validation reports no policy errors at all.
            _sslStream = new System.Net.Security.SslStream(
                new NetworkStream(sck), false
                , new System.Net.Security.RemoteCertificateValidationCallback(
                    (sender, certificate, chain, sslPolicyErr) => sslPolicyErr == System.Net.Security.SslPolicyErrors.None));
            // The shared certificate is offered to the server as this side's client certificate.
            System.Security.Cryptography.X509Certificates.X509CertificateCollection col = new System.Security.Cryptography.X509Certificates.X509CertificateCollection();
            col.Add(sslCert);
            _sslStream.AuthenticateAsClient("Welbeza", col, System.Security.Authentication.SslProtocols.Tls | System.Security.Authentication.SslProtocols.Tls11 | System.Security.Authentication.SslProtocols.Tls12, true);
        }

        private Thread _TheardConnectTimeout = null;
        /// <summary>
        /// Handel Connection
        /// </summary>
        /// <param name="ar"></param>
        private void ConnectCallback(IAsyncResult ar)
        {
            // AsyncState is the socket that Connect passed to BeginConnect.
            Socket o = (Socket)ar.AsyncState;
            if (o != null)
            {
                // Connected is checked before EndConnect. When it is false, the attempt is treated
                // as failed and the connection is closed right away.
                if (o.Connected)
                {
                    try
                    {
                        o.EndConnect(ar);

                        if (_ssl)
                        {
                            // SSL
                            try
                            {
                                AuthenticateAsClient(o);
                            }
                            catch (Exception )
                            {
                                // If the TLS handshake fails, _IsConnected stays false, but the
                                // socket is closed here, so the watcher later finds _Cleanup set
                                // and stays silent.
                                if (!_Cleanup)
                                {
                                    CloseSocket();
                                    if (_DisconnectedHandler != null)
                                    {
                                        _DisconnectedHandler(this);
                                    }
                                }
                                return;
                            }
                        }

                        _client = o;


                        // The reader thread starts before _IsConnected is set, so OnConnected from
                        // the watcher can only fire after the reader is running.
                        _TheardRecvFlag = true;
                        _TheardRecv = new Thread(ProcRecv);
                        _TheardRecv.Start();

                        _IsConnected = true;
                    }
                    catch (Exception ex)
                    {
                        CLog.WriteLine(CLog.LogType.Execption, "Connect To {0} Exception msg={1}", _RemoteIP, ex.Message);
                        // Any exception from EndConnect or from later setup closes the connection
                        // and raises a single disconnect notification.
                        if (!_Cleanup)
                        {
                            CloseSocket();
                            if (_DisconnectedHandler != null)
                            {
                                _DisconnectedHandler(this);
                            }
                        }
                    }
                }
                else
                {
                    if (!_Cleanup)
                    {
                        CloseSocket();
                        if (_DisconnectedHandler != null)
                        {
                            _DisconnectedHandler(this);
                        }
                    }
                }
            }
            else
            {
                if (!_Cleanup)
                {
                    CloseSocket();
                    if (_DisconnectedHandler != null)
                    {
                        _DisconnectedHandler(this);
                    }
                }
            }

        }
        /// <summary>
        /// Close Socket
        /// </summary>
        public void CloseSocket()
        {
            // Does its work only while a connection is armed. Repeated calls just leave _Cleanup
            // set to true.
            if (!_Cleanup && _client != null)
            {
                // Clears the receive queues, so chunks that were still queued from the old
                // connection are lost.
                _FirstRecevQueue.Clear();
                _SecondRecevQueue.Clear();
                _IsConnected = false;
                try
                {
                    // Shutdown is done only on a socket that is still connected. Close and nulling
                    // the field run either way, and exceptions are swallowed so the TLS stream
                    // below is still disposed.
                    if (_client.Connected)
                    {
                        _client.Shutdown(SocketShutdown.Both);
                    }
                    _client.Close();
                    // Setting this to null makes the ProcRecv loop condition fail, which ends the
                    // reader thread on its next check.
                    _client = null;
                }
                catch
                {
                }

                // SSL
                if (_sslStream != null)
                {
                    try
                    {
                        _sslStream.Dispose();
                    }
                    catch (Exception)
                    {

                    }
                    _sslStream = null;
                }
            }
            _Cleanup = true;
        }

        /// <summary>
        /// Starts an asynchronous receive into the same _ReceiveBuffer that ProcRecv uses for its
        /// blocking reads.
        /// </summary>
        private void Receive()
        {
            try
            {
                if (_client != null && _client.Connected)
                {
                    _client.BeginReceive(_ReceiveBuffer, 0, _ReceiveBufferSize, SocketFlags.None, new AsyncCallback(ReceiveCallback), _ReceiveBuffer);
                }
            }
            catch
            {
                if (!_Cleanup)
                {
                    CloseSocket();
                    if (_DisconnectedHandler != null)
                    {
                        _DisconnectedHandler(this);
                    }
                }
            }
        }

        /// <summary>
        /// Completion for the asynchronous receive. Results are ignored once _Cleanup is set, so a
        /// completion that arrives after close produces nothing.
        /// </summary>
        private void ReceiveCallback(IAsyncResult ar)
        {
            try
            {
                int RecvLen = _client.EndReceive(ar);
                if (!_Cleanup)
                {
                    if (RecvLen > 0)
                    {
                        // Copies only the bytes received. For example, 300 bytes arriving in an
                        // 8192-byte buffer become a 300-byte array.
                        byte[] _buf = new byte[RecvLen];
                        Array.Copy(_ReceiveBuffer, _buf, _buf.Length);
                        lock (_SecondRecevQueue)
                        _SecondRecevQueue.Enqueue(_buf);
                        if (_client != null && _client.Connected)
                        {
                            _client.BeginReceive(_ReceiveBuffer, 0, _ReceiveBufferSize, SocketFlags.None, new AsyncCallback(ReceiveCallback), _ReceiveBuffer);
                        }
                    }
                    else
                    {
                        // A zero-byte completion together with Poll reporting the socket readable
                        // means the peer has closed, so the connection is torn down.
                        if (_client.Poll(1, SelectMode.SelectRead))
                        {
                            CloseSocket();
                            if (_DisconnectedHandler != null)
                            {
                                _DisconnectedHandler(this);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Execption, "CTcpClient::ReceiveCallback Exception msg = {0}", ex.Message);
                if (!_Cleanup)
                {
                    CloseSocket();
                    if (_DisconnectedHandler != null)
                    {
                        _DisconnectedHandler(this);
                    }
                }
            }
        }
        /// <summary>
        /// Process received data
        /// </summary>
        private void ProcRecv()
        {
            // The TLS path never assigns this, so it stays Success there and TLS reads always go
            // to the Success branch.
            SocketError SckErr = SocketError.Success;
            try
            {
                // The loop ends when CloseSocket nulls _client, when the socket reports
                // disconnected, or when the flag is cleared.
                while (_client != null && _TheardRecvFlag && _client.Connected)
                {
                    int RecvLen = 0;
                    // not SSL
                    if (_sslStream == null)
                    {
                        // Blocks for up to the socket's receive timeout. A timeout or error comes
                        // back in SckErr instead of as an exception.
                        RecvLen = _client.Receive(_ReceiveBuffer, 0, _ReceiveBuffer.Length, SocketFlags.None, out SckErr);
                    }
                    else // SSL
                    {
                        try
                        {
                            RecvLen = _sslStream.Read(_ReceiveBuffer, 0, _ReceiveBuffer.Length);
                        }
                        catch (Exception ex)
                        {
                            // An exception while the connection is still armed closes it and
                            // leaves the loop. If _Cleanup is already set, the loop continues with
                            // RecvLen 0.
                            if (!_Cleanup)
                            {
                                CloseSocket();
                                CLog.WriteLine(CLog.LogType.Execption, "SSL Receive Socket Error {0} , Close Socket {1}", ex.Message, _RemoteIP);
                                if (_DisconnectedHandler != null)
                                {
                                    _DisconnectedHandler(this);
                                }
                                break;
                            }
                        }
                    }
                    switch (SckErr)
                    {
                        case SocketError.Success:
                            if (RecvLen > 0)
                            {
                                // Counts bytes after TLS decryption, because for SSL RecvLen is
                                // the plaintext length returned by Read.
                                CGlobal.TotalSocketReceiveSize += RecvLen;
                                try
                                {
                                    // Each callback gets its own copy, so the shared buffer can be
                                    // reused by the next read. For example, 120 bytes received
                                    // gives a 120-byte array.
                                    var buf = new byte[RecvLen];
                                    Array.Copy(_ReceiveBuffer, buf, buf.Length);
                                    if (_ReceiveHandler != null)
                                    {
                                        // Runs synchronously on the reader thread, so no further
                                        // data is read until the handler returns. If the handler
                                        // throws, the connection is closed.
                                        _ReceiveHandler(this, buf);
                                    }
                                    else
                                    {
                                        CLog.WriteLine(CLog.LogType.Warring, "Drop Receive Data from {0}", _client.RemoteEndPoint.AddressFamily.ToString());
                                    }
                                }
                                catch
                                {
                                    CLog.WriteLine(CLog.LogType.Execption, "CTcpClient::ProcRecv OnReceive");
                                    if (!_Cleanup)
                                    {
                                        CloseSocket();
                                        CLog.WriteLine(CLog.LogType.Execption, "Close Socket From {0}", _RemoteIP);
                                        if (_DisconnectedHandler != null)
                                        {
                                            _DisconnectedHandler(this);
                                        }
                                    }
                                }
                            }
                            else
                            {
                                // Zero bytes together with the socket readable and nothing
                                // available marks a graceful close by the peer.
                                if (_client.Poll(1, SelectMode.SelectRead) && 0 == _client.Available && !_Cleanup)
                                {
                                    CloseSocket();
                                    CLog.WriteLine(CLog.LogType.Execption, "Close Socket From {0}", _RemoteIP);
                                    if (_DisconnectedHandler != null)
                                    {
                                        _DisconnectedHandler(this);
                                    }
                                }
                            }
                            break;
                        // Interrupted and WouldBlock are treated as transient, and the loop simply
                        // reads again.
                        case SocketError.Interrupted:
                            break;
                        case SocketError.WouldBlock:                            
                            break;
                        default:
                            // Any other code, such as a receive timeout, closes the connection and
                            // raises OnDisconnected once.
                            if (!_Cleanup)
                            {
                                CloseSocket();
                                CLog.WriteLine(CLog.LogType.Execption, "Receive Socket Error {0} , Close Socket {1}", SckErr, _RemoteIP);
                                if (_DisconnectedHandler != null)
                                {
                                    _DisconnectedHandler(this);
                                }
                            }

                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                // Catches anything thrown outside the inner handlers, for example from a socket
                // disposed during a read, and closes the connection if it is still armed.
                if (!_Cleanup)
                {
                    CloseSocket();
                    CLog.WriteLine(CLog.LogType.Execption, "Receive Socket Error {0} , Close Socket {1} msg={2}", SckErr, _RemoteIP, ex.Message);
                    if (_DisconnectedHandler != null)
                    {
                        _DisconnectedHandler(this);
                    }
                }
            }
        }
        /// <summary>
        /// Send data to remote host
        /// </summary>
        /// <param name="buf"></param>
        public void Send(byte[] buf)
        {
            // Never throws to the caller. Errors either close the connection and raise
            // OnDisconnected, or are swallowed by the outer catch.
            try
            {
                // Does nothing when there is no connected socket, so data sent before connecting
                // or after a close is silently dropped.
                if (_client != null && _client.Connected)
                {
                    SocketError errorCode;
                    // When a TLS stream exists, data goes through it. Writing to the raw socket at
                    // that point would send unencrypted bytes into the TLS session.
                    if (_sslStream != null)
                    {
                        try
                        {
                            _sslStream.Write(buf, 0, buf.Length);
                        }
                        catch (Exception ex)
                        {
                            // A write cut short by a thread abort returns without closing, so the
                            // connection stays armed.
                            if (ex.InnerException != null && ex.InnerException.GetType().Equals(typeof(ThreadAbortException)))
                            {
                                return;
                            }
                            if (!_Cleanup)
                            {
                                CloseSocket();
                                CLog.WriteLine(CLog.LogType.Execption, "SSL Send Socket Error {0} , Close Socket {1}", ex.Message, _RemoteIP);
                                if (_DisconnectedHandler != null)
                                {
                                    _DisconnectedHandler(this);
                                }
                            }
                        }
                    }
                    else
                    {
                         // This is a blocking send bounded by the socket's send timeout. The
                         // outcome is taken from errorCode, not from an exception.
                         _client.Send(buf, 0, buf.Length, SocketFlags.None, out errorCode);
                        switch (errorCode)
                        {
                            case SocketError.Success:
                            // Interrupted counts as success here, so the connection stays open and
                            // the data is not resent.
                            case SocketError.Interrupted:
                                break;
                            default:
                                if (!_Cleanup)
                                {
                                    CloseSocket();
                                    CLog.WriteLine(CLog.LogType.Execption, "Send Socket Error {0} , Close Socket {1}", errorCode, _RemoteIP);
                                    if (_DisconnectedHandler != null)
                                    {
                                        _DisconnectedHandler(this);
                                    }
                                }
                                break;
                        }
                    }

                }
            }
            catch
            {

            }
        }

    }
}
