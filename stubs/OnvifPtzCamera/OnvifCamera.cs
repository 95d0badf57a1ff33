// Part of the ONVIF PTZ camera stand-in: the camera's services. WS-Discovery over UDP answers a Probe
// with a ProbeMatch carrying the device service address; HTTP takes SOAP 1.2 requests at any path,
// checks the WS-Security UsernameToken (password digest) and the profile token, and does the PTZ
// service's ContinuousMove (keeps the pan/tilt speeds) and Stop (speeds back to 0). Other requests get
// a SOAP fault.
using System;
using System.Globalization;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Xml;

namespace OnvifPtzCamera
{
    public class OnvifCamera : IDisposable
    {
        private const string Soap = "http://www.w3.org/2003/05/soap-envelope";
        private const string Wsd = "http://schemas.xmlsoap.org/ws/2005/04/discovery";
        private const string Wsa = "http://schemas.xmlsoap.org/ws/2004/08/addressing";
        private const string Wsse = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd";
        private const string Wsu = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd";
        private const string Ptz = "http://www.onvif.org/ver20/ptz/wsdl";
        private const string Schema = "http://www.onvif.org/ver10/schema";

        private readonly TcpListener _http;
        private readonly UdpClient _discovery;
        private readonly string _user, _password, _profile;
        private readonly string _endpoint = "urn:uuid:" + Guid.NewGuid();
        private readonly object _motion = new object();
        private float _pan, _tilt;

        public OnvifCamera(int httpPort, int discoveryPort, string user, string password, string profile)
        {
            _http = new TcpListener(IPAddress.Loopback, httpPort);
            _discovery = new UdpClient(new IPEndPoint(IPAddress.Loopback, discoveryPort));
            _user = user;
            _password = password;
            _profile = profile;
        }

        public string ServiceUri
        {
            get { return "http://127.0.0.1:" + ((IPEndPoint)_http.LocalEndpoint).Port + "/onvif/device_service"; }
        }

        /// <summary>Pan speed under way, -1 (left) to 1 (right); 0 when stopped.</summary>
        public float Pan { get { lock (_motion) return _pan; } }

        /// <summary>Tilt speed under way, -1 (down) to 1 (up); 0 when stopped.</summary>
        public float Tilt { get { lock (_motion) return _tilt; } }

        /// <summary>Raised after each ContinuousMove or Stop with the pan and tilt speeds.</summary>
        public event Action<float, float> MotionChanged;

        public void Start()
        {
            _http.Start();
            new Thread(Accept) { IsBackground = true }.Start();
            new Thread(AnswerProbes) { IsBackground = true }.Start();
        }

        public void Dispose()
        {
            _http.Stop();
            _discovery.Close();
        }

        private void AnswerProbes()
        {
            try
            {
                while (true)
                {
                    IPEndPoint from = null;
                    XmlDocument probe = Load(_discovery.Receive(ref from));
                    // This stub answers every Probe with a ProbeMatch, whatever Types or Scopes
                    // the Probe asks for. WS-Discovery has a device answer only the probes whose
                    // filters it matches.
                    if (probe == null || probe.GetElementsByTagName("Probe", Wsd).Count == 0)
                        continue;
                    XmlNode id = probe.GetElementsByTagName("MessageID", Wsa)[0];
                    byte[] answer = Encoding.UTF8.GetBytes(
                        "<?xml version=\"1.0\" encoding=\"utf-8\"?>" +
                        "<s:Envelope xmlns:s=\"" + Soap + "\" xmlns:a=\"" + Wsa + "\" xmlns:d=\"" + Wsd + "\" xmlns:dn=\"http://www.onvif.org/ver10/network/wsdl\">" +
                        "<s:Header><a:Action>http://schemas.xmlsoap.org/ws/2005/04/discovery/ProbeMatches</a:Action>" +
                        "<a:MessageID>uuid:" + Guid.NewGuid() + "</a:MessageID>" +
                        "<a:RelatesTo>" + (id == null ? "" : id.InnerText) + "</a:RelatesTo>" +
                        "<a:To>http://schemas.xmlsoap.org/ws/2004/08/addressing/role/anonymous</a:To></s:Header>" +
                        "<s:Body><d:ProbeMatches><d:ProbeMatch><a:EndpointReference><a:Address>" + _endpoint + "</a:Address></a:EndpointReference>" +
                        "<d:Types>dn:NetworkVideoTransmitter</d:Types><d:Scopes>onvif://www.onvif.org/type/ptz onvif://www.onvif.org/name/stand-in</d:Scopes>" +
                        "<d:XAddrs>" + ServiceUri + "</d:XAddrs><d:MetadataVersion>1</d:MetadataVersion></d:ProbeMatch></d:ProbeMatches></s:Body></s:Envelope>");
                    _discovery.Send(answer, answer.Length, from);
                }
            }
            catch (ObjectDisposedException)
            {
            }
            catch (SocketException)
            {
            }
        }

        private void Accept()
        {
            try
            {
                while (true)
                {
                    TcpClient client = _http.AcceptTcpClient();
                    ThreadPool.QueueUserWorkItem(_ => Serve(client));
                }
            }
            catch (ObjectDisposedException)
            {
            }
            catch (SocketException)
            {
            }
        }

