using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;
using System.Text;
using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.JsonSerializer;

namespace ESRI.ArcGIS.Mobile.CatalogServices
{
    /// <summary>
    /// Abstract, so a derived type supplies the token logic.
    /// </summary>
    /// <remarks>
    /// The static members ask a server's token service for a token and add a token to a service
    /// URL; the catalog, tile and replica classes call them for secured services.
    /// </remarks>
    public abstract class TokenGenerator
    {
        public TokenGenerator() { }

        /// <summary>
        /// Asks the token service for a token for the credential. The service answers either with
        /// the token as plain text or with JSON holding a "token" member.
        /// </summary>
        /// <exception cref="WebException">The service refused the request or could not be reached.</exception>
        public static string GenerateToken(string tokenServiceUrl, TokenCredential credential)
        {
            if (string.IsNullOrEmpty(tokenServiceUrl))
            {
                throw new ArgumentNullException("tokenServiceUrl");
            }
            if (credential == null)
            {
                throw new ArgumentNullException("credential");
            }

            string query = string.Format(CultureInfo.InvariantCulture, "request=getToken&username={0}&password={1}&f=json",
                Uri.EscapeDataString(credential.UserName ?? string.Empty), Uri.EscapeDataString(credential.Password ?? string.Empty));
            byte[] body = Encoding.UTF8.GetBytes(query);

            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(tokenServiceUrl);
            request.Method = "POST";
            request.ContentType = "application/x-www-form-urlencoded";
            request.ContentLength = body.Length;
            using (Stream stream = request.GetRequestStream())
            {
                stream.Write(body, 0, body.Length);
            }

            string answer;
            using (WebResponse response = request.GetResponse())
            using (StreamReader reader = new StreamReader(response.GetResponseStream()))
            {
                answer = reader.ReadToEnd().Trim();
            }

            if (answer.StartsWith("{", StringComparison.Ordinal))
            {
                Dictionary<string, object> json = new JavaScriptSerializer().Deserialize<Dictionary<string, object>>(answer);
                object token;
                if (json != null && json.TryGetValue("token", out token) && token != null)
                {
                    return token.ToString();
                }
                throw new WebException(answer, WebExceptionStatus.ProtocolError);
            }
            return answer;
        }

        /// <summary>
        /// The URL with the token added to its query; an empty token leaves it as it is.
        /// </summary>
        public static string ApplyToken(string url, string token)
        {
            if (string.IsNullOrEmpty(url) || string.IsNullOrEmpty(token))
            {
                return url;
            }
            return url + (url.IndexOf('?') >= 0 ? "&" : "?") + "token=" + Uri.EscapeDataString(token);
        }
    }
}
