/*
 * Runs an IPv4 TCP listener that accepts connections asynchronously and passes each accepted
 * socket to the OnAccept subscribers. Listen creates, binds and starts the socket, then begins an
 * accept loop in which AcceptCallback posts the next BeginAccept after each connection. Stop
 * closes and clears the socket, resets the status to Closed and raises OnListenStop. Stop is
 * called on explicit disposal and whenever listening or accepting throws.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
namespace AlneNix
{
    public class CTcpServer : IDisposable
    {
        private bool _disposed = false;
        public Socket _Server = null;                   //服务器端
        private EndPoint _LocalEP = null;
        private Int32 _ListenNum;
        private List<CTcpClient> _ClientList = new List<CTcpClient>();
        private TcpServerStatus _Status = TcpServerStatus.Closed;      //服务器状态
        private byte[] _ServerLock = new byte[1];

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        /// <summary>
        /// Stop runs only through the public Dispose; the finalizer path just marks the object
        /// disposed, and any later Dispose call does nothing.
        /// </summary>
        private void Dispose(bool disposing)
        {
            if (!_disposed)
            {
                if (disposing)
                {
                    Stop();
                }
                _disposed = true;
            }
        }
        ~CTcpServer()
        {
            Dispose(false);
        }

        public CTcpServer()
        {
        }

        public EndPoint LocalEndPoint
        {
            get { return _LocalEP; }
        }
        public Int32 ListenNum
        {
            get { return _ListenNum; }
            set { _ListenNum = value; }
        }
        public List<CTcpClient> ClientList
        {
            get { return _ClientList; }
        }
        public delegate void EH_SckListenStop(CTcpServer sender);
        private event EH_SckListenStop _OnListenStop;
        public event EH_SckListenStop OnListenStop
        {
            add { _OnListenStop += value; }
            remove { _OnListenStop -= value; }
        }
        public delegate void EH_SckSendAccept(CTcpServer sender, Socket sck);
        private event EH_SckSendAccept _OnAccept = null;
        public event EH_SckSendAccept OnAccept
        {
            add { _OnAccept += value; }
            remove { _OnAccept -= value; }
        }

        public void Listen(Int32 Port, string LocalIP = null)
        {
            // A second Listen while already listening is ignored; after Stop the status is Closed
            // again, so Listen builds a fresh socket.
            if (_Status == TcpServerStatus.Listening)
                return;
            try
            {
                _Server = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
                if (LocalIP == null)
                    _LocalEP = new IPEndPoint(IPAddress.Any, Port);
                else
                    _LocalEP = new IPEndPoint(IPAddress.Parse(LocalIP), Port);
                // ReuseAddress is set before Bind because the option only affects how the bind is
                // done.
                _Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, true);
                _Server.Bind(_LocalEP);
                // The backlog is _ListenNum, which stays 0 unless ListenNum is assigned before
                // Listen is called.
                _Server.Listen(_ListenNum);
                _Status = TcpServerStatus.Listening;
                _Server.BeginAccept(new AsyncCallback(AcceptCallback), _Server);
            }
            catch (System.Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Execption, "CTcpServer::Listen Exception msg = {0}, LocalEP = {1}", ex.Message, _LocalEP);
                // The partly built socket is closed, which also raises OnListenStop, and the
                // original exception is rethrown to the caller.
                Stop();
                throw;
            }
        }
        private void AcceptCallback(IAsyncResult ar)
        {
            try
            {
                // A pending accept left over from a closed socket finds _Server null or pointing
                // at a newer socket, so this check makes that callback do nothing.
                if (_Server != null && ar.AsyncState == _Server)
                {
                    Socket listener = (Socket)ar.AsyncState;
                    Socket handler = listener.EndAccept(ar);
                    if (_OnAccept != null)
                        _OnAccept(this, handler);

                    // The next accept is posted only after all OnAccept handlers return, so a slow
                    // handler delays new connections, and a handler that throws ends up in the
                    // catch and stops the server.
                    _Server.BeginAccept(new AsyncCallback(AcceptCallback), _Server);
                }
            }
            catch (System.Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Execption, "CTcpServer::AcceptCallback Exception msg = {0}", ex.Message);
                Stop();
            }
        }
        public enum TcpServerStatus
        {
            Closed = 0,
            Listening = 1,
        }
        public void Stop()
        {
            try
            {
                if (_Server != null)
                {
                    _Server.Close();
                    _Server = null;
                    _Status = TcpServerStatus.Closed;
                }
            }
            catch (System.Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Warring, "CTcpServer::Stop {0}", ex.Message);
            }
            // OnListenStop fires on every Stop call, even when no socket was open.
            if (_OnListenStop != null)
                _OnListenStop(this);
        }
    }
}