        /// <summary>One HTTP request a connection: headers, then Content-Length bytes of SOAP.</summary>
        private void Serve(TcpClient client)
        {
            using (client)
            using (NetworkStream stream = client.GetStream())
            {
                int length = 0;
                bool expectContinue = false;
                for (string line; !string.IsNullOrEmpty(line = ReadLine(stream));)
                {
                    if (line.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase))
                        length = int.Parse(line.Substring(15).Trim());
                    expectContinue |= line.StartsWith("Expect: 100-continue", StringComparison.OrdinalIgnoreCase);
                }
                if (expectContinue)
                    Write(stream, "HTTP/1.1 100 Continue\r\n\r\n");
                byte[] body = new byte[length];
                for (int read = 0, n; read < length; read += n)
                    if ((n = stream.Read(body, read, length - read)) == 0)
                        return;
                string status = "200 OK";
                string reply = Answer(Load(body), ref status);
                byte[] content = Encoding.UTF8.GetBytes("<?xml version=\"1.0\" encoding=\"utf-8\"?><s:Envelope xmlns:s=\"" + Soap + "\"><s:Body>" + reply + "</s:Body></s:Envelope>");
                Write(stream, "HTTP/1.1 " + status + "\r\nContent-Type: application/soap+xml; charset=utf-8\r\nContent-Length: " + content.Length + "\r\nConnection: close\r\n\r\n");
                stream.Write(content, 0, content.Length);
            }
        }

        private string Answer(XmlDocument request, ref string status)
        {
            XmlElement body = request == null ? null : (XmlElement)request.GetElementsByTagName("Body", Soap)[0];
            XmlElement action = body == null ? null : body.FirstChild as XmlElement;
            status = "400 Bad Request";
            if (action == null)
                return Fault("ter:WellFormed", "Not a SOAP request");
            if (!Authorized((XmlElement)request.GetElementsByTagName("UsernameToken", Wsse)[0]))
                return Fault("ter:NotAuthorized", "Sender not authorized");
            if (action.NamespaceURI != Ptz || (action.LocalName != "ContinuousMove" && action.LocalName != "Stop"))
                return Fault("ter:ActionNotSupported", action.LocalName + " is not supported");
            XmlNode token = action.GetElementsByTagName("ProfileToken", Ptz)[0];
            if (token == null || token.InnerText != _profile)
                return Fault("ter:NoProfile", "No such profile");
            lock (_motion)
            {
                if (action.LocalName == "ContinuousMove")
                {
                    XmlElement panTilt = (XmlElement)action.GetElementsByTagName("PanTilt", Schema)[0];
                    // This stub ignores ContinuousMove's optional Timeout and its Zoom speed, so
                    // the motion lasts until the next Stop or ContinuousMove. ONVIF ends the move
                    // once the timeout runs out.
                    _pan = panTilt == null ? 0 : float.Parse(panTilt.GetAttribute("x"), CultureInfo.InvariantCulture);
                    _tilt = panTilt == null ? 0 : float.Parse(panTilt.GetAttribute("y"), CultureInfo.InvariantCulture);
                }
                else
                {
                    XmlNode stopPanTilt = action.GetElementsByTagName("PanTilt", Ptz)[0];
                    // Only the literal text true counts here. The value 1, which xs:boolean also
                    // reads as true, leaves the speeds unchanged in this stub.
                    if (stopPanTilt == null || stopPanTilt.InnerText == "true")
                        _pan = _tilt = 0;
                }
            }
            MotionChanged?.Invoke(Pan, Tilt);
            status = "200 OK";
            return "<" + action.LocalName + "Response xmlns=\"" + Ptz + "\"/>";
        }

        /// <summary>The user's name, and a password digest: Base64(SHA1(nonce + created + password)).</summary>
        private bool Authorized(XmlElement token)
        {
            if (token == null || Text(token, "Username", Wsse) != _user)
                return false;
            string nonce = Text(token, "Nonce", Wsse), created = Text(token, "Created", Wsu), password = Text(token, "Password", Wsse);
            if (nonce == null || created == null || password == null)
                return false;
            byte[] n = Convert.FromBase64String(nonce);
            byte[] secret = Encoding.UTF8.GetBytes(created + _password);
            byte[] input = new byte[n.Length + secret.Length];
            n.CopyTo(input, 0);
            secret.CopyTo(input, n.Length);
            using (SHA1 sha1 = SHA1.Create())
                return Convert.ToBase64String(sha1.ComputeHash(input)) == password;
        }

        private static string Text(XmlElement parent, string name, string ns)
        {
            XmlNode node = parent.GetElementsByTagName(name, ns)[0];
            return node == null ? null : node.InnerText;
        }

        private static string Fault(string subcode, string reason)
        {
            return "<s:Fault><s:Code><s:Value>s:Sender</s:Value><s:Subcode><s:Value xmlns:ter=\"http://www.onvif.org/ver10/error\">" + subcode +
                "</s:Value></s:Subcode></s:Code><s:Reason><s:Text xml:lang=\"en\">" + reason + "</s:Text></s:Reason></s:Fault>";
        }

        private static XmlDocument Load(byte[] data)
        {
            XmlDocument doc = new XmlDocument();
            try
            {
                doc.Load(new MemoryStream(data));
                return doc;
            }
            catch (XmlException)
            {
                return null;
            }
        }

        private static string ReadLine(Stream stream)
        {
            StringBuilder line = new StringBuilder();
            for (int b; (b = stream.ReadByte()) >= 0 && b != '\n';)
                if (b != '\r')
                    line.Append((char)b);
            return line.ToString();
        }

        private static void Write(Stream stream, string text)
        {
            byte[] bytes = Encoding.ASCII.GetBytes(text);
            stream.Write(bytes, 0, bytes.Length);
        }
    }
}
