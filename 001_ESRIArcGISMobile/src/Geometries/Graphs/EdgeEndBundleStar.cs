using System.Collections.Generic;

namespace ESRI.ArcGIS.Mobile.Geometries.Graphs
{
    /// <summary>
    /// Represents a corner objects coming together.
    /// The Coordinate from all corner objects are stored in a bundle keyed by the EdgeEndBundle
    /// of the coordinates.
    /// </summary>
    internal class EdgeEndBundleStar : EdgeEndStar
    {
        #region EdgeEndStar Members

        /// <summary>
        /// Implements an method used to insert an <see cref="EdgeEnd"/> in this star.
        /// </summary>
        /// <param name="edgeEnd">The new <see cref="EdgeEnd"/> to insert</param>
        /// <remarks>
        /// The edgeEnd is inserted by key into the base dictionary.
        /// If the edgeEnd already exists in the dictionary its location is inserted into the
        /// <see cref="EdgeEndBundle"/> object.
        /// </remarks>
        public override void Insert(EdgeEnd edgeEnd)
        {
            // EdgeEnds that are equal as dictionary keys share one bundle. The first one creates
            // the bundle and later ones are added to it. The cast relies on every stored value
            // being an EdgeEndBundle, as this method always stores.
            if (m_edgeDictionary.ContainsKey(edgeEnd))
            {
                EdgeEndBundle edgeEndBundle = m_edgeDictionary[edgeEnd] as EdgeEndBundle;
                edgeEndBundle.Insert(edgeEnd);
            }
            else
                InsertEdgeEnd(edgeEnd, new EdgeEndBundle(edgeEnd));
        }

        /// <summary>
        /// Updates the <see cref="TopologyLocation"/>s of all <see cref="EdgeEndBundle"/>s registered in this star.
        /// </summary>
        /// <param name="geometricRelationship">The <see cref="GeometricRelationship"/> that determines the new <see cref="TopologyLocation"/></param>
        public void UpdateRelationship(GeometricRelationship geometricRelationship)
        {
            IList<EdgeEnd> edgeEnds = this.EdgeEnds;
            // The foreach casts each entry to EdgeEndBundle and throws InvalidCastException for
            // any entry that is not one.
            foreach (EdgeEndBundle endBundle in edgeEnds)
                endBundle.UpdateRelationship(geometricRelationship);
        }

        #endregion
    }
}
