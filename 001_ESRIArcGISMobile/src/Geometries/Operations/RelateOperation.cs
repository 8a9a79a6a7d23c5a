/*
 * Computes the geometric relationship between two geometries. If either geometry is empty, or
 * their extents do not intersect, it skips building the graph and fills in only what follows from
 * each geometry on its own. Otherwise Process runs a fixed pipeline over the two geometry graphs
 * held by the base class. It finds self nodes and cross intersections, merges intersection nodes
 * and graph nodes into m_relateNodes, and locates isolated nodes. It then adds proper intersection
 * facts, attaches edge ends to nodes and labels them, and locates edges that touch no node.
 * Finally it folds every isolated edge and relate node into the result. Each step reads labels set
 * by the steps before it, so the order of calls matters.
 */
using System.Collections.Generic;
using ESRI.ArcGIS.Mobile.Geometries.Graphs;
using ESRI.ArcGIS.Mobile.Geometries.Algorithms;

namespace ESRI.ArcGIS.Mobile.Geometries.Operations
{
    internal class RelateOperation : GeometryGraphOperation
    {
        private RelateOperation(IGeometry g0, IGeometry g1)
            : base(g0, g1)
        {
        }

        /// <summary>
        /// Empty input short-circuits: the result is built only from the two dimensions, and no
        /// graph is constructed.
        /// </summary>
        public static GeometricRelationship Relate(IGeometry g0, IGeometry g1)
        {
            if (g0.IsEmpty || g1.IsEmpty)
            {
                return new GeometricRelationship(g0.Dimension, g1.Dimension);
            }
            RelateOperation relOp = new RelateOperation(g0, g1);
            return relOp.Process();
        }

        /// <summary>
        /// Used when the extents are disjoint. Each non-empty geometry's interior and boundary are
        /// recorded against the other's exterior, with its dimension and boundary dimension as the
        /// values.
        /// </summary>
        private void ComputeDisjointGeometricRelationship(GeometricRelationship geometricRelationship)
        {
            IGeometry g0 = m_graphs[0].Geometry;
            if(!g0.IsEmpty)
            {
               geometricRelationship[TopologyLocation.Interior,TopologyLocation.Exterior] = g0.Dimension;
               geometricRelationship[TopologyLocation.Boundary,TopologyLocation.Exterior] = g0.BoundaryDimension;
            }
            IGeometry g1 = m_graphs[1].Geometry;
            if (!g1.IsEmpty)
            {
               geometricRelationship[TopologyLocation.Exterior,TopologyLocation.Interior] = g1.Dimension;
               geometricRelationship[TopologyLocation.Exterior,TopologyLocation.Boundary] = g1.BoundaryDimension;
            }
        }

        /// <summary>
        /// Holds one node per distinct coordinate collected from both graphs. Its factory decides
        /// the node type, which later steps cast to RelateNode.
        /// </summary>
        private NodeDictionary m_relateNodes = new NodeDictionary(new RelateNodeFactory());
        /// <summary>
        /// Filled by LabelIsolatedEdges and read by UpdateGeometricRelationship.
        /// </summary>
        private List<Edge> m_isolatedEdges = new List<Edge>();

