using System;
using System.Collections.Specialized;
using System.Net;

namespace SELVEREN.Aspect.WrappedWebClient
{
    /// <summary>
    /// A web client as the geocoder uses it: query string, timeout, download of text.
    /// </summary>
    public interface IWebClient : IDisposable
    {
        /// <summary>
        /// Gets or sets the timeout of a request, in milliseconds.
        /// </summary>
        int Timeout { get; set; }

        NameValueCollection QueryString { get; set; }

        string DownloadString(Uri address);
    }

    public interface IWebClientFactory
    {
        IWebClient CreateClient();
    }

    public class WebClientFactory : IWebClientFactory
    {
        public IWebClient CreateClient()
        {
            return new TimeoutWebClient();
        }

        private sealed class TimeoutWebClient : WebClient, IWebClient
        {
            public TimeoutWebClient()
            {
                Timeout = 100000;
            }

            public int Timeout { get; set; }

            protected override WebRequest GetWebRequest(Uri address)
            {
                var request = base.GetWebRequest(address);
                if (request != null)
                {
                    request.Timeout = Timeout;
                }
                return request;
            }
        }
    }
}
