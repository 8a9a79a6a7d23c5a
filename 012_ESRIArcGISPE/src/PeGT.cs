/*
 * Bundles one candidate geographic transformation with its extents and ranking values, which
 * PeGTlistExtended fills in and then pairs into list entries.
 */
namespace ESRI.ArcGIS.PE
{

    /*
     * a geographic transformation candidate together with its extents
     * and selection criteria.
     */
    internal class PeGT
    {
        internal PeGeogtran m_gt;
        /// <summary>
        /// addGTtoList fills this with two extents, which take the results of gcs_extent_intersect.
        /// </summary>
        internal PeGCSExtent[] m_extents;
        internal PeGCSExtent m_gt_extent;
        internal bool m_has_metadata;
        /// <summary>
        /// addGTtoList sets this to 1 when no user extent is given.
        /// </summary>
        internal int m_intersect_mode;
        internal int m_code;
        internal double m_accuracy;
        internal int m_cs1code;
        internal int m_cs2code;

        internal PeGT()
        {
            m_gt = null;
            m_extents = null;
            m_gt_extent = null;
            m_has_metadata = false;
            m_intersect_mode = 0;
            m_code = 0;
            m_accuracy = 0.0;
            m_cs1code = 0;
            m_cs2code = 0;
        }
    }
}