        /// <summary>
        /// Despite their names, both locals hold each geometry's overall Dimension, which seeds the
        /// result.
        /// </summary>
        public GeometricRelationship Process()
        {
            GeometryDimension boundaryDimension0 = GetGeometry(0).Dimension;
            GeometryDimension boundaryDimension1 = GetGeometry(1).Dimension;
            GeometricRelationship geometricRelationship = new GeometricRelationship(boundaryDimension0, boundaryDimension1);

            // if the envelopes don't intersect we are done
            if (m_graphs[0].Geometry.GetExtent().Intersects(m_graphs[1].Geometry.GetExtent()) == false)
            {
                ComputeDisjointGeometricRelationship(geometricRelationship);
                return geometricRelationship;
            }            

            // find self nodes
            m_graphs[0].ComputeSelfNodes(false);
            m_graphs[1].ComputeSelfNodes(false);

            // find proper and/or colinear intersections between the edges of the two geometries
            // These nodes are inserted into the edges they are computed on to split them if necessary.
            SegmentIntersector intersector = m_graphs[0].ComputeEdgeIntersections(m_graphs[1]);

            // Build the node set for each graph
            // This step mainly computes nodes at intersections between boundaries
            // Also it labels the intersection nodes according to the surroundings of the intersections
            ComputeIntersectionNodes(0);
            ComputeIntersectionNodes(1);

            // Runs after ComputeIntersectionNodes, so a node already created at an intersection is
            // reused and receives the graph node's location for that geometry index.
            CopyNodesAndLabels(0);
            CopyNodesAndLabels(1);

            // at this point the intersection nodes are marked with no location - compute them now
            LabelIsolatedNodes();

            // at this point we have the complete topology graph with nodes => compute relationship
            // between interiors of the two geometries
            ComputeProperIntersectionGeometricRelationship(intersector, geometricRelationship);

            // Edge ends from both graphs must be in m_relateNodes before LabelNodeEdges computes
            // labels around each node.
            InsertEdgeEnds(EdgeEndBuilder.ComputeEdgeEnds(m_graphs[0].Edges));
            InsertEdgeEnds(EdgeEndBuilder.ComputeEdgeEnds(m_graphs[1].Edges));                            

            LabelNodeEdges();

            // Called once in each direction, so edges of geometry 0 are located against geometry 1
            // and edges of geometry 1 against geometry 0.
            LabelIsolatedEdges(0, 1);
            LabelIsolatedEdges(1, 0);

            // Runs last because it reads the finished labels of both the isolated edges and all
            // relate nodes.
            UpdateGeometricRelationship(geometricRelationship);
            return geometricRelationship;
        }

        /// <summary>
        /// Isolated edges contribute first, then each relate node contributes from its own label
        /// and then from its edge ends.
        /// </summary>
        private void UpdateGeometricRelationship(GeometricRelationship geometricRelationship)
        {
            foreach (Edge edge in m_isolatedEdges)
            {
                edge.UpdateRelationship(geometricRelationship);
            }
            foreach (RelateNode node in m_relateNodes.Values)
            {
                node.UpdateRelationship(geometricRelationship);
                node.UpdateRelationshipFromEdges(geometricRelationship);
            }
        }

        /// <summary>
        /// Every edge whose IsNotIsolated is false is labelled against the other geometry and kept
        /// for the final update.
        /// </summary>
        private void LabelIsolatedEdges(int geometryIndex, int targetGeometryIndex)
        {
            IList<Edge> edges = m_graphs[geometryIndex].Edges;
            foreach (Edge edge in edges)
            {
                if (edge.IsNotIsolated == false)
                {
                    LabelIsolatedEdge(edge, targetGeometryIndex);
                    m_isolatedEdges.Add(edge);
                }
            }
        }

        private void LabelIsolatedEdge(Edge edge, int targetGeometryIndex)
        {
            IGeometry targetGeometry = m_graphs[targetGeometryIndex].Geometry;
            // Only the edge's first coordinate is tested against a line or area target, and the
            // result is applied to all positions of the label for that geometry. A point target,
            // or any other dimension that is not above zero, makes the edge exterior without a
            // test.
            if ((int)targetGeometry.Dimension > 0)
            {
                TopologyLocation loc = CoordinateLocator.RelateToGeometry(edge.Coordinates[0], targetGeometry);
                edge.Label.SetAllLocations(targetGeometryIndex, loc);
            }
            else
            {
                edge.Label.SetAllLocations(targetGeometryIndex, TopologyLocation.Exterior);
            }
        }

        /// <summary>
        /// Adds or reuses a relate node at every intersection point recorded on this graph's edges,
        /// labelling it with the edge's location for this geometry.
        /// </summary>
        private void ComputeIntersectionNodes(int geometryIndex)
        {
            foreach (Edge edge in m_graphs[geometryIndex].Edges)
            {
                TopologyLocation edgeLocation = edge.Label.GetLocation(geometryIndex);
                foreach (EdgeIntersection ei in edge.EdgeIntersections)
                {
                    RelateNode n = (RelateNode)m_relateNodes.AddNode(ei.Coordinate);
                    // A boundary edge marks the node as boundary unconditionally. An interior
                    // label is set only when the node has no location yet for this geometry, so an
                    // earlier boundary label is never replaced by interior.
                    if (edgeLocation == TopologyLocation.Boundary)
                    { // the coordinate is an intersectionNode
                        n.SetLabelBoundary(geometryIndex);
                    }
                    else
                    {
                        if (n.Label.IsNull(geometryIndex))
                        {
                            n.SetLabel(geometryIndex, TopologyLocation.Interior);
                        }
                    }
                }
            }        
        }

