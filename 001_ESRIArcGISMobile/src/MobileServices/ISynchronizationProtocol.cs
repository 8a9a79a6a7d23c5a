/*
 * Disposable request channel that sends a request stream, returns the response bytes and can be
 * aborted.
 */
using System;
using System.IO;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
    internal interface ISynchronizationProtocol : IDisposable
    {
        byte[] ExecuteRequest(Stream requestStream);

        void Abort();
    }
}
