/*
 * Removes the features of one feature layer that match a query filter, with the removal done on
 * the writing thread through native calls. The constructors build or adjust the filter.
 * ExecuteOnWritingThread copies the filter's fid list into an array, calls the native remove,
 * keeps the removed fids for RemovedFids and raises a FeaturesRemoved change.
 */
using System;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.CoreApi;

namespace ESRI.ArcGIS.Mobile.MobileServices.Transactions
{
    /// <summary>
    /// Transaction for removing features from a feature layer
    /// </summary>
    internal class RemoveFeaturesTransaction : Transaction
    {
        private QueryFilter m_filter;
        private int[] m_removedFids;

        /// <summary>
        /// Initializes a new instance of the <see cref="RemoveFeaturesTransaction"/> class.
        /// </summary>
        /// <param name="layer"></param>
        internal RemoveFeaturesTransaction(FeatureLayer layer, Envelope extent)
			: base(layer)
		{
            // Matches features lying within the extent.
            m_filter = new QueryFilter(extent, GeometricRelationshipType.Within);
		}

        internal RemoveFeaturesTransaction(FeatureLayer layer, Envelope extent, string expression)
            : base(layer)
        {
            m_filter = new QueryFilter(extent, GeometricRelationshipType.Within, expression, true);
        }

        internal RemoveFeaturesTransaction(FeatureLayer layer, QueryFilter filter)
            : base(layer)
        {
            m_filter = filter;

            Envelope filterEnv = m_filter.GetExtent();

            // A filter with only attribute or fid constraints and no usable extent gets the
            // layer's whole extent as its geometry, so the native call gets a spatial bound that
            // covers every feature.
            if (filterEnv == null || filterEnv.IsEmpty)
            {
                if (m_filter.HasAttributeConstraint || m_filter.HasFidFilter)
                {
                    m_filter.Geometry = layer.GetExtent();
                }
            }
        }

        /// <summary>
        /// Remove Feature On Writing Thread
        /// return the extent of the filter, or null if no features were removed
        /// </summary>
        /// <returns></returns>
        protected override object ExecuteOnWritingThread()
        {
            // With no native handle, nothing is removed and RemovedFids stays null.
            if(Layer.NativeHandle == IntPtr.Zero)
              return null;

            int[] fids = null;
            int numFids = 0;

            // Without a fid filter, fids stays null and numFids stays 0.
            if (m_filter.HasFidFilter)
            {
                fids = new int[m_filter.Fids.Count];
                for (int i = 0; i < m_filter.Fids.Count; i++)
                {
                    fids[i] = m_filter.Fids[i];
                }
                numFids = fids.Length;
            }
            // The handle is disposed after the fids are read out of it.
            using (FidListHandle h = NativeMethods.FeatureLayer_RemoveOriginalFeatures(
                Layer.NativeHandle, m_filter.GetExtent(),
                m_filter.WhereClause,
                fids, numFids, false))
            {
                m_removedFids = NativeMethods.FIDList_GetFids(h);
            }

            // No change event is raised when nothing was removed; otherwise the returned extent
            // tells the caller which area changed.
            if (m_removedFids == null || m_removedFids.Length == 0)
            {
                return null;
            }

            OnFeaturesChanged(FeaturesChangedType.FeaturesRemoved, m_removedFids);
            return m_filter.GetExtent();
        }

        /// <summary>
        /// Null before execution or when the layer had no native handle; otherwise it holds
        /// whatever the native list returned.
        /// </summary>
        public int[] RemovedFids
        {
            get { return m_removedFids; }
        }
    }
}