        /// <summary>
        /// Copies each node of one graph into m_relateNodes, taking the location from the graph
        /// node's label at the same geometry index.
        /// </summary>
        private void CopyNodesAndLabels(int geometryIndex)
        {
            foreach (Node graphNode in m_graphs[geometryIndex].Nodes.Values)
            {
                Node newNode = m_relateNodes.AddNode(graphNode.Coordinate);
                newNode.SetLabel(geometryIndex, graphNode.Label.GetLocation(geometryIndex));
            }
        }

        /// <summary>
        /// Handles only isolated nodes, which already carry a location for one geometry; the
        /// missing location is found by a point-in-geometry test.
        /// </summary>
        private void LabelIsolatedNodes()
        {
            foreach (Node node in m_relateNodes.Values)
            {
                Label label = node.Label;
                // isolated nodes should always have at least one geometry Location
                if (node.IsIsolated)
                {
                    // A node with no location for geometry 0 is located against geometry 0;
                    // otherwise it is located against geometry 1, even if both are set.
                    if (label.IsNull(0))
                    {
                        LabelIsolatedNode(node, 0);
                    }
                    else
                    {
                        LabelIsolatedNode(node, 1);
                    }
                }
            }
        }

        /// <summary>
        /// The located position is written to every slot of the node's label for the target
        /// geometry.
        /// </summary>
        private void LabelIsolatedNode(Node node, int targetGeometryIndex)
        {
            IGeometry targetGeometry = m_graphs[targetGeometryIndex].Geometry;
            TopologyLocation gLoc = CoordinateLocator.RelateToGeometry(node.Coordinate, targetGeometry);
            node.Label.SetAllLocations(targetGeometryIndex, gLoc);
        }

        /// <summary>
        /// Only the area/area, area/line, line/area and line/line combinations are handled. Any
        /// combination that involves a point geometry adds nothing here. Each matching flag raises
        /// the result through SetAtLeast with a fixed pattern.
        /// </summary>
        private void ComputeProperIntersectionGeometricRelationship(SegmentIntersector intersector, GeometricRelationship geometricRelationship)
        {
            GeometryDimension dimA = m_graphs[0].Geometry.Dimension;
            GeometryDimension dimB = m_graphs[1].Geometry.Dimension;
            bool hasProper = intersector.HasProperIntersection;
            bool hasProperInterior = intersector.HasProperInteriorIntersection;

            // For two areas only a proper intersection matters; the interior-only flag is not
            // checked.
            if (dimA == GeometryDimension.Area && dimB == GeometryDimension.Area)
            {
                if (hasProper)
                {
                    geometricRelationship.SetAtLeast("212101212");
                }                
            }
            else if(dimA == GeometryDimension.Area && dimB == GeometryDimension.Line)
            {
                if (hasProper)
                {
                    geometricRelationship.SetAtLeast("FFF0FFFF2");
                }
                if (hasProperInterior)
                {
                    geometricRelationship.SetAtLeast("1FFFFF1FF");
                }
            }
            else if (dimA == GeometryDimension.Line && dimB == GeometryDimension.Area)
            {
                if (hasProper)
                {
                    geometricRelationship.SetAtLeast("F0FFFFFF2");
                }
                if (hasProperInterior)
                {
                    geometricRelationship.SetAtLeast("1F1FFFFFF");
                }
            }
            else if (dimA == GeometryDimension.Line && dimB == GeometryDimension.Line)
            {
                if (hasProperInterior)
                {
                    // if edges of lines properly intersect, Interiors intersect
                    geometricRelationship.SetAtLeast("0FFFFFFFF");
                }
            }
        }

        /// <summary>
        /// Each edge end is handed to the node dictionary, which attaches it to the node at its
        /// coordinate.
        /// </summary>
        private void InsertEdgeEnds(IList<EdgeEnd> edgeEnds)
        {            
            foreach (EdgeEnd edgeEnd in edgeEnds)
            {
                m_relateNodes.Add(edgeEnd);
            }
        }

        /// <summary>
        /// Each relate node's edge ends are labelled using both graphs, after all edge ends have
        /// been inserted.
        /// </summary>
        private void LabelNodeEdges()
        {
            foreach (RelateNode theNode in m_relateNodes.Values)
            {
                theNode.EdgeEnds.ComputeLabelling(m_graphs);
            }
        }
    }
}
