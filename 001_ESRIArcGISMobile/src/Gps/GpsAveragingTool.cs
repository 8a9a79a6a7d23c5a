using System;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.SpatialReferences;
using System.Globalization;

namespace ESRI.ArcGIS.Mobile.Gps
{
    #region GpsAveragingTool

    /// <summary>
    /// Averages the positions recorded from the GPS into the current vertex of a geometry.
    /// The geometry is supplied by the caller; the tool moves its current vertex to the running average.
    /// </summary>
    /// <remarks>
    /// To start averaging - call the Start() method.
    /// To ignore adding a vertex - call the CancelLastVertex method.
    /// To accept the averaged position - call the AcceptCurrentVertex method.
    ///
    /// In addition to Geometry averaging - this tool has support for specifying an offset (a distance and bearing).
    ///  If this offset is specified - a second 'offset' geometry is created  - which contains the values of each
    ///  vertex added to the original geometry + the offset.  In addition to the OffsetGeometry - this tool
    ///  also adds a new part to the offset geometry each time the averaging geometry has a new part added.
    /// </remarks>
    [Obsolete ("GpsAveragingTool is obsolete")]
    public class GpsAveragingTool : GpsConstructionTool
    {
        /// <summary>
        /// Constructs and initializes an instance of the <see cref="GpsAveragingTool"/> class.
        /// </summary>
        /// <remarks>
        /// The geometry must be empty (contain no parts).
        /// The geometry to edit must be in the same spatial reference as the editing GPS.
        /// </remarks>
        /// <exception cref="ArgumentNullException">
        /// Thrown when any of the parameters are null.
        /// </exception>
        public GpsAveragingTool(GpsQualityFilter gpsQualityFilter, GpsConnection gpsConnection, Geometry geometry, SpatialReference spatialReference)
            : base(gpsQualityFilter, gpsConnection)
        {
            // The base constructor has already run with these arguments before any of these
            // checks, so a null filter or connection reaches the base first.
            if (geometry == null)
            {
                throw new ArgumentNullException("geometry");
            }

            if (gpsQualityFilter == null)
            {
                throw new ArgumentNullException("gpsQualityFilter");
            }

            if (gpsConnection == null)
            {
                throw new ArgumentNullException("gpsConnection");
            }

            if (spatialReference == null)
            {
                throw new ArgumentNullException("spatialReference");
            }

            _geometry = geometry;
            // The offset geometry starts as a copy of the caller's geometry and is kept in step
            // with it through GeometryChanged; both must share the same current vertex index.
            OffsetGeometry = _geometry.Clone() as Geometry;
            OffsetGeometry.CurrentCoordinateIndex = _geometry.CurrentCoordinateIndex;
            _geometry.GeometryChanged += GeometryChanged;
            _spatialReference = spatialReference;

            SetDefaultOffsetUnits();
        }

        #region Read-Only Properties

        /// <summary>
        /// Gets the current number of valid positions reported by the GPS.
        /// </summary>
        /// <value>The good positions acquired.</value>
        public int GoodPositionsAcquired { get; private set; }

        /// <summary>
        /// Gets the offset bearing.
        /// </summary>
        /// <value>The offset bearing.</value>
        public double OffsetBearing { get; private set; }

        /// <summary>
        /// Gets the distance used for offsetting the geometry.
        /// </summary>
        /// <value>The distance in meters.</value>
        public double OffsetDistance { get; private set; }

        /// <summary>
        /// Gets the units used by the OffsetDistance.
        /// </summary>
        /// <value>The offset units.</value>
        public Unit OffsetUnits { get; private set; }

        /// <summary>
        /// Set to true by Stop so that Start knows whether it still needs to listen for GPS status
        /// events.
        /// </summary>
        internal bool MinimumPositionsAcquired { get; set; }

        #endregion

        #region Actions / Methods / Functions

        #region Start / Stop Acquiring GPS Positions

        /// <summary>
        /// Starts the construction of the geometry.
        /// </summary>
        /// <exception cref="InvalidOperationException">
        /// Thrown when the associated GpsConnection is null.
        /// </exception>
        public void Start()
        {
            // IsConstructing is set before the connection check, so a null connection leaves the
            // tool marked as constructing when the exception is thrown.
            IsConstructing = true;
            MinimumPositionsAcquired = false;

            if (CurrentGpsConnection == null)
            {
                throw new InvalidOperationException("Gps Connection must not be null");
            }

            if (!CurrentGpsConnection.IsOpen)
            {
                CurrentGpsConnection.Open();
            }

            // Add the first vertex
            if (CurrentPositionMeetsQualityCriteria())
            {
                OnGoodPositionAcquired();
            }

            // Subscribe to the gps connection events
            if (!MinimumPositionsAcquired)
            {
                SubscribeGpsStatusChangedEvents();
            }
        }

