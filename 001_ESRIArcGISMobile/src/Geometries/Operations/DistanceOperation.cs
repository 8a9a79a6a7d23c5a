/*
 * Computes the distance between two geometries fixed at construction, choosing a routine by their
 * Dimension: segment pairs when both are above zero, coordinate-to-segment when only one is, and
 * coordinate pairs otherwise. Each routine scans the geometries' Parts for the smallest squared
 * distance from AlgorithmLibrary. The two segment-based routines skip parts and segments whose
 * envelope is already no nearer than the best so far. ComputeDistance takes the square root while
 * keeping the sign, so the coordinate-to-polygon case can yield a negative distance.
 */
using System;
using System.Collections.Generic;
using ESRI.ArcGIS.Mobile.Geometries.Algorithms;

namespace ESRI.ArcGIS.Mobile.Geometries.Operations
{
    /// <summary>
    /// Geometry Distance algorithm.
    /// </summary>
    /// <remarks>
    /// Returns the minimum distance from coordinates of one geometry to the coordinate of another. 
    /// If the input geometries are not of the same type, 
    /// the returned distance is the distance from the actual representation of the 
    /// input geometry to the input geometry of lowest dimension.
    /// </remarks>
    internal class DistanceOperation
    {
        /// <summary>
        /// The inputs are only read, so ComputeDistance can be called repeatedly.
        /// </summary>
        private IGeometry m_geometry0;
        private IGeometry m_geometry1;

        internal DistanceOperation(IGeometry geometry0, IGeometry geometry1)
        {
            m_geometry0 = geometry0;
            m_geometry1 = geometry1;
        }

        /// <summary>
        /// Taking the root of the absolute value and reapplying the sign turns -4 into -2 and 9
        /// into 3.
        /// </summary>
        internal double ComputeDistance()
        {
            double squareDist = -1;
            // The order of tests matters: the second branch is reached only when exactly one
            // geometry has Dimension above zero.
            if (m_geometry0.Dimension > 0 && m_geometry1.Dimension > 0)
            {
                squareDist = ComputeDistanceLineLine();
            }
            else if (m_geometry0.Dimension > 0 || m_geometry1.Dimension > 0)
            {
                squareDist = ComputeDistancePointLine();
            }
            else
            {
                squareDist = ComputeDistancePointPoint();
            }

            // A zero result returns directly without the sign arithmetic.
            if (squareDist == 0)
            {
                return 0;
            }
            int sign = Math.Sign(squareDist);
            return sign * Math.Sqrt(Math.Abs(squareDist));
        }

