using System;
using System.ComponentModel;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using ESRI.ArcGIS.Mobile.SpatialReferences;
using System.Globalization;

namespace ESRI.ArcGIS.Mobile.Gps
{
    /// <summary>
    /// Contains the settings that describe how the app should stream GPS data over a network connection.
    /// </summary>
    [XmlRoot("GpsStreaming")]
    public class GpsStreamingSettings : IXmlSerializable, INotifyPropertyChanged
    {
        #region Private Members
        private GpsStreamingMode _mode;
        private int _timeInterval = 5;
        private int _distanceInterval = 10;
        private Unit _distanceUnit = Unit.Meter;
        #endregion
        #region Constructors
        /// <summary>
        /// Initializes a new instance of the GpsStreamingSettings class.
        /// </summary>
        public GpsStreamingSettings()
        {
        }
        #endregion

        #region Public Properties

        /// <summary>
        /// Indicates how the connection is held.
        /// </summary>
        public GpsStreamingMode Mode
        {
            get { return _mode; }
            set
            {
                if (value != _mode)
                {
                    _mode = value;
                    OnPropertyChanged("Mode");
                }
            }
        }

        /// <summary>
        /// Indicates the interval in seconds between connection attempts when Mode is Timed. The default is 5 seconds.
        /// </summary>        
        public int TimeInterval
        {
            get { return _timeInterval; }
            set
            {
                if (value != _timeInterval)
                {
                    _timeInterval = value;
                    OnPropertyChanged("TimeInterval");
                }
            }
        }

        /// <summary>
        /// Indicates the distance interval that the device must travel before the app attempts to connect when Mode is Distance.
        /// The default is 10.
        /// </summary>        
        public int DistanceInterval
        {
            get { return _distanceInterval; }
            set
            {
                if (value != _distanceInterval)
                {
                    _distanceInterval = value;
                    OnPropertyChanged("DistanceInterval");
                }
            }
        }

        /// <summary>
        /// Indicates the distance unit to use when Mode is Distance. The default is Meter.
        /// </summary>
        public Unit DistanceUnit
        {
            get { return _distanceUnit; }
            set
            {
                // This is a reference check, so assigning an equal but distinct Unit instance
                // still raises PropertyChanged.
                if (!object.ReferenceEquals(value, _distanceUnit))
                {
                    _distanceUnit = value;
                    OnPropertyChanged("DistanceUnit");
                }
            }
        }

        #endregion

        #region IXmlSerializable Members
        public XmlSchema GetSchema()
        {
            // Returning null follows the IXmlSerializable convention.
            return null;
        }

        public void ReadXml(XmlReader reader)
        {
            if (reader == null)
                throw new ArgumentNullException("reader");

            // Fields are assigned directly, so no PropertyChanged is raised. Convert.ToInt32
            // returns 0 for a missing attribute, not the default of 5 or 10. The invariant culture
            // matches WriteXml.
            _timeInterval = Convert.ToInt32(reader.GetAttribute("timeInterval"), CultureInfo.InvariantCulture.NumberFormat);
            _distanceInterval = Convert.ToInt32(reader.GetAttribute("distanceInterval"), CultureInfo.InvariantCulture.NumberFormat);
            int distanceUnit = Convert.ToInt32(reader.GetAttribute("distanceUnit"), CultureInfo.InvariantCulture.NumberFormat);
            // The attribute holds the FactoryCode that WriteXml stores.
            _distanceUnit = Unit.GetUnit(distanceUnit);

            // The mode attribute is optional, and _mode keeps its current value when it is absent.
            // Matching is case-insensitive.
            if (!string.IsNullOrEmpty(reader.GetAttribute("mode")))
                _mode = (GpsStreamingMode)Enum.Parse(typeof(GpsStreamingMode), reader.GetAttribute("mode"), true);

            // The element carries only attributes, so one Read moves the caller's reader past it.
            reader.Read();
        }

        public void WriteXml(XmlWriter writer)
        {
            if (writer == null)
                throw new ArgumentNullException("writer");

            writer.WriteAttributeString("timeInterval", _timeInterval.ToString(CultureInfo.InvariantCulture.NumberFormat));
            writer.WriteAttributeString("distanceInterval", _distanceInterval.ToString(CultureInfo.InvariantCulture.NumberFormat));
            // The unit is stored as its factory code, and ReadXml turns it back into a Unit.
            writer.WriteAttributeString("distanceUnit", _distanceUnit.FactoryCode.ToString());
            // The mode is stored by name, and ReadXml parses it back with Enum.Parse.
            writer.WriteAttributeString("mode", _mode.ToString());
        }
        #endregion

        #region Public Methods

        /// <summary>
        /// Returns a copy of the GpsStreamingSettings object.
        /// </summary>
        public GpsStreamingSettings Clone()
        {
            // The copy is shallow. The clone shares the same Unit instance, but its
            // PropertyChanged delegate is cleared, so the clone starts with no subscribers.
            GpsStreamingSettings clone = (GpsStreamingSettings)MemberwiseClone();
            clone.PropertyChanged = null;
            return clone;
        }

        /// <summary>
        /// Returns true if all the properties of the GpsStreamingSettings object are equivalent to the 
        /// corresponding properties of the specified GpsStreamingSettings object. False if the properties are not equivalent or
        /// the parameter is null.
        /// </summary>
        /// <param name="other"></param>
        public bool EquivalentTo(GpsStreamingSettings other)
        {
            if (other == null)
                return false;
            if (Mode != other.Mode)
                return false;
            if (DistanceInterval != other.DistanceInterval)
                return false;
            if (TimeInterval != other.TimeInterval)
                return false;
            // A null unit matches only another null unit.
            if (DistanceUnit == null)
            {
                if (other.DistanceUnit != null)
                    return false;
            }
            else if (!DistanceUnit.Equals(other.DistanceUnit))
            return false;
            return true;
        }
        #endregion

        #region INotifyPropertyChanged Members

        /// <summary>
        /// This event is fired when a property value is changed in the current GpsStreamingSettings object.
        /// </summary>
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Raises the PropertyChanged event, passing the property name as a parameter.
        /// </summary>
        /// <param name="propertyName"></param>
        protected void OnPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
        }
        #endregion
    }
}