        /// <summary>
        /// Stops the construction of the geometry until the Start() method is called once again.
        /// </summary>
        public void Stop()
        {
            IsConstructing = false;
            MinimumPositionsAcquired = true;

            // Remove events associated with the status class
            UnsubscribeToGpsStatusChangedEvents();
        }

        #endregion

        #region Accept / Cancel / Reset Averaging Vertex

        /// <summary>
        /// Accepts the current vertex and ends the current averaging process.
        /// </summary>
        public void AcceptCurrentVertex()
        {
            IsConstructing = false;
            UnsubscribeToGpsStatusChangedEvents();

            // Only a positive distance copies the offset vertex back; a zero or negative distance
            // keeps the averaged position as it stands.
            if (OffsetDistance > 0)
            {
                _geometry.CurrentPart[_geometry.CurrentCoordinateIndex].Assign(
                    OffsetGeometry.CurrentPart[OffsetGeometry.CurrentCoordinateIndex]);
            }

            // Clearing the running totals here makes the next good position start a new vertex
            // instead of moving this one.
            ResetAveragingVariables();
            OffsetBearing = 0;
            OffsetDistance = 0;

            SetDefaultOffsetUnits();
        }

        /// <summary>
        /// Cancels the last vertex.
        /// </summary>
        public void CancelLastVertex()
        {
            IsConstructing = false;
            UnsubscribeToGpsStatusChangedEvents();

            // remove the last vertex
            if (GoodPositionsAcquired > 0)
            {
                if (!_geometry.IsEmpty)
                {
                    _geometry.DeleteCurrentCoordinate();
                }
            }

            ResetAveragingVariables();
            OffsetBearing = 0;
            OffsetDistance = 0;

            SetDefaultOffsetUnits();
        }

        /// <summary>
        /// Resets the averaging of the current vertex and discards any offset.
        /// </summary>
        public void Reset()
        {
            IsConstructing = false;
            UnsubscribeToGpsStatusChangedEvents();
            ResetAveragingVariables();
            OffsetBearing = 0;
            OffsetDistance = 0;

            SetDefaultOffsetUnits();
        }

        #endregion

        #region Apply Offset

        /// <summary>
        /// Mirrors each edit of the averaged geometry into OffsetGeometry, so the offset copy
        /// always has the same parts and vertices shifted by the current offset.
        /// </summary>
        private void GeometryChanged(object sender, GeometryChangedEventArgs e)
        {
            // Any failure while mirroring is swallowed, so OffsetGeometry can fall out of step
            // with the averaged geometry without a report.
            try
            {
                switch (e.GeometryChangedType)
                {
                    case GeometryChangedType.PartAdded:
                        OffsetGeometry.Parts.Add(_geometry.Parts[e.NewPartIndex].Clone());
                        PrivateApplyOffset();
                        break;
                    case GeometryChangedType.CoordinateAdded:
                        OffsetGeometry.InsertCoordinate(_geometry.CurrentPart[e.NewVertexIndex].Clone());
                        PrivateApplyOffset();
                        break;
                    case GeometryChangedType.CoordinateChanged:
                        // The changed vertex is first reset to the unshifted position, then
                        // PrivateApplyOffset shifts it once; without the reset the offset would
                        // pile up on every move.
                        OffsetGeometry.CurrentPart[e.NewVertexIndex].Assign(_geometry.CurrentPart[e.NewVertexIndex].Clone());
                        PrivateApplyOffset();
                        break;
                    // A deletion needs no offset, since the vertex that becomes current was offset
                    // when it was added.
                    case GeometryChangedType.CoordinateDeleted:
                        OffsetGeometry.DeleteCurrentCoordinate();
                        break;
                }
            }
            catch (Exception)
            {
                //  nothing to report
            }
        }

        /// <summary>
        /// Applies a consistent offset to all the coordinates added to the original geometry.
        /// </summary>
        /// <param name="distance">The distance.</param>
        /// <param name="bearing">The bearing.</param>
        /// <param name="units">The units.</param>
        public void ApplyOffset(double distance, double bearing, Unit units)
        {
            // Distance is stored in the caller's units and converted to the spatial reference unit
            // only when applied; for example 10 yards becomes 9.144 in a meter-based reference.
            OffsetDistance = distance;
            OffsetBearing = bearing;
            OffsetUnits = units;
            PrivateApplyOffset();
        }

