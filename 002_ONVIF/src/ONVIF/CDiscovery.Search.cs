/*
 * Finds ONVIF video devices with WS-Discovery. The constructor starts a thread that runs Search,
 * which sends a SOAP Probe over UDP, listens for answers until the probe interval has passed, then
 * probes again. Each datagram that arrives goes to ReadProbeMatches, which parses it and hands
 * every address in its XAddrs elements to raiseOnFindDevice. The one UdpClient serves both sending
 * and receiving. The loop ends only when that socket is disposed or fails.
 */
using System;
using System.Configuration;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Xml;

namespace ONVIF
{
    public partial class CDiscovery
    {
        /// <summary>
        /// WS-Discovery's multicast group and port; the appSettings key ONVIFDiscoveryAddress names
        /// another address to probe (127.0.0.1 for the camera stand-in).
        /// </summary>
        private const string DiscoveryGroup = "239.255.255.250";
        private const int DiscoveryPort = 3702;
        /// <summary>
        /// In milliseconds, this is both the gap between probes and the length of time spent
        /// listening after each one.
        /// </summary>
        private const int ProbeInterval = 5000;

        /// <summary>
        /// The {0} placeholder takes the MessageID GUID, and the Types element limits the answers
        /// to network video transmitters.
        /// </summary>
        private const string ProbeMessage =
            "<?xml version=\"1.0\" encoding=\"utf-8\"?>" +
            "<s:Envelope xmlns:s=\"http://www.w3.org/2003/05/soap-envelope\" xmlns:a=\"http://schemas.xmlsoap.org/ws/2004/08/addressing\" " +
            "xmlns:d=\"http://schemas.xmlsoap.org/ws/2005/04/discovery\" xmlns:dn=\"http://www.onvif.org/ver10/network/wsdl\">" +
            "<s:Header><a:Action s:mustUnderstand=\"1\">http://schemas.xmlsoap.org/ws/2005/04/discovery/Probe</a:Action>" +
            "<a:MessageID>uuid:{0}</a:MessageID>" +
            "<a:ReplyTo><a:Address>http://schemas.xmlsoap.org/ws/2004/08/addressing/role/anonymous</a:Address></a:ReplyTo>" +
            "<a:To s:mustUnderstand=\"1\">urn:schemas-xmlsoap-org:ws:2005:04:discovery</a:To></s:Header>" +
            "<s:Body><d:Probe><d:Types>dn:NetworkVideoTransmitter</d:Types></d:Probe></s:Body></s:Envelope>";

        /// <summary>
        /// Port 0 lets the OS pick a free local port; replies addressed to the probe's source port
        /// arrive on this same socket.
        /// </summary>
        private readonly UdpClient _udp = new UdpClient(0);

        /// <summary>
        /// Starts the search with the one instance: a background thread probes for ONVIF devices
        /// every ProbeInterval and raises OnFindDevice with each service address that answers.
        /// </summary>
        private CDiscovery()
        {
            Thread thread = new Thread(Search);
            // As a background thread it does not keep the process alive at exit.
            thread.IsBackground = true;
            thread.Start();
        }

        private void Search()
        {
            // The target is read once, when the thread starts; without the appSettings key it is
            // the multicast group.
            IPEndPoint target = new IPEndPoint(IPAddress.Parse(ConfigurationManager.AppSettings["ONVIFDiscoveryAddress"] ?? DiscoveryGroup), DiscoveryPort);
            // Any SocketException other than a receive timeout also leaves the loop and ends the
            // thread silently.
            try
            {
                while (true)
                {
                    // A new GUID is formatted in for each round, so every probe carries its own
                    // MessageID.
                    byte[] probe = Encoding.UTF8.GetBytes(string.Format(ProbeMessage, Guid.NewGuid()));
                    _udp.Send(probe, probe.Length, target);
                    DateTime next = DateTime.UtcNow.AddMilliseconds(ProbeInterval);
                    // This receives until the deadline; for example, an answer read 1200 ms after
                    // the send leaves 3800 ms, so the next receive waits at most 3801 ms.
                    for (TimeSpan left; (left = next - DateTime.UtcNow) > TimeSpan.Zero;)
                    {
                        // The +1 matters because a timeout of 0 means wait forever, and a
                        // remainder under 1 ms would otherwise cast to 0.
                        _udp.Client.ReceiveTimeout = (int)left.TotalMilliseconds + 1;
                        IPEndPoint from = null;
                        try
                        {
                            // A timeout is caught only so the for condition can recheck the
                            // deadline.
                            ReadProbeMatches(_udp.Receive(ref from));
                        }
                        catch (SocketException e) when (e.SocketErrorCode == SocketError.TimedOut)
                        {
                        }
                    }
                }
            }
            catch (ObjectDisposedException)
            {
                // Dispose closed the socket: the search ends.
            }
            catch (SocketException)
            {
            }
        }

        /// <summary>
        /// Raises OnFindDevice for each address in a ProbeMatches answer's XAddrs; anything that is
        /// not XML is ignored.
        /// </summary>
        private void ReadProbeMatches(byte[] answer)
        {
            XmlDocument doc = new XmlDocument();
            try
            {
                doc.Load(new MemoryStream(answer));
            }
            catch (XmlException)
            {
                return;
            }
            // The lookup matches by local name and namespace URI, so any prefix the device uses
            // works.
            foreach (XmlNode xaddrs in doc.GetElementsByTagName("XAddrs", "http://schemas.xmlsoap.org/ws/2005/04/discovery"))
            {
                // A null separator array splits on whitespace, so an XAddrs holding two addresses
                // separated by a space raises twice.
                foreach (string uri in xaddrs.InnerText.Split((char[])null, StringSplitOptions.RemoveEmptyEntries))
                {
                    raiseOnFindDevice(uri);
                }
            }
        }
    }
}
