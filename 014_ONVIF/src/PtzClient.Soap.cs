/*
 * Sends ONVIF PTZ commands to the camera. ContinuousMove and Stop each build a SOAP body element
 * with the escaped profile token and hand it to Send. Send wraps the body in a SOAP 1.2 envelope
 * whose header carries a fresh UsernameToken. It then posts the envelope to the URI and waits for
 * the answer. The user, password, token and URI are read from the m_p character pointers on every
 * request.
 */
using System;
using System.Globalization;
using System.IO;
using System.Net;
using System.Security.Cryptography;
using System.Text;

namespace ONVIF
{
    /// <summary>
    /// The ONVIF PTZ requests: SOAP 1.2 over HTTP to the camera's URI, signed with a WS-Security
    /// UsernameToken (password digest) from the user and password given to the constructor. A
    /// refused request throws the WebException of the camera's answer.
    /// </summary>
    public partial class PtzClient
    {
        private unsafe void ContinuousMove(float pan, float tilt)
        {
            // InvariantCulture prints pan and tilt with a '.' decimal point, for example 0.5,
            // whatever the machine's culture is.
            Send(string.Format(CultureInfo.InvariantCulture,
                "<ContinuousMove xmlns=\"http://www.onvif.org/ver20/ptz/wsdl\"><ProfileToken>{0}</ProfileToken>" +
                "<Velocity><PanTilt xmlns=\"http://www.onvif.org/ver10/schema\" x=\"{1}\" y=\"{2}\"/></Velocity></ContinuousMove>",
                Escape(new string(m_pProfileToken)), pan, tilt));
        }

        private unsafe void Stop()
        {
            // Both PanTilt and Zoom are true, so one request stops both kinds of motion for the
            // profile.
            Send("<Stop xmlns=\"http://www.onvif.org/ver20/ptz/wsdl\"><ProfileToken>" + Escape(new string(m_pProfileToken)) +
                "</ProfileToken><PanTilt>true</PanTilt><Zoom>true</Zoom></Stop>");
        }

        private static string Escape(string text)
        {
            // This replaces <, >, &, " and ' with their XML entities before the text goes into the
            // envelope.
            return System.Security.SecurityElement.Escape(text);
        }

        private unsafe void Send(string body)
        {
            // Each request gets a new 16-byte random nonce; it is sent Base64-encoded and is also
            // part of the digest.
            byte[] nonce = new byte[16];
            using (RandomNumberGenerator rng = RandomNumberGenerator.Create())
            {
                rng.GetBytes(nonce);
            }
            string created = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ss.fffZ", CultureInfo.InvariantCulture);
            // The digest is Base64(SHA-1(nonce + created + password)), with created and password
            // as UTF-8; only the digest, not the password, goes into the message.
            byte[] secret = Encoding.UTF8.GetBytes(created + new string(m_pPassword));
            byte[] digestInput = new byte[nonce.Length + secret.Length];
            nonce.CopyTo(digestInput, 0);
            secret.CopyTo(digestInput, nonce.Length);
            string digest;
            using (SHA1 sha1 = SHA1.Create())
            {
                digest = Convert.ToBase64String(sha1.ComputeHash(digestInput));
            }
            string envelope =
                "<?xml version=\"1.0\" encoding=\"utf-8\"?><s:Envelope xmlns:s=\"http://www.w3.org/2003/05/soap-envelope\"><s:Header>" +
                "<Security s:mustUnderstand=\"1\" xmlns=\"http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd\"><UsernameToken>" +
                "<Username>" + Escape(new string(m_pUser)) + "</Username>" +
                "<Password Type=\"http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-username-token-profile-1.0#PasswordDigest\">" + digest + "</Password>" +
                "<Nonce EncodingType=\"http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-soap-message-security-1.0#Base64Binary\">" + Convert.ToBase64String(nonce) + "</Nonce>" +
                "<Created xmlns=\"http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd\">" + created + "</Created>" +
                "</UsernameToken></Security></s:Header><s:Body>" + body + "</s:Body></s:Envelope>";
            byte[] request = Encoding.UTF8.GetBytes(envelope);
            HttpWebRequest http = (HttpWebRequest)WebRequest.Create(new string(m_pURI));
            http.Method = "POST";
            http.ContentType = "application/soap+xml; charset=utf-8";
            // ContentLength is the UTF-8 byte count, which is larger than the string length when
            // the text has non-ASCII characters.
            http.ContentLength = request.Length;
            using (Stream stream = http.GetRequestStream())
            {
                stream.Write(request, 0, request.Length);
            }
            // The answer is only awaited and disposed; an error status surfaces as the
            // WebException thrown by GetResponse.
            using (http.GetResponse())
            {
            }
        }
    }
}
