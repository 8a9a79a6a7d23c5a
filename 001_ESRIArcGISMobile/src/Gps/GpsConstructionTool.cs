using System;

using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.Gps
{
    /// <summary>
    /// Specifies a Gps Construction tool.
    /// </summary>
    public abstract class GpsConstructionTool : IDisposable
    {
        private bool _initializedQuality;

        private bool _subscribedToGpsStatusChangedEvent;

        /// <summary>
        /// Initializes a new instance of the GpsConstructionTool class.
        /// </summary>
        /// <param name="gpsQualityFilter">Gps Quality filter for determining whether a location meets quality criteria.</param>
        /// <param name="gpsConnection">The Gps connection to use during construction.  The same connection will be accessible through the <see cref="GpsConstructionTool.CurrentGpsConnection">CurrentGpsConnection</see> property.</param>
        protected GpsConstructionTool(GpsQualityFilter gpsQualityFilter, GpsConnection gpsConnection)
        {
            CurrentGpsConnection = gpsConnection;
            CurrentGpsQualityFilter = gpsQualityFilter;
            // Quality is checked before subscribing, so IsGpsQualityAcceptable is set from the
            // connection's current state and not left at false until the next change.
            CheckQuality();
            // This listener stays attached for the tool's whole life and is only removed in
            // Dispose, unlike the position listener, which subclasses toggle.
            CurrentGpsConnection.GpsChanged += GpsChangedQualityListener;
        }

        internal GpsConnection CurrentGpsConnection { get; private set; }

        internal GpsQualityFilter CurrentGpsQualityFilter { get; private set; }

        /// <summary>
        /// Gets whether a constructed item is currently being constructed or edited.
        /// </summary>
        public bool IsConstructing { get; internal set; }

        /// <summary>
        /// Gets whether the current Gps Quality meets the Gps Quality Criteria.
        /// </summary>
        public bool IsGpsQualityAcceptable { get; private set; }

        /// <summary>
        /// Subscribe to GpsConnection.GpsChanged events.
        /// </summary>
        protected void SubscribeGpsStatusChangedEvents()
        {
            // The flag keeps the handler from being attached twice, which would raise
            // GoodPositionAcquired twice per change.
            if (_subscribedToGpsStatusChangedEvent)
            {
                return;
            }
            CurrentGpsConnection.GpsChanged += GpsStatusChangedEvent;
            _subscribedToGpsStatusChangedEvent = true;
        }

        /// <summary>
        /// Unsubscribe from GpsConnection.GpsChanged events.
        /// </summary>
        protected void UnsubscribeToGpsStatusChangedEvents()
        {
            if (!_subscribedToGpsStatusChangedEvent)
            {
                return;
            }
            CurrentGpsConnection.GpsChanged -= GpsStatusChangedEvent;
            _subscribedToGpsStatusChangedEvent = false;
        }

        private void GpsStatusChangedEvent(object sender, EventArgs e)
        {
            // Only position, fix status or quality changes can turn a position good; GpsChangeType
            // is a flag set, so each bit is tested on its own.
            if ((CurrentGpsConnection.GpsChangeType & GpsChangeType.Position) == GpsChangeType.Position
                || (CurrentGpsConnection.GpsChangeType & GpsChangeType.FixStatus) == GpsChangeType.FixStatus
                || (CurrentGpsConnection.GpsChangeType & GpsChangeType.Quality) == GpsChangeType.Quality)
            {
                // GoodPositionAcquired is raised on every qualifying change while quality holds,
                // not only on the switch from bad to good.
                if (CurrentPositionMeetsQualityCriteria())
                {
                    OnGoodPositionAcquired();
                }
            }
        }

        /// <summary>
        /// Determines if the Gps Quality of the current position meets the Gps Quality Filter.
        /// </summary>
        /// <returns> True if the current quality of the position meets the filter and false if it does not meet the filter.</returns>
        protected bool CurrentPositionMeetsQualityCriteria()
        {
            GpsConnection connection = CurrentGpsConnection;
            // If GPS Information is no longer valid, then return false.
            if (Double.IsNaN(connection.Longitude) || Double.IsNaN(connection.Latitude) || connection.FixStatus == GpsFixStatus.NoFix)
            {
                return false;
            }

            return DoesFixTypeMeetFilter() && DoesPdopMeetFilter();
        }

        /// <summary>
        /// Returns whether the Current GpsConnection PDOP meets the filter PDOP.
        /// </summary>
        protected bool DoesPdopMeetFilter()
        {
            Double requestedPdop = CurrentGpsQualityFilter.MaximumPdop;
            Double currentPdop = CurrentGpsConnection.PositionDilutionOfPrecision;
            // A NaN PDOP fails even when MaximumPdop is NaN, since the comparison below would let
            // it pass.
            if (Double.IsNaN(currentPdop))
            {
                return false;
            }
            // The maximum is inclusive: with MaximumPdop 4.0, a PDOP of 4.0 passes and 4.1 fails.
            if (currentPdop > requestedPdop)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Returns whether the Current GpsConnection FixType meets the filter FixType.
        /// </summary>
        protected bool DoesFixTypeMeetFilter()
        {
            GpsFixStatus filterFixType = CurrentGpsQualityFilter.FixStatus;
            GpsFixStatus fixType = CurrentGpsConnection.FixStatus;
            // PpsFix is outside the ordered ladder below and only matches itself.
            if (filterFixType == GpsFixStatus.PpsFix)
            {
                return fixType == GpsFixStatus.PpsFix;
            }
            if (filterFixType == GpsFixStatus.Estimated ||
                filterFixType == GpsFixStatus.GpsFix ||
                filterFixType == GpsFixStatus.DGpsFix ||
                filterFixType == GpsFixStatus.FloatRealTimeKinematic ||
                filterFixType == GpsFixStatus.RealTimeKinematic)
            {
                // The filter acts as a minimum on the ladder Estimated, GpsFix, DGpsFix,
                // FloatRealTimeKinematic, RealTimeKinematic; each case from GpsFix up rejects
                // NoFix and the lower rungs, so any other current value, including PpsFix, passes.
                switch (filterFixType)
                {
                    case GpsFixStatus.Estimated:
                        return true;
                    case GpsFixStatus.GpsFix:
                        if (fixType == GpsFixStatus.NoFix || fixType == GpsFixStatus.Estimated)
                        {
                            return false;
                        }
                        break;
                    case GpsFixStatus.DGpsFix:
                        if (fixType == GpsFixStatus.NoFix || fixType == GpsFixStatus.Estimated || fixType == GpsFixStatus.GpsFix)
                        {
                            return false;
                        }
                        break;
                    case GpsFixStatus.FloatRealTimeKinematic:
                        if (fixType == GpsFixStatus.NoFix || fixType == GpsFixStatus.Estimated || fixType == GpsFixStatus.GpsFix || fixType == GpsFixStatus.DGpsFix)
                        {
                            return false;
                        }
                        break;
                    case GpsFixStatus.RealTimeKinematic:
                        if (fixType == GpsFixStatus.NoFix || fixType == GpsFixStatus.Estimated || fixType == GpsFixStatus.GpsFix || fixType == GpsFixStatus.DGpsFix || fixType == GpsFixStatus.FloatRealTimeKinematic)
                        {
                            return false;
                        }
                        break;
                }
                return true;
            }
            // Any other filter value, such as NoFix, accepts nothing.
            return false;
        }

        /// <summary>
        /// Fired when the Gps Connection has acquired the requested Gps Quality.
        /// </summary>
        public virtual event EventHandler GoodPositionAcquired;

        /// <summary>
        /// Raises the GoodPositionAcquired Event
        /// </summary>
        protected virtual void OnGoodPositionAcquired()
        {
            EventHandler handler = GoodPositionAcquired;
            if (handler != null)
            {
                // The sender is null, not this tool.
                handler(null, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Fired when the Gps Quality switches between acceptable Gps Quality and unacceptable Gps Quality.
        /// </summary>
        public virtual event EventHandler GpsQualityChanged;

        /// <summary>
        /// Raises the GpsQualityChanged Event
        /// </summary>
        protected void OnGpsQualityChanged()
        {
            EventHandler handler = GpsQualityChanged;
            if (handler != null)
            {
                handler(null, EventArgs.Empty);
            }
        }

        private void GpsChangedQualityListener(object sender, EventArgs e)
        {
            if (((CurrentGpsConnection.GpsChangeType & GpsChangeType.FixStatus) == GpsChangeType.FixStatus) || ((CurrentGpsConnection.GpsChangeType & GpsChangeType.Quality) == GpsChangeType.Quality))
            {
                CheckQuality();
            }
        }

        private void CheckQuality()
        {
            // Unlike CurrentPositionMeetsQualityCriteria, this does not check coordinates, so
            // quality can read acceptable before a position is known.
            bool newValue = DoesFixTypeMeetFilter() && DoesPdopMeetFilter();
            // The first check always raises GpsQualityChanged, even when the value equals the
            // default false, so listeners learn the starting state from the constructor.
            if (newValue != IsGpsQualityAcceptable || !_initializedQuality)
            {
                IsGpsQualityAcceptable = newValue;
                _initializedQuality = true;
                OnGpsQualityChanged();
            }
        }

        #region IDisposable Members

        /// <summary>
        /// Disposes resources and releases event handlers.
        /// </summary>
        public void Dispose()
        {
            // Pass true in the Dispose method to clean up managed and unmanaged resources.
            Dispose(true);
            // take yourself off the Finalization queue to prevent finalization code from running a second time.
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Dispose optionally managed resources.
        /// </summary>
        /// <param name="disposing">whether or not to dispose managed resources</param>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                UnsubscribeToGpsStatusChangedEvents();
                // Both listeners are removed so the connection no longer keeps this tool alive.
                CurrentGpsConnection.GpsChanged -= GpsChangedQualityListener;
            }
        }

        #endregion
    }
}
