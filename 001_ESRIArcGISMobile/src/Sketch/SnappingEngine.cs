using System;
using System.Collections.Generic;
using System.ComponentModel;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.Sketch
{
    /// <summary>
    /// Represents the snapping engine. The snapping engine needs a collection of SnappingAgents which
    /// are graphic layers from the map document which to snap.
    /// </summary>
    public class SnappingEngine
    {
        /// <summary>
        /// Measured in pixels, because the constructor sets Pixel as the units.
        /// </summary>
        private const double DefaultTolerance = 10.0;

        private IList<SnappingAgent> m_snappingAgents;
        private bool m_active;
        private double m_tolerance;
        private SnapToleranceUnits m_snapToleranceUnits;

        /// <summary>
        /// ctor
        /// </summary>
        public SnappingEngine()
        {
            // These defaults match the DefaultValue attributes and ShouldSerializeToleranceUnits,
            // so the designer writes out only values that differ from them.
            SnappingAgents = new List<SnappingAgent>();
            Tolerance = DefaultTolerance;
            ToleranceUnits = SnapToleranceUnits.Pixel;
            Active = true;
        }

        /// <summary>
        /// Gets a value indiccating a collection of all SnappingAgents. 
        /// A SnappingAgent is created for each IGraphicLayer in the map document and added to this collection.
        /// A map notification update will update the collection due to addition or removal of IGraphicsLayer.
        /// </summary>
        /// <value>an array of SnappingAgent. (can be empty)</value>
        public IList<SnappingAgent> SnappingAgents
        {
            get { return m_snappingAgents; }
            private set { m_snappingAgents = value; }
        }

        /// <summary>
        /// Gets or sets a value indicating if the SnappingEngine is active.
        /// </summary>
        /// <value>
        /// <c>true</c> if the SnappingEngine is active; else, <c>false</c>.
        /// </value>
        [DefaultValue(true)]
        public bool Active
        {
            get { return m_active; }
            set { m_active = value; }
        }

        /// <summary>
        /// Gets or sets the tolerance.
        /// </summary>
        /// <value>The tolerance.</value>
        [DefaultValue(DefaultTolerance)]
        public double Tolerance
        {
            get { return m_tolerance; }
            set { m_tolerance = value; }
        }

        /// <summary>
        /// Gets or sets the snap tolerance units.
        /// </summary>
        /// <value>The snap tolerance units.</value>
        public SnapToleranceUnits ToleranceUnits
        {
            get { return m_snapToleranceUnits; }
            set { m_snapToleranceUnits = value; }
        }

        private void ResetToleranceUnits()
        {
            ToleranceUnits = SnapToleranceUnits.Pixel;
        }

        private bool ShouldSerializeToleranceUnits()
        {
            return !(ToleranceUnits == SnapToleranceUnits.Pixel);
        }

        /// <summary>
        /// Snaps the cordinate.
        /// 
        /// </summary>
        /// <param name="coordinateToSnap">The coordinate to snap.</param>
        /// <param name="result">The results of the snap operation.</param>
        /// <returns>true if a snap occured; else, false.</returns>
        [Obsolete("Use SnappingResult Snap(Coordinate coordinateToSnap)")]
        public bool Snap(ESRI.ArcGIS.Mobile.Geometries.Coordinate coordinateToSnap, SnappingResult result)
        {
            // The result is reset before any early return, so a failed snap leaves it cleared.
            if (null != result)
            {
                result.Reset();
            }

            if (SnappingAgents.Count == 0 || false == Active)
            {
                return false;
            }

            SnappingResult r = Snap(coordinateToSnap);
            if (null == r)
            {
                return false;
            }

            if (null != result)
            {
                // The snap is copied into the caller's object, not returned by reference.
                result.Clone(r);
            }

            return true;
        }

        /// <summary>
        /// Snaps the cordinate.
        /// </summary>
        /// <param name="coordinateToSnap">The coordinate to snap.</param>
        /// <returns>SnappingResult if a snap occured; else, null.</returns>
        public SnappingResult Snap(Coordinate coordinateToSnap)
        {
            return Snap(coordinateToSnap, true);
        }

        /// <summary>
        /// Snaps the specified coordinate to snap.
        /// </summary>
        /// <param name="coordinateToSnap">The coordinate to snap.</param>
        /// <param name="singleHit">If set to <c>true</c> snapping will only happen for first hit only.</param>
        /// <returns></returns>
        public SnappingResult Snap(Coordinate coordinateToSnap, bool singleHit)
        {
            // An inactive engine, or one with no agents, never snaps.
            if (SnappingAgents.Count == 0 || false == Active)
            {
                return null;
            }

            // Agents are asked in list order, null entries are skipped, and the first non-null
            // result wins. Tolerance and units are read on each call, so changes apply to the next
            // snap.
            foreach (SnappingAgent agent in SnappingAgents)
            {
                if (null != agent)
                {
                    SnappingResult r = agent.Snap(coordinateToSnap, singleHit, Tolerance, ToleranceUnits);
                    if (null != r)
                    {
                        return r;
                    }
                }
            }

            return null;
        }
    }
}