        /// <summary>
        /// Shifts only the current vertex of OffsetGeometry; earlier vertices keep the offset they
        /// had when they were last changed.
        /// </summary>
        private void PrivateApplyOffset()
        {
            if (OffsetGeometry.CurrentCoordinate != null)
            {
                Coordinate origCoord = OffsetGeometry.CurrentPart[OffsetGeometry.CurrentCoordinateIndex];
                double newDistance = Unit.FromUnitToUnit(OffsetDistance, OffsetUnits, _spatialReference.Unit);

                // Apply the offset
                origCoord.Offset(newDistance, OffsetBearing);
                OffsetGeometry.CurrentCoordinate.Assign(origCoord);
            }
        }

        #endregion

        #endregion

        #region Protected / Private Members

        /// <summary>
        /// Gets the geometry containing all the coordinates that the
        /// averaging tool has created from gps points added to the original
        /// geometry.
        /// </summary>
        public Geometry OffsetGeometry { get; private set; }

        private void ResetAveragingVariables()
        {
            GoodPositionsAcquired = 0;
            _runningXTotal = 0;
            _runningYTotal = 0;
        }

        /// <summary>
        /// Metric regions default to meters and all others to yards; this runs after every accept,
        /// cancel and reset, so a unit chosen by the caller lasts for one vertex only.
        /// </summary>
        private void SetDefaultOffsetUnits()
        {
            if (RegionInfo.CurrentRegion.IsMetric)
            {
                OffsetUnits = Unit.Meter;
            }
            else
            {
                OffsetUnits = Unit.Yard;
            }
        }

        /// <summary>
        /// Called when a good position is returned by the gps after the Start() method has been called.
        /// </summary>
        protected override void OnGoodPositionAcquired()
        {
            // The running totals add raw longitude and latitude, and each average is projected
            // again; for example readings at 10.0 and 10.2 average to 10.1 before FromGps.
            try
            {
                // Get the current position from the GPS...
                double x = CurrentGpsConnection.Longitude;
                double y = CurrentGpsConnection.Latitude;

                // Convert it to the map units of the map
                Coordinate coordinate = _spatialReference.FromGps(x,y);

                // Now check to make sure that it's spatially different from the last position
                if (GoodPositionsAcquired != 0 && !_geometry.IsEmpty)
                {
                    // Check the first point of the first part first...
                    if (_geometry.CurrentPart.IsARing)
                    {
                        if (_geometry.CurrentPart[_geometry.CurrentPart.Count - 2].EquivalentTo(coordinate))
                        {
                            // If so, just return ...
                            return;
                        }
                    }
                    else
                    {
                        // A reading that projects onto the vertex already placed is skipped and
                        // does not count toward the average.
                        if (_geometry.CurrentPart[_geometry.CurrentPart.Count - 1].EquivalentTo(coordinate))
                        {
                            // If so, just return ...
                            return;
                        }
                    }
                }

                // Otherwise, continue...
                GoodPositionsAcquired++;
                _runningXTotal += x;
                _runningYTotal += y;

                double averageX = _runningXTotal / GoodPositionsAcquired;
                double averageY = _runningYTotal / GoodPositionsAcquired;

                coordinate = _spatialReference.FromGps(averageX, averageY);
                // The first good reading inserts a new vertex after the current one; later
                // readings move that same vertex to the new average.
                if (GoodPositionsAcquired == 1)
                {
                    _geometry.InsertCoordinateAfter(coordinate);
                }
                else
                {
                    _geometry.MoveCurrentCoordinate(coordinate);
                }
            }
            catch (Exception)
            {
                throw;
            }

            base.OnGoodPositionAcquired();
        }

        /// <summary>
        /// Releases resources held by this <see cref="GpsAveragingTool"/> object.
        /// </summary>
        /// <param name="disposing"> 
        ///     <b>true</b> to release both the managed and unmanaged resources; 
        ///     <b>false</b> to release only the unmanaged resources. 
        /// </param>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Reset is called only while construction is running, so that the GPS event
                // subscriptions are dropped before disposal.
                if (IsConstructing)
                {
                    Reset();
                }

                // Unhooking matters because the caller owns the geometry, and it would otherwise
                // keep this tool alive and keep calling into it after disposal.
                _geometry.GeometryChanged -= GeometryChanged;
            }

            base.Dispose(disposing);
        }

        private Geometry _geometry;
        private SpatialReference _spatialReference;
        private double _runningXTotal, _runningYTotal;

        #endregion
    }

    #endregion
}
