// Stand-in for the licence server (register and update pages of the unlock service) that
// SELVEREN.Common's LicenseServer posts to: a local HTTP listener that refuses every request.
// Activation is answered 403 Forbidden; a licence check is answered with error code 4 (serial
// number not registered).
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
        private int _requestCount;

        /// <param name="prefix">The address to answer on, such as http://localhost:8642/.</param>
        public RefusingLicenseServer(string prefix)
        {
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
                    if (context.Request.Url.AbsolutePath.EndsWith("/update", StringComparison.OrdinalIgnoreCase))
                    {
                        var body = Encoding.UTF8.GetBytes("<MessageXML><error><errorcode>4</errorcode></error></MessageXML>");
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