        /// <summary>
        /// Minimum over all segment pairs of both geometries, pruned at part and segment level by
        /// envelope distances and stopped once a zero distance is found. A polygon paired with a
        /// polyline is moved into geometry0, and bPlusSign is set whenever either geometry is a
        /// polygon.
        /// </summary>
        private double ComputeDistanceLineLine()
        {
            #region determine line geometries
            IGeometry geometry0, geometry1;
            bool bPlusSign = false;
            if (m_geometry0 is Polygon && m_geometry1 is Polyline)
            {
                geometry0 = m_geometry0;
                geometry1 = m_geometry1;
                bPlusSign = true;
            }
            else if (m_geometry1 is Polygon && m_geometry0 is Polyline)
            {
                geometry0 = m_geometry1;
                geometry1 = m_geometry0;
                bPlusSign = true;
            }
            else
            {
                geometry0 = m_geometry0;
                geometry1 = m_geometry1;
                bPlusSign = (m_geometry0 is Polygon || m_geometry1 is Polygon);
            }

            #endregion

            #region initialize variables
            // The extent of geometry1 is the first filter for each part of geometry0.
            Envelope extent = geometry1.GetExtent();
            double squareCurrDistance = double.MaxValue;
            int nSign = 0;
            // Envelopes are created once and re-initialised inside the loops, so none is allocated
            // per segment.
            Envelope part0Envelope = new Envelope();
            Envelope part1Envelope = new Envelope();
            Envelope seg0Envelope = new Envelope();
            Envelope seg1Envelope = new Envelope();

            IList<CoordinateCollection> parts0 = geometry0.Parts;
            IList<CoordinateCollection> parts1 = geometry1.Parts;
            #endregion

            #region calculate square distance

            int nIndexPart0;
            // The squareCurrDistance > 0 condition in each loop ends the search once the
            // geometries touch or cross.
            for (nIndexPart0 = 0; nIndexPart0 < parts0.Count && squareCurrDistance > 0; nIndexPart0++)
            {
                CoordinateCollection coordinates0 = parts0[nIndexPart0];

                part0Envelope.Initialize(coordinates0);
                // The envelope gap is taken as a lower bound for every segment inside, so a part
                // no nearer than the best so far cannot improve it.
                if (part0Envelope.GetSquareDistance(extent) >= squareCurrDistance)
                {
                    continue;
                }

                int nIndexPart1;
                for (nIndexPart1 = 0; nIndexPart1 < parts1.Count && squareCurrDistance > 0; nIndexPart1++)
                {
                    CoordinateCollection coordinates1 = parts1[nIndexPart1];

                    part1Envelope.Initialize(coordinates1);
                    if (part1Envelope.GetSquareDistance(part0Envelope) >= squareCurrDistance)
                    {
                        continue;
                    }

                    int nIndexSeg0;
                    int nIndexSeg1;
                    for (nIndexSeg0 = 1; nIndexSeg0 < coordinates0.Count && squareCurrDistance > 0; nIndexSeg0++)
                    {
                        Coordinate segCoordinate00 = coordinates0[nIndexSeg0 - 1], segCoordinate01 = coordinates0[nIndexSeg0];
                        seg0Envelope.Initialize(segCoordinate00, segCoordinate01);
                        if (seg0Envelope.GetSquareDistance(part1Envelope) >= squareCurrDistance)
                        {
                            continue;
                        }

                        for (nIndexSeg1 = 1; nIndexSeg1 < coordinates1.Count && squareCurrDistance > 0; nIndexSeg1++)
                        {
                            Coordinate segCoordinate10 = coordinates1[nIndexSeg1 - 1], segCoordinate11 = coordinates1[nIndexSeg1];
                            seg1Envelope.Initialize(segCoordinate10, segCoordinate11);
                            if (seg0Envelope.GetSquareDistance(seg1Envelope) >= squareCurrDistance)
                            {
                                continue;
                            }

                            double squareNewDistance = AlgorithmLibrary.SquareDistance(segCoordinate00, segCoordinate01, segCoordinate10, segCoordinate11);
                            // Strict < keeps the first pair reaching the minimum, and nSign
                            // records the sign returned for that pair.
                            if (Math.Abs(squareNewDistance) < squareCurrDistance)
                            {
                                squareCurrDistance = Math.Abs(squareNewDistance);
                                nSign = Math.Sign(squareNewDistance);
                            }
                        }//nIndexSeg1
                    }//nIndexSeg0
                }//nIndexPart1
            }//nIndexPart0
            #endregion
            if (bPlusSign)
            {
                return nSign * squareCurrDistance;
            }
            return squareCurrDistance;
        }

