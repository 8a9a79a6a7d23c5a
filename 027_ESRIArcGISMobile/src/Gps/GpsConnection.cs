/*
 * Keeps the latest GPS readings as properties and reports them to listeners through events. Most
 * reading setters go through SetValue, which raises PropertyChanged only when the value actually
 * differs, so identical repeated readings stay quiet. Open and Close wrap the overridable OnOpen
 * and OnClose between a before event and an after event, and each does nothing if the connection
 * is already in the target state. ResetProperties returns every reading to its unset state; the
 * constructor calls it, and so does Close. Subclasses publish new data with RaiseGpsChanged and
 * failures with RaiseGpsError.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;

using Microsoft.CompactFramework.Design;
using ESRI.ArcGIS.Mobile.SpatialReferences;

namespace ESRI.ArcGIS.Mobile.Gps
{
    /// <summary>
    /// Marked desktop compatible so the Compact Framework designer can host this component on the
    /// desktop.
    /// </summary>
    /// <remarks>
    /// Holds the last position, quality and satellite values reported by a GPS receiver. A value
    /// the receiver has not reported yet is NaN. Subclasses read the receiver and set the values,
    /// then call <see cref="RaiseGpsChanged"/> with <see cref="GpsChangeType"/> telling what changed.
    /// </remarks>
    [DesktopCompatible(true)]
    public abstract class GpsConnection : Component
    {
        /// <summary>
        /// Set and read only through the property; no change notification is raised for it.
        /// </summary>
        private SpatialReference _spatialReference;
        /// <summary>
        /// Flags telling which groups of readings the latest update changed; a subclass assigns it
        /// before calling RaiseGpsChanged so handlers can read it.
        /// </summary>
        private GpsChangeType _gpsChangeType;
        private GpsFixStatus _fixStatus;
        private double _latitude;
        private double _longitude;
        private double _course;
        private double _courseMagnetic;
        private DateTime _dateTime;
        private double _speed;
        private int _fixSatelliteCount;
        private double _altitude;
        private double _geoidHeight;
        private double _positionDilutionOfPrecision;
        private double _horizontalDilutionOfPrecision;
        private double _verticalDilutionOfPrecision;
        private IList<Satellite> _satellites;
        private bool _isOpen;

        protected GpsConnection()
        {
            // Runs before any subclass constructor body, so every reading already holds its unset
            // value (NaN, MinValue, Invalid, 0, empty list) when a subclass starts.
            ResetProperties();
        }

        /// <summary>
        /// The spatial reference positions are converted to by the tools that use this connection.
        /// </summary>
        public SpatialReference SpatialReference
        {
            get { return _spatialReference; }
            set { _spatialReference = value; }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public GpsChangeType GpsChangeType
        {
            get { return _gpsChangeType; }
            // A plain assignment with no PropertyChanged, unlike the reading properties below that
            // go through SetValue.
            set { _gpsChangeType = value; }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public GpsFixStatus FixStatus
        {
            get { return _fixStatus; }
            // Because of SetValue, assigning the status it already has raises no PropertyChanged.
            set { SetValue(ref _fixStatus, value, "FixStatus"); }
        }

        /// <summary>
        /// Degrees, positive north of the equator.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public double Latitude
        {
            get { return _latitude; }
            set { SetValue(ref _latitude, value, "Latitude"); }
        }

        /// <summary>
        /// Degrees, positive east of Greenwich.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public double Longitude
        {
            get { return _longitude; }
            set { SetValue(ref _longitude, value, "Longitude"); }
        }

        /// <summary>
        /// Degrees clockwise from true north.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public double Course
        {
            get { return _course; }
            set { SetValue(ref _course, value, "Course"); }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public double CourseMagnetic
        {
            get { return _courseMagnetic; }
            set { SetValue(ref _courseMagnetic, value, "CourseMagnetic"); }
        }

        /// <summary>
        /// UTC time of the last fix.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public DateTime DateTime
        {
            get { return _dateTime; }
            set { SetValue(ref _dateTime, value, "DateTime"); }
        }

        /// <summary>
        /// Kilometers per hour.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public double Speed
        {
            get { return _speed; }
            set { SetValue(ref _speed, value, "Speed"); }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public int FixSatelliteCount
        {
            get { return _fixSatelliteCount; }
            set { SetValue(ref _fixSatelliteCount, value, "FixSatelliteCount"); }
        }

        /// <summary>
        /// Meters above mean sea level.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public double Altitude
        {
            get { return _altitude; }
            set { SetValue(ref _altitude, value, "Altitude"); }
        }

        /// <summary>
        /// Meters from the ellipsoid up to mean sea level.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public double GeoidHeight
        {
            get { return _geoidHeight; }
            set { SetValue(ref _geoidHeight, value, "GeoidHeight"); }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public double PositionDilutionOfPrecision
        {
            get { return _positionDilutionOfPrecision; }
            set { SetValue(ref _positionDilutionOfPrecision, value, "PositionDilutionOfPrecision"); }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public double HorizontalDilutionOfPrecision
        {
            get { return _horizontalDilutionOfPrecision; }
            set { SetValue(ref _horizontalDilutionOfPrecision, value, "HorizontalDilutionOfPrecision"); }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public double VerticalDilutionOfPrecision
        {
            get { return _verticalDilutionOfPrecision; }
            set { SetValue(ref _verticalDilutionOfPrecision, value, "VerticalDilutionOfPrecision"); }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public IList<Satellite> Satellites
        {
            get { return _satellites; }
            // A null assignment is replaced by an empty list, so the getter never returns null.
            // PropertyChanged is raised on every set, even if the same list is assigned again,
            // because no comparison is made.
            set { _satellites = value ?? new List<Satellite>(); OnPropertyChanged("Satellites"); }
        }

        /// <summary>
        /// Virtual: Open and Close test their guards through this property, so an override changes
        /// when they act.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public virtual bool IsOpen
        {
            get { return _isOpen; }
            set { SetValue(ref _isOpen, value, "IsOpen"); }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public string LongitudeToDegreeMinutesSeconds
        {
            // Empty until a longitude has been reported, because the field starts as NaN.
            get { return ToDegreeMinutesSeconds(_longitude, "E", "W"); }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public string LatitudeToDegreeMinutesSeconds
        {
            get { return ToDegreeMinutesSeconds(_latitude, "N", "S"); }
        }

        /// <summary>
        /// For example 45.5125 north gives 45°30'45.00"N; NaN gives an empty string.
        /// </summary>
        private static string ToDegreeMinutesSeconds(double degrees, string positive, string negative)
        {
            // NaN is the unset marker, so no fix yet gives an empty string rather than a malformed
            // NaN text.
            if (double.IsNaN(degrees))
            {
                return string.Empty;
            }
            // The sign chooses the hemisphere letter and the magnitude is split by truncation. For
            // example, -122.25 gives W, 122 whole degrees, 0.25 × 60 = 15 minutes and 0 seconds,
            // so 122°15'00.00"W.
            string hemisphere = degrees < 0 ? negative : positive;
            double value = Math.Abs(degrees);
            int wholeDegrees = (int)value;
            double minutes = (value - wholeDegrees) * 60;
            int wholeMinutes = (int)minutes;
            double seconds = (minutes - wholeMinutes) * 60;
            // Minutes are padded to two digits and seconds to two digits plus two decimals. The
            // invariant culture keeps the decimal separator a period whatever the device locale.
            return string.Format(CultureInfo.InvariantCulture, "{0}\u00B0{1:00}'{2:00.00}\"{3}", wholeDegrees, wholeMinutes, seconds, hemisphere);
        }

        private void SetValue<T>(ref T field, T value, string propertyName)
        {
            // Uses the type's default equality. For double, Equals treats NaN as equal to NaN, so
            // writing NaN over NaN raises nothing, while the == operator would call them
            // different.
            if (EqualityComparer<T>.Default.Equals(field, value))
            {
                return;
            }
            // The field is stored before the event fires, so handlers that read the property see
            // the new value.
            field = value;
            OnPropertyChanged(propertyName);
        }

        [Category("GpsConnection")]
        [Description("Occurs when a property value changes.")]
        protected void OnPropertyChanged(string propertyName)
        {
            // The delegate is copied to a local first, so a handler that unsubscribes between the
            // null check and the call cannot leave a null delegate to invoke.
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        [Category("GpsConnection")]
        [Description("Occurs when a property value changes.")]
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Writes the fields directly instead of using the properties, so the reset raises no
        /// PropertyChanged. When Close calls it, GpsClosed follows, and handlers see the cleared
        /// values.
        /// </summary>
        protected void ResetProperties()
        {
            _gpsChangeType = GpsChangeType.NoChange;
            _fixStatus = GpsFixStatus.Invalid;
            _latitude = double.NaN;
            _longitude = double.NaN;
            _course = double.NaN;
            _courseMagnetic = double.NaN;
            // MinValue marks no time received yet; NmeaGpsConnection tests for it before adding a
            // GGA time of day to the stored date.
            _dateTime = DateTime.MinValue;
            _speed = double.NaN;
            // An int cannot be NaN, so zero satellites stands for unset.
            _fixSatelliteCount = 0;
            _altitude = double.NaN;
            _geoidHeight = double.NaN;
            _positionDilutionOfPrecision = double.NaN;
            _horizontalDilutionOfPrecision = double.NaN;
            _verticalDilutionOfPrecision = double.NaN;
            _satellites = new List<Satellite>();
        }

        [Category("GpsConnection")]
        [Description("Event raised when new information is obtained from the GPS receiver.")]
        public event EventHandler GpsChanged;

        [Category("GpsConnection")]
        [Description("Event raised when the GpsConnection has closed.")]
        public event EventHandler GpsClosed;

        [Category("GpsConnection")]
        [Description("Event raised when the GpsConnection is closing.")]
        public event EventHandler GpsClosing;

        [Category("GpsConnection")]
        [Description("Event raised when after the GpsConnection has been opened.")]
        public event EventHandler GpsOpened;

        public event EventHandler GpsOpening;

        [Category("GpsConnection")]
        [Description("Event raised when the GpsConnection found an error.")]
        public event EventHandler<GpsErrorEventArgs> GpsError;

        /// <summary>
        /// Public entry point; subclasses customise opening by overriding OnOpen rather than this
        /// method. Opening an open connection does nothing.
        /// </summary>
        public void Open()
        {
            // A second Open raises no events and does not call OnOpen again.
            if (IsOpen)
            {
                return;
            }
            // Opening is raised before OnOpen does the work. IsOpen becomes true only after OnOpen
            // returns, so if OnOpen throws, the connection stays closed and GpsOpened is never
            // raised.
            Raise(GpsOpening);
            OnOpen();
            // Goes through SetValue, so PropertyChanged for IsOpen fires between OnOpen and
            // GpsOpened.
            IsOpen = true;
            Raise(GpsOpened);
        }

        protected virtual void OnOpen()
        {
        }

        /// <summary>
        /// Closing a closed connection does nothing; the reported values are reset.
        /// </summary>
        public void Close()
        {
            if (!IsOpen)
            {
                return;
            }
            // Closing is raised while the readings still hold their last values; OnClose runs
            // next.
            Raise(GpsClosing);
            OnClose();
            IsOpen = false;
            // Clears the readings only after IsOpen is false, so handlers of GpsClosed find both
            // the closed state and the unset values.
            ResetProperties();
            Raise(GpsClosed);
        }

        protected virtual void OnClose()
        {
        }

        /// <summary>
        /// Only an explicit Dispose closes the connection and so runs OnClose and the close events.
        /// The finalizer path, with disposing false, skips this and goes straight to the base.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                Close();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// The event is passed in by value, so the delegate tested for null is the same one
        /// invoked, just as with the local copies elsewhere.
        /// </summary>
        private void Raise(EventHandler handler)
        {
            if (handler != null)
            {
                handler(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// The arguments are passed through as given. Subclasses set GpsChangeType before this call
        /// to say what changed.
        /// </summary>
        protected void RaiseGpsChanged(EventArgs e)
        {
            EventHandler handler = GpsChanged;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        /// <summary>
        /// Each call wraps the exception in a new GpsErrorEventArgs. With no handlers attached, the
        /// error is dropped.
        /// </summary>
        protected void RaiseGpsError(Exception ex)
        {
            EventHandler<GpsErrorEventArgs> handler = GpsError;
            if (handler != null)
            {
                handler(this, new GpsErrorEventArgs(ex));
            }
        }
    }
}
