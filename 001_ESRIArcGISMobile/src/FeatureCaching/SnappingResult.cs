using System.Collections.Generic;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
    ///<summary>
    ///Represents snapping results obtained by snapping some geometry using one snapping agent. 
    ///</summary>
    public class SnappingResult
    {
        #region Constructors
        public SnappingResult(SnappingAgent agent)
        {
            SnappingAgent = agent;
        }

        public SnappingResult()
            : this(null)
        {
        }

        #endregion

        /// <summary>
        /// Copies the field values into this instance; the coordinate and agent references are
        /// shared, while the feature results list is a new copy. A null list in the other result
        /// leaves this one's list unchanged.
        /// </summary>
        internal void Clone(SnappingResult other)
        {
            SnappedCoordinate = other.SnappedCoordinate;
            SnappingAgent = other.SnappingAgent;
            if (other.FeatureSnappingResults != null)
            {
                FeatureSnappingResults = new List<FeatureSnappingResult>(other.FeatureSnappingResults);
            }
        }

        ///<summary>
        /// Gets snapping agent used for performing snapping
        ///</summary>
        public SnappingAgent SnappingAgent { get; internal set; }

        ///<summary>
        /// Gets snapping coordinate. 
        ///</summary>
        public Coordinate SnappedCoordinate { get; internal set; }

        ///<summary>
        /// Gets collection of <see cref="FeatureSnappingResult"/>
        ///</summary>
        public IList<FeatureSnappingResult> FeatureSnappingResults { get; internal set; }
    }
}
