/*
 * Represents a request, hidden from the editor and marked obsolete, that asks the server how many
 * features of one layer match a query filter. ExecuteAsync checks for cancellation, reports
 * progress, calls the server connection and stores the count. Every path ends in
 * OnRequestCompleted, with or without an exception. FeatureCount stays -1 until a count has been
 * stored.
 */
using System;
using System.Xml.Serialization;
using ESRI.ArcGIS.Mobile.Exceptions;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
    [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), Obsolete]
    public sealed class GetFeatureCountRequest: SingleLayerRequest
    {
        private QueryFilter m_filter;
        /// <summary>
        /// -1 means no count yet, for example before execution, after cancellation or failure, or
        /// after Resubmit.
        /// </summary>
        private int m_result = -1;

        internal GetFeatureCountRequest(FeatureLayer featureLayer, QueryFilter filter, object userState)
            : base(featureLayer, userState)
        {
            m_filter = filter;
        }

        public QueryFilter QueryFilter
        {
            get
            {
                return m_filter;
            }
        }

        /// <summary>
        /// The old count is cleared before resubmitting, so FeatureCount reads -1 until the new run
        /// finishes.
        /// </summary>
        public override void Resubmit()
        {
            m_result = -1;
            base.Resubmit();
        }

        public FeatureLayer Layer
        {
            get
            {
                return base.Layer as FeatureLayer;
            }
        }

        public int FeatureCount
        {
            get
            {
                return m_result;
            }
        }        

        /// <summary>
        /// Cancellation is checked both before and after the progress report, so a cancel that
        /// arrives during the progress callback still skips the server call.
        /// </summary>
        internal override void ExecuteAsync()
        {
            Statistics.StartTimer();

            if (Canceled)
            {
                OnRequestCompleted();
                return;
            }

            OnRequestProgressChanged(RequestProgressStep.StartProcessing, null);

            try
            {
                if (Canceled)
                {
                    OnRequestCompleted();
                    return;
                }

                m_result = ServerConnection.GetFeatureCount(Layer, QueryFilter, VersionName);

                OnRequestCompleted();
            }
            catch (Exception ex)
            {
                OnRequestCompleted(ex);
            }
        }

        /// <summary>
        /// Cancelling aborts the server connection, which typically makes a running GetFeatureCount
        /// throw into the catch block above.
        /// </summary>
        internal override void OnCancel()
        {
            ServerConnection.Abort();
        }

        public override string ToString()
        {
            return string.Format("GetFeatureCountRequest {0}", Layer.Name);
        }
    }
}
