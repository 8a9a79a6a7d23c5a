/*
 * Rolls back a feature layer's pending edits in native code, for the given feature ids or, when
 * none are given, with a count of zero. It then reports the ids returned by the native call as
 * rolled back.
 */
using System;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.CoreApi;

namespace ESRI.ArcGIS.Mobile.MobileServices.Transactions
{
    internal class CancelEditsTransaction : FeatureTransaction
    {
        private int[] m_fids;

        internal CancelEditsTransaction(FeatureLayer layer)
            : base(layer)
        {
            m_fids = null;
        }

		internal CancelEditsTransaction(FeatureLayer layer, int[] fids)
            : base(layer)
        {
            m_fids = fids;
        }

        #region ITransaction Members

        protected override object ExecuteOnWritingThread()
        {
            // Without a native handle nothing runs and no event is raised.
            if (FeatureLayer.NativeHandle == IntPtr.Zero)
                return null;
            int count = m_fids == null ? 0 : m_fids.Length;

            Envelope extent = new Envelope();

            int[] fids = null;

            // The native id list is disposed once its ids are copied out.
            using (FidListHandle listHandle =
                    NativeMethods.FeatureLayer_CancelFeatureUpdates(
                            FeatureLayer.NativeHandle,
                            extent,
                            m_fids,
                            count))
            {
                fids = NativeMethods.FIDList_GetFids(listHandle);
            }

            OnFeaturesChanged(FeaturesChangedType.FeaturesRolledBack, fids);
            // Returns the extent filled by the native call.
            return extent;
        }

        #endregion
    }
}
