/*
 * Contract for checking that a server can be reached and for posting bytes to a URI with a timeout
 * and content type, returning a string.
 */
using System;

namespace SELVEREN.Common.Web
{
    public interface IHttpServer
    {
        bool IsAvailable(Uri serverUri);
        string PostData(Uri postUri, byte[] data, int timeout, string contentType);
    }
}