        /// <summary>
        /// Minimum over every coordinate of the point geometry against every segment of the other,
        /// with geometry0 holding the geometry whose Dimension is above zero. Unlike the other
        /// routines, these loops do not stop at zero. For a Polygon, the side of the nearest
        /// coordinate relative to its nearest segment sets the sign.
        /// </summary>
        private double ComputeDistancePointLine()
        {
            #region determine the geometries
            IGeometry geometry0, geometry1;
            if (m_geometry0.Dimension > 0)
            {
                geometry0 = m_geometry0;
                geometry1 = m_geometry1;
            }
            else
            {
                geometry0 = m_geometry1;
                geometry1 = m_geometry0;
            }
            #endregion

            #region initialize variables
            Envelope envelope1 = geometry1.GetExtent();
            double squareCurrDistance = double.MaxValue;
            bool bPlusSign = false;
            Envelope part0Envelope = new Envelope();
            Envelope seg0Envelope = new Envelope();

            IList<CoordinateCollection> parts0 = geometry0.Parts;
            IList<CoordinateCollection> parts1 = geometry1.Parts;

            bool useSign = geometry0 is Polygon;
            #endregion

            #region calculate distance
            int nPart0;
            for (nPart0 = 0; nPart0 < parts0.Count; nPart0++)
            {
                CoordinateCollection coordinates0 = parts0[nPart0];

                part0Envelope.Initialize(coordinates0);
                // Parts, and then segments, whose envelope is no nearer to the point geometry's
                // extent than the best so far are skipped.
                if (part0Envelope.GetSquareDistance(envelope1) >= squareCurrDistance)
                {
                    continue;
                }

                int nIndexSeg0;
                for (nIndexSeg0 = 1; nIndexSeg0 < coordinates0.Count; nIndexSeg0++)
                {
                    Coordinate segCoordinate00 = coordinates0[nIndexSeg0 - 1], segCoordinate01 = coordinates0[nIndexSeg0];
                    seg0Envelope.Initialize(segCoordinate00, segCoordinate01);
                    if (seg0Envelope.GetSquareDistance(envelope1) >= squareCurrDistance)
                    {
                        continue;
                    }

                    foreach (CoordinateCollection coordinates1 in parts1)
                    {
                        int nIndexSeg1;
                        // Indexing starts at 0 because these are standalone coordinates, not
                        // segment ends.
                        for (nIndexSeg1 = 0; nIndexSeg1 < coordinates1.Count; nIndexSeg1++)
                        {
                            double squareNewDistance = AlgorithmLibrary.SquareDistance(coordinates1[nIndexSeg1], segCoordinate00, segCoordinate01);
                            // With strict <, equal distances keep the earlier segment's side,
                            // since the sign changes only with a new minimum.
                            if (squareNewDistance < squareCurrDistance)
                            {
                                squareCurrDistance = squareNewDistance;
                                if (useSign)
                                {
                                    // A result of -1 means the coordinate lies right of the
                                    // directed segment. Example: segment (0,0)-(1,0) and
                                    // coordinate (0.5,-1) give -1, so bPlusSign becomes true.
                                    bPlusSign = AlgorithmLibrary.SideOfCoordinateAlongLine(segCoordinate00, segCoordinate01, coordinates1[nIndexSeg1]) == -1;
                                }
                            }
                        }//nIndexSeg1
                    }//coordinates1
                }//nIndexSeg0
            }//nPart0
            #endregion
            // A true bPlusSign returns the negated square distance.
            if (!bPlusSign)
            {
                return squareCurrDistance;
            }
            return -squareCurrDistance;
        }

        /// <summary>
        /// Minimum square distance over all coordinate pairs, stopping once a pair coincides. With
        /// no coordinates on either side, the result stays double.MaxValue.
        /// </summary>
        private double ComputeDistancePointPoint()
        {
            double squareCurrDistance = double.MaxValue;

            IList<CoordinateCollection> parts0 = m_geometry0.Parts;
            IList<CoordinateCollection> parts1 = m_geometry1.Parts;
            foreach (CoordinateCollection coordinates0 in parts0)
            {
                int nIndexCoordinate0;
                for (nIndexCoordinate0 = 0; nIndexCoordinate0 < coordinates0.Count && squareCurrDistance > 0; nIndexCoordinate0++)
                {
                    Coordinate coordinate0 = coordinates0[nIndexCoordinate0];
                    foreach (CoordinateCollection coordinates1 in parts1)
                    {
                        int nIndexCoordinate1;
                        for (nIndexCoordinate1 = 0; nIndexCoordinate1 < coordinates1.Count && squareCurrDistance > 0; nIndexCoordinate1++)
                        {
                            double squareNewDistance = coordinate0.SquareDistance(coordinates1[nIndexCoordinate1]);
                            squareCurrDistance = Math.Min(squareNewDistance, squareCurrDistance);
                        }
                    }
                }
            }
            return squareCurrDistance;
        }
    }
}
