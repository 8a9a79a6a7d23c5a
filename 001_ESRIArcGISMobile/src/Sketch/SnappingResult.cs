namespace ESRI.ArcGIS.Mobile.Sketch
{
    using System;
    using System.Collections.Generic;
    using ESRI.ArcGIS.Mobile.Geometries;

    /// <summary>
    /// Contains the result of snapping.
    /// </summary>
    public class SnappingResult
    {
        #region Fields

        private SnappingAgent _snappingAgent;
        private Coordinate _snappedCoordinate;
        private IList<FeatureSnappingResult> _snappingResults;

        #endregion

        /// <summary>
        /// Initializes a new instance of the <see cref="SnappingResult"/> class.
        /// </summary>
        /// <param name="agent"></param>
        public SnappingResult(SnappingAgent agent)
        {
            SnappingAgent = agent;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SnappingResult"/> class.
        /// </summary>
        public SnappingResult() : this(null)
        {
        }

        internal void Reset()
        {
        }

        /// <summary>
        /// Copies another result into this one. The coordinate and agent are assigned as they are.
        /// The list is copied into a new List, so later changes to either list do not affect the
        /// other.
        /// </summary>
        internal void Clone(SnappingResult other)
        {
            SnappedCoordinate = other.SnappedCoordinate;
            SnappingAgent = other.SnappingAgent;
            // other.FeatureSnappingResults must not be null, because the List constructor throws
            // ArgumentNullException on null.
            FeatureSnappingResults = new List<FeatureSnappingResult>(other.FeatureSnappingResults);
        }

        #region Properties

        /// <summary>
        /// The type of snapping.
        /// </summary>
        [Obsolete("Use the FeatureSnappingResults")]
        public SnappingType SnappingType
        {
            get
            {
                // Reports only the first feature result's type, and None when the list is null or
                // empty.
                if (FeatureSnappingResults == null || FeatureSnappingResults.Count == 0)
                    return SnappingType.None;
                else
                    return FeatureSnappingResults[0].SnappingType;
            }
        }


        /// <summary>
        /// The snapping agent.
        /// </summary>
        public SnappingAgent SnappingAgent
        {
            get { return _snappingAgent; }
            internal set { _snappingAgent = value; }
        }

        /// <summary>
        /// The coordinate of snapping.
        /// </summary>
        public Coordinate SnappedCoordinate
        {
            get { return _snappedCoordinate; }
            internal set { _snappedCoordinate = value; }
        }

        /// <summary>
        /// The snapping agents.
        /// </summary>
        public IList<FeatureSnappingResult> FeatureSnappingResults
        {
            get { return _snappingResults; }
            internal set { _snappingResults = value; }
        }

        #endregion
    }
}
