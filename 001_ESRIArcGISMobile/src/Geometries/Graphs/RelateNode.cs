/*
 * A topology graph node that feeds a GeometricRelationship: its label's locations on inputs 0 and
 * 1 give a point-dimension entry, and edge-based updates are handed to the surrounding edge-end
 * star.
 */
namespace ESRI.ArcGIS.Mobile.Geometries.Graphs
{
    /// <summary> Represents a node in the topological graph. </summary>
    internal class RelateNode : Node
    {
        public RelateNode(Coordinate coord, EdgeEndStar edges)
            : base(coord, edges) 
        {
        }

        protected override void ComputeRelationship(GeometricRelationship geometricRelationship)
        {
            geometricRelationship.SetAtLeastIfValid(m_label.GetLocation(0),
                                                    m_label.GetLocation(1),
                                                    GeometryDimension.Point);
        }

        /// <summary>
        /// The cast requires the star given to the constructor to be an EdgeEndBundleStar.
        /// </summary>
        public void UpdateRelationshipFromEdges(GeometricRelationship geometricRelationship)
        {
            ((EdgeEndBundleStar)m_edgeEnds).UpdateRelationship(geometricRelationship);
        }
    }
}
