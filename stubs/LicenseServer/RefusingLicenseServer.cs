// Stand-in for the licence server (register and update pages of the unlock service) that
// SELVEREN.Common's LicenseServer posts to: a local HTTP listener that refuses every request.
// Activation is answered 403 Forbidden; a licence check is answered with error code 4 (serial
// number not registered). Given an update, its version page offers it and its installer is served (setup.exe).
using System;
using System.Net;
using System.Text;
using System.Threading;

namespace LicenseServer
{
    public sealed class RefusingLicenseServer : IDisposable
    {
        private readonly HttpListener _listener = new HttpListener();
        private readonly Thread _thread;
        private readonly string _update;
        private int _requestCount;

        /// <param name="prefix">The address to answer on, such as http://localhost:8642/.</param>
        /// <param name="update">The version of the update offered, or none (its version page is refused too).</param>
        public RefusingLicenseServer(string prefix, string update = null)
        {
            _update = update;
            _listener.Prefixes.Add(prefix);
            _listener.Start();
            _thread = new Thread(Serve) { IsBackground = true, Name = "Refusing licence server" };
            _thread.Start();
        }

        /// <summary>
        /// How many requests have been refused.
        /// </summary>
        public int RequestCount
        {
            get { return _requestCount; }
        }

        public void Dispose()
        {
            _listener.Close();
            _thread.Join(5000);
        }

        private void Serve()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext context;
                try
                {
                    context = _listener.GetContext();
                }
                catch (HttpListenerException)
                {
                    return;
                }
                catch (ObjectDisposedException)
                {
                    return;
                }
                catch (InvalidOperationException)
                {
                    return;
                }
                Interlocked.Increment(ref _requestCount);
                using (var response = context.Response)
                {
                    var path = context.Request.Url.AbsolutePath;
                    string answer = null;
                    if (path.EndsWith("/update", StringComparison.OrdinalIgnoreCase))
                        answer = "<MessageXML><error><errorcode>4</errorcode></error></MessageXML>";
                    else if (_update != null && path.EndsWith("/version", StringComparison.OrdinalIgnoreCase))
                        answer = "<update><version>" + _update + "</version><url>" + new Uri(context.Request.Url, "/setup.exe") + "</url></update>";
                    else if (_update != null && path == "/setup.exe")
                        answer = "installer of version " + _update;
                    if (answer != null)
                    {
                        var body = Encoding.UTF8.GetBytes(answer);
                        response.ContentType = "text/xml";
                        response.ContentLength64 = body.Length;
                        response.OutputStream.Write(body, 0, body.Length);
                    }
                    else
                    {
                        response.StatusCode = 403;
                    }
                }
            }
        }
    }
}
