/*
 * Small HTTP helpers: a reachability probe that sends a HEAD request with a three-second timeout
 * and reports success only for statuses below 400, and a POST helper that sends a byte body and
 * returns the response text. The probe turns every failure into false, while the POST helper lets
 * request and network exceptions reach the caller.
 */
using System;
using System.Net;
using System.IO;

namespace SELVEREN.Common.Web
{
    public class HttpServer : IHttpServer
    {
        public bool IsAvailable(Uri serverUri)
        {
            try
            {
                var webRequest = WebRequest.Create(serverUri) as HttpWebRequest;
                if(webRequest != null)
                {
                    // The timeout is in milliseconds, and HEAD asks for headers only, so no body
                    // is downloaded.
                    webRequest.Timeout = 3000;
                    webRequest.Method = "HEAD";

                    using(var webResponse = webRequest.GetResponse() as HttpWebResponse)
                    {
                        if(webResponse != null)
                        {
                            // status codes >= 500 are considered errors on the response side
                            int statusCode = (int)webResponse.StatusCode;
                            // Informational, success and redirect codes count as reachable; codes
                            // from 400 up, such as 404, also end as false.
                            if(statusCode >= 100 && statusCode < 400)
                            {
                                return true;
                            }
                            if(statusCode >= 500 && statusCode <= 510)
                            {
                                return false;
                            }
                        }
                    }
                }
            }
            catch
            {
                // request failed which either means the server doesn't exist, is down, or 
                // we're in a offline area
                return false;
            }

            // Reached when the request isn't HTTP, no HTTP response came back, or the status is
            // outside both checked ranges.
            return false;
        }

        public string PostData(Uri postUri, byte[] data, int timeout, string contentType)
        {
            var request = WebRequest.Create(postUri);

            request.Method = "POST";
            request.ContentType = contentType;
            // ContentLength is taken from the array so it matches exactly the bytes written to the
            // request stream below.
            request.ContentLength = data.Length;
            request.Timeout = timeout;

            using (Stream writer = request.GetRequestStream())
            {
                if(writer == null)
                {
                    return string.Empty;
                }

                writer.Write(data, 0, data.Length);

                // A server's response is always optional
                using (var response = request.GetResponse())
                {
                    if (response == null)
                    {
                        return string.Empty;
                    }

                    using (var responseStream = response.GetResponseStream())
                    {
                        if (responseStream == null)
                        {
                            return string.Empty;
                        }

                        using (var reader = new StreamReader(responseStream))
                        {
                            // The whole response body is read as text, using the reader's default
                            // encoding detection.
                            return reader.ReadToEnd();
                        }
                    }
                }
            }
        }
    }
}
