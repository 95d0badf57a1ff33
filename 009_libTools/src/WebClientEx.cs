/*
 * Extends WebClient so every HTTP request it builds gets a caller-chosen timeout and keep-alive
 * setting, then is handed to an event for further adjustment before it goes out. Requests for
 * other schemes pass through unchanged. The nested WebClientResponse types hold the outcome of a
 * call: SetException unwraps a WebException and reads its error body and status code, and the
 * generic variant copies those base fields into a typed result.
 */
using System;
using System.Net;
using System.IO;
using System.Reflection;

namespace libTools {
    public class WebClientEx : WebClient {

        /// <summary>
        /// Milliseconds, as HttpWebRequest.Timeout expects.
        /// </summary>
        private int _timeout;

        public class OnGetWebRequestEventArgs : EventArgs {
            public HttpWebRequest Request;
            internal OnGetWebRequestEventArgs(HttpWebRequest request) { this.Request = request; }
        }

        public event EventHandler<OnGetWebRequestEventArgs> OnGetWebRequest;
        public bool KeepAlive = true;

        public WebClientEx(int timeout) {
            this._timeout = timeout;
        }

        /// <summary>
        /// The int cast drops fractional milliseconds.
        /// </summary>
        public WebClientEx(TimeSpan timeout) {
            this._timeout = (int)timeout.TotalMilliseconds;
        }

        protected override WebRequest GetWebRequest(Uri address) {
            WebRequest baseRequest = base.GetWebRequest(address);
            HttpWebRequest request = baseRequest as HttpWebRequest;
            if (request != null) {
                request.Timeout = this._timeout;
                request.KeepAlive = KeepAlive;
                if (OnGetWebRequest != null) {
                    // Handlers run synchronously on the calling thread and may change the request
                    // before it is sent.
                    OnGetWebRequest.Invoke(this, new OnGetWebRequestEventArgs(request));
                }
            }
            return baseRequest;
        }

        public class WebClientResponse {
            public String url;
            public String requestContent;
            public String responseString;
            public HttpStatusCode statusCode;
            public Exception exception;
            public String webExceptionBody;

            /// <summary>
            /// Returns null when there is no exception, no response, or the body cannot be read.
            /// </summary>
            public static String GetWebExceptionBody(WebException webEx) {
                if(webEx == null) { return null; }
                if (webEx.Response == null) { return null; }

                try {
                    using (StreamReader reader = new StreamReader(webEx.Response.GetResponseStream())) {
                        return reader.ReadToEnd();
                    }
                } catch (Exception) {
                    return null;
                }
            }

            /// <summary>
            /// ex must not be null. A WebException found as the inner exception replaces the stored
            /// exception; statusCode keeps its default when no HTTP response is attached.
            /// </summary>
            public void SetException(Exception ex) {
                this.exception = ex;
                WebException webEx = this.exception as WebException;
                if (webEx == null) {
                    webEx = this.exception.InnerException as WebException;
                    if (webEx == null) { return; }
                    this.exception = webEx;
                }
                this.webExceptionBody = GetWebExceptionBody(webEx);
                HttpWebResponse response = webEx.Response as HttpWebResponse;
                if (response == null) { return; }
                this.statusCode = response.StatusCode;
            }
        }

        public class WebClientResponse<T> : WebClientResponse where T : class{
            public T response;
            public WebClientResponse() { }
            public WebClientResponse(WebClientResponse source) {
                // GetFields returns the public fields of the base type, so this shallow-copies all
                // six and leaves response null.
                FieldInfo[] fields = typeof(WebClientResponse).GetFields();
                foreach(FieldInfo field in fields) {
                    field.SetValue(this, field.GetValue(source));
                }
            }
        }
    }
}
