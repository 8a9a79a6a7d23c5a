using System;

namespace ESRI.ArcGIS.Mobile.MobileServices.Transactions
{
    /// <summary>
    /// Base of the transactions that write data received from the server into a cache layer.
    /// </summary>
    internal abstract class ServerDataTransaction : Transaction
    {
        protected RequestResponse RequestResponse;
        protected bool ForceRefreshData;

        internal ServerDataTransaction(MobileCacheLayer layer, RequestResponse response, bool forceRefreshData)
            : base(layer)
        {
            RequestResponse = response;
            ForceRefreshData = forceRefreshData;
        }

        protected override void Complete(object dataChangedObject)
        {
            // Drops the response data once the transaction is complete so that the buffer can be
            // freed.
            RequestResponse = null;
            base.Complete(dataChangedObject);
        }
    }
}
