// Part of the camera stand-in: a TCP listener on 127.0.0.1 that serves each connection on its own
// thread, shared by the RTSP server and the camera-protocol server.
using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace CameraStandIn
{
    public abstract class LoopbackServer
    {
        private readonly TcpListener _listener;

        protected LoopbackServer(int port)
        {
            _listener = new TcpListener(IPAddress.Loopback, port);
        }

        public int Port { get { return ((IPEndPoint)_listener.LocalEndpoint).Port; } }

        public void Start()
        {
            _listener.Start();
            new Thread(() =>
            {
                try
                {
                    while (true)
                    {
                        TcpClient c = _listener.AcceptTcpClient();
                        new Thread(() => Serve(c)) { IsBackground = true }.Start();
                    }
                }
                catch (SocketException) { }
                catch (ObjectDisposedException) { }
            }) { IsBackground = true }.Start();
        }

        public void Stop()
        {
            _listener.Stop();
        }

        protected abstract void Serve(TcpClient client);
    }
}
