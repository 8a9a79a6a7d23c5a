using System;
using ESRI.ArcGIS.Mobile.DataProducts.RasterData;
using System.Net;
using System.Drawing;
using ESRI.ArcGIS.Mobile.Exceptions;

namespace ESRI.ArcGIS.Mobile.CatalogServices
{
    /// <summary>
    /// Information about the service item
    /// </summary>
    public class ServiceItemInfo : ServiceInfo
    {
        /// <summary>
        /// Path to temporary jpg
        /// </summary>
        internal string ThumbnailPath { get; set; }

        /// <summary>
        /// Creates a new instance of ServiceItemInfo
        /// </summary>
        /// <param name="name">Name of service</param>
        /// <param name="url">Uri to REST endpoint</param>
        public ServiceItemInfo(string name, string url)
        {
            Name = name;
            Url = url;
        }

        /// <summary>
        /// Created internally
        /// </summary>
        internal ServiceItemInfo()
        {
        }

        /// <summary>
        /// Service guid
        /// </summary>
        public string Guid { get; set; }

        /// <summary>
        /// Service description
        /// </summary>
        public string Description { get; set; }

        /// <summary>
        /// Service summary
        /// </summary>
        public string Summary { get; set; }

        /// <summary>
        /// Service title
        /// </summary>
        public string Title { get; set; }

        /// <summary>
        /// Type of service
        /// </summary>
        public string Type { get; set; }

        /// <summary>
        /// Coordinate system
        /// </summary>
        public SpatialReferenceCode SpatialReference { get; set; }

        /// <summary>
        /// True if the service is single fused cache map; false otherwise
        /// </summary>
        public bool IsSingleFusedCacheMap { get; set; }

        /// <summary>
        /// Optional. A user-defined token generated from a previously defined username and password. Generated 
        /// tokens, by their nature, expire and require regeneration. Expiration is generally two hours. 
        /// Microsoft Windows-integrated security is not a requirement when using this method.
        /// </summary>
        public TokenCredential TokenCredential 
        {        
            get
            {
                return _tokenCredential;
            }
            set
            {
                _tokenCredential = value;
                // Changing the credential clears the cached token so a token from the old
                // credential is not sent.
                _token = null;
            }

        }

        /// <summary>
        /// The credentials to send with a service request. These credentials are
        /// only applied to service requests. Fetching the service item thumbnail,
        /// as well as requesting a token to use for service requests, uses
        /// the default credentials. To set the default credentials,
        /// assign the System.Net.CredentialCache.DefaultCredentials
        /// property to this instance before accessing the thumbnail or requesting a token
        /// using the TokenCredential property.
        /// </summary>
        public ICredentials Credentials { get; set; }
        private TokenCredential _tokenCredential;

        /// <summary>
        /// Write-only; the token is supplied internally and only appended to thumbnail requests.
        /// </summary>
        internal string Token
        {
            set
            {
                _token = value;
            }
        }
        private string _token;

        /// <summary>
        /// Gets the thumbnail image for the service
        /// </summary>
        /// <returns>A Bitmap for thumbnail image</returns>
        public Bitmap GetThumbnail()
        {
            // The inputs are checked before the cache, so a missing Url or ThumbnailPath throws
            // even after a thumbnail was loaded.
            if (String.IsNullOrEmpty(Url) || String.IsNullOrEmpty(ThumbnailPath) )
            {
                throw new InvalidOperationException("Url and ThumbnailPath required");
            }

            // After the first successful download, the same Bitmap instance is returned without
            // any further request.
            if(_thumbnail != null)
            {
                return _thumbnail;
            }

            // A trailing slash on Url is trimmed to avoid "//"; ThumbnailPath "t/a.png" gives Url
            // + "/info/t/a.png?f=image".
            var url = string.Format("{0}/info/{1}?f=image", Url.TrimEnd('/'), ThumbnailPath);
            if (!string.IsNullOrEmpty(_token))
            {
                url += string.Format("&token={0}", _token);
            }

            int bad = 0;
            while (true)
            {
                try
                {
                    HttpWebRequest req = (HttpWebRequest)WebRequest.Create(url);
                    // The timeout is 60 seconds.
                    req.Timeout = 60000;
                    req.Credentials = this.Credentials;
                    req.UserAgent = "ArcGIS Mobile";

                    WebResponse rsp = req.GetResponse();
                    if (rsp == null)
                    {
                        throw new InvalidOperationException();
                    }
                    using (var respStream = rsp.GetResponseStream())
                    {
                        _thumbnail = new Bitmap(respStream);
                    }
                }
                catch (WebException webEx)
                {
                    // Only HTTP errors that carry a response are examined; timeouts,
                    // name-resolution and connection errors propagate unchanged.
                    if (webEx.Status != WebExceptionStatus.ProtocolError)
                    {
                        throw;
                    }
                    HttpWebResponse webResp = webEx.Response as HttpWebResponse;
                    if (webResp == null)
                    {
                        throw;
                    }
                    int status = (int)webResp.StatusCode;
                    // 498 and 499 are treated as token errors; 403 counts only while a token is
                    // held.
                    if (status == 498 ||
                        status == 499 ||
                        ((_token != null) && (status == (int)HttpStatusCode.Forbidden)))
                    {
                        bad++;
                        // There are at most three attempts: two token failures retry, and the
                        // third raises TokenCredentialException with the HTTP status.
                        if (bad <= 2)
                        {
                            _token = null;
                            continue;
                        }
                        else
                        {
                            throw new TokenCredentialException(webEx.Message, status, webEx.InnerException);  
                        }
                    }
                    throw;
                }
                // Leave the retry loop after a successful download.
                break;
            }
            return _thumbnail;
        }

        /// <summary>
        /// Called when the item info is disposed
        /// </summary>
        ~ServiceItemInfo()
        {
            // The Bitmap handed out by GetThumbnail is shared with its callers, so it is only
            // dropped here, not disposed; its own finalizer releases it once nobody holds it.
            _thumbnail = null;
        }

        private Bitmap _thumbnail;
    }
}
