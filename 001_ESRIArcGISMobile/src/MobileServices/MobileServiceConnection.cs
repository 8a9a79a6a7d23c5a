/*
 * Carries the binary requests over an HTTP web service, using a SOAP or binary client picked by
 * WebClientProtocolType. The client is built lazily from Url on first access. Changing Url or the
 * protocol type aborts and drops the current client so the next access rebuilds it. When a
 * TokenCredential is set, a token is fetched through the catalog service before requests and
 * applied to the client's URL. ExecuteRequest retries transport failures and 498 or 499 responses,
 * refreshing the token for the latter.
 */
using System;
using System.ComponentModel;
using Res = ESRI.ArcGIS.Mobile.Properties.Resources;
using System.Data.Common;
using System.IO;
using System.Web.Services.Protocols;
using ESRI.ArcGIS.Mobile.Exceptions;
using System.Net;

using catalogService = ESRI.ArcGIS.Mobile.CatalogServices;
using System.Threading;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
    public class MobileServiceConnection : MapDocumentConnection
    {
        /// <summary>
        /// An empty URL means no client can be created and IsValid stays false.
        /// </summary>
        private string _url = "";
        /// <summary>
        /// Cached client; null until WebClientProtocol builds it or after Url, the protocol type or
        /// Dispose clears it.
        /// </summary>
        private ISynchronizationProtocol _protocol = null;
        private WebClientProtocolType _protocolType;
        private ESRI.ArcGIS.Mobile.CatalogServices.TokenCredential _tokenCredential;
        /// <summary>
        /// Null means the catalog service has not been asked yet. Empty means it reported that no
        /// token is required.
        /// </summary>
        private string _tokenUrl;
        /// <summary>
        /// Token reused across requests until RefreshToken clears it.
        /// </summary>
        private string _token;
        /// <summary>
        /// Guards _token and _tokenUrl so concurrent requests fetch a token only once.
        /// </summary>
        private object _tokenLock = new object();

        public MobileServiceConnection()
        {
            WebClientProtocolType = WebClientProtocolType.BinaryWebService;
        }

        public MobileServiceConnection(IContainer container)
            : base(container)
        {
            WebClientProtocolType = WebClientProtocolType.BinaryWebService;
        }

        public WebClientProtocolType WebClientProtocolType
        {
            get { return this._protocolType; }
            // Aborts and discards an existing client so the next access builds one of the new
            // type. Setting the same value keeps the current client.
            set
            {
                if (this._protocolType == value)
                {
                    return;
                }
                if (this._protocol != null)
                {
                    this._protocol.Abort();
                    this._protocol = null;
                }
                this._protocolType = value;
            }
        }

        /// <summary>
        /// True only when a client exists or can be built, which needs a non-empty Url and a
        /// handled protocol type. Reading it may create the client.
        /// </summary>
        public override bool IsValid
        {
            get { return this.WebClientProtocol != null; }
        }

        [DefaultValueAttribute(null)]
        public ESRI.ArcGIS.Mobile.CatalogServices.TokenCredential TokenCredential
        {
            get { return _tokenCredential; }
            set { _tokenCredential = value; }
        }

        /// <summary>
        /// Builds the client on first access and caches it. An unhandled protocol type returns null
        /// without caching. The timeout of 10 * 60 * 1000 is 600,000 ms, or ten minutes.
        /// </summary>
        public WebClientProtocol WebClientProtocol
        {
            get
            {
                if (this._protocol == null && !string.IsNullOrEmpty(this._url))
                {
                    switch (this._protocolType)
                    {
                        case WebClientProtocolType.SoapWebService:
                            this._protocol = new SoapWebService(this._url);
                            break;
                        case WebClientProtocolType.BinaryWebService:
                            this._protocol = new BinaryWebService(this._url);
                            break;
                        default:
                            return null;
                    }
                    HttpWebClientProtocol protocol = this._protocol as HttpWebClientProtocol;
                    protocol.Timeout = 10 * 60 * 1000;
                    protocol.UserAgent = "ArcGIS Mobile Client";
                }
                return (WebClientProtocol)this._protocol;
            }
        }

        public string Url
        {
            get { return this._url; }
            // A repeated value keeps the current client. Any change aborts and drops it, and null
            // or empty is stored as "".
            set
            {
                if (this._url == value)
                {
                    return;
                }
                if (this.WebClientProtocol != null)
                {
                    this._protocol.Abort();
                    this._protocol = null;
                }
                if (string.IsNullOrEmpty(value))
                {
                    this._url = "";
                    return;
                }
                this._url = value;
            }
        }

        /// <summary>
        /// Clearing the token under the lock forces GenerateToken to fetch a new one. The nested
        /// lock on the same object is allowed because monitor locks are reentrant.
        /// </summary>
        private void RefreshToken()
        {
            lock (_tokenLock)
            {
                _token = string.Empty;
                GenerateToken();
            }
        }

        /// <summary>
        /// Does nothing without a credential or when a token is cached. The first call asks the
        /// catalog service whether tokens are required and caches the answer in _tokenUrl, so that
        /// question is asked once per instance. A 403 Forbidden reply from the token service
        /// becomes a TokenCredentialException with code 403.
        /// </summary>
        private void GenerateToken()
        {
            if (_tokenCredential == null)
            {
                return;
            }
            lock (_tokenLock)
            {
                if (! string.IsNullOrEmpty(_token))
                {
                    return;
                }
                if (_tokenUrl == null)
                {
                    catalogService.CatalogService catalog = new catalogService.CatalogService(_url);
                    catalog.Credentials = WebClientProtocol.Credentials;

                    if (!catalog.RequiresTokens())
                    {
                        _tokenUrl = string.Empty;
                    }
                    else
                    {
                        _tokenUrl = catalog.GetTokenServiceURL();
                    }
                }
                if (string.IsNullOrEmpty(_tokenUrl))
                {
                    return;
                }
                try
                {
                    _token = catalogService.TokenGenerator.GenerateToken(_tokenUrl, _tokenCredential);
                }
                catch (WebException exception)
                {
                    if (exception.Response is HttpWebResponse && ((HttpWebResponse)exception.Response).StatusCode == HttpStatusCode.Forbidden)
                    {
                        throw new TokenCredentialException(exception.Message, 403);
                    }
                }
                // The token is applied to the stored base _url, not the client's current URL. Each
                // refresh therefore replaces the previous token instead of adding another.
                WebClientProtocol.Url = catalogService.TokenGenerator.ApplyToken(_url, _token);
            }
        }

        /// <summary>
        /// Loops until a send succeeds or an error is rethrown. One counter is shared by transport
        /// retries and token refreshes.
        /// </summary>
        protected override byte[] ExecuteRequest(Stream requestStream)
        {
            if (!this.IsValid)
            {
                throw new InvalidOperationException(Res.InvalidOperationException_InvalidServerProtocolState);
            }

            GenerateToken();

            // Allows two retries, three attempts in all. For example, three ConnectFailure errors
            // take count from 0 to 1 to 2, and the third error is thrown.
            int count = 0;

            for (;;) 
            {
                try
                {
                    byte[] responseData = this._protocol.ExecuteRequest(requestStream);
                    return responseData;
                }
                catch (WebException exception)
                {
                    string msg = exception.Message;
                    HttpWebResponse response = exception.Response as HttpWebResponse;
                    if (response != null)
                    {
                        msg = string.Format("{0}:{1}", msg, response.StatusDescription);
                    }
                    switch (exception.Status)
                    {
                        case WebExceptionStatus.ConnectFailure:
                        case WebExceptionStatus.ReceiveFailure:
                        case WebExceptionStatus.SendFailure:
                        case WebExceptionStatus.ConnectionClosed:
                        case WebExceptionStatus.KeepAliveFailure:
                            // Retry at most twice.
                            if (count >= 2)
                            {
                                throw exception;
                            }
                            count++;
                            // Try again.
                            break;
                        case WebExceptionStatus.ProtocolError:
                            // We check to see if we need to regenerate the token;
                            // if so we do and resend the request.
                            HttpWebResponse httpResponse = exception.Response as HttpWebResponse;
                            if (httpResponse == null)
                            {
                                throw exception;
                            }
                            int statusCode = (int)httpResponse.StatusCode;
                            // Only 498 and 499 lead to a token refresh; any other protocol error
                            // is rethrown at once.
                            if (statusCode != 498 && statusCode != 499)
                            {
                                throw exception;
                            }
                            // After two refreshes the next 498 or 499 becomes a
                            // TokenCredentialException carrying the status code and the original
                            // exception.
                            if (count >= 2)
                            {
                                throw new TokenCredentialException(exception.Message, statusCode, exception);
                            }
                            count++;
                            this.RefreshToken();
                            break;
                        default:
                            throw exception;
                    }
                }
            }
        }

        /// <summary>
        /// Aborts only when a client exists or can be built.
        /// </summary>
        protected internal override void Abort()
        {
            if (this.IsValid)
            {
                this._protocol.Abort();
            }
        }

        /// <summary>
        /// The client is disposed and cleared on explicit disposal. base.Dispose in finally then
        /// runs the base class's Abort.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (!disposing)
                {
                    return;
                }
                if (this._protocol != null)
                {
                    this._protocol.Dispose();
                }
                this._protocol = null;
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        /// <summary>
        /// Holds the request stream, an attempt count starting at 1 and the response for an
        /// asynchronous request.
        /// </summary>
        private class LocalAsyncResult : ExceptionAsyncResult
        {
            private int m_numberAttempts;
            private Stream m_requestStream;
            private RequestResponse m_responseData;

            public LocalAsyncResult(Stream requestStream, object userState, AsyncCallback callBack)
                : base(userState, callBack)
            {
                this.m_numberAttempts = 1;
                this.m_requestStream = requestStream;
            }

            public int NumberAttempts
            {
                get { return this.m_numberAttempts; }
                set { this.m_numberAttempts = value; }
            }

            public Stream RequestStream
            {
                get { return this.m_requestStream; }
            }

            public RequestResponse ResponseData
            {
                get { return this.m_responseData; }
                set { this.m_responseData = value; }
            }
        }
    }
}
