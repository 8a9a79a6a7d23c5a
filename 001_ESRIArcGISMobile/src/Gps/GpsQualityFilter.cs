using System;
using System.ComponentModel;
using System.Globalization;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;

namespace ESRI.ArcGIS.Mobile.Gps
{
    /// <summary>
    /// Provides read/write access to a filter that can be applied to GPS positions
    /// in an attempt to improve results.
    /// </summary>
    [XmlRoot("GpsQualityFilter")]
    public class GpsQualityFilter : IXmlSerializable, INotifyPropertyChanged
    {

        /// <summary>
        /// Provides access to the locale-neutral number format information.
        /// </summary>
        private static NumberFormatInfo NumberFormatInfo
        {
            get
            {
                // Reading and writing both use this fixed format, so a PDOP written as 6.5 reads
                // back as 6.5 under any current culture rather than appearing as 6,5.
                return CultureInfo.GetCultureInfo("en-US").NumberFormat;
            }
        }

        /// <summary>
        /// These defaults match the documented values. ReadXml overwrites all three without raising
        /// PropertyChanged.
        /// </summary>
        private bool _allowOverride = true;
        private double _maximumPdop = 6.0;
        private GpsFixStatus _fixStatus = GpsFixStatus.GpsFix;

        /// <summary>
        /// Initializes a new instance of the <see cref="GpsQualityFilter"/> class.
        /// </summary>
        public GpsQualityFilter()
        {
        }

        /// <summary>
        /// Gets or Sets whether other applications can modify the current filter parameters.
        /// </summary>
        /// <value>
        /// <c>true</c> if other applications are allowed to modify
        /// the filter parameters; otherwise, <c>false</c>.
        /// The default value is <c>true</c>.
        /// </value>
        public bool AllowOverride
        {
            get
            {
                return _allowOverride;
            }
            set
            {
                // PropertyChanged is raised only when the value actually differs, so assigning the
                // current value is silent.
                if (value != _allowOverride)
                {
                    _allowOverride = value;
                    NotifyPropertyChanged("AllowOverride");
                }
            }
        }

        /// <summary>
        /// Gets or sets the maximum positional dilution of precision (PDOP).
        /// </summary>
        /// <value>
        /// A positive double value indicating the maximum PDOP.
        /// The default value is 6.0.
        /// </value>
        public double MaximumPdop
        {
            get
            {
                return _maximumPdop;
            }
            set
            {
                if (value != _maximumPdop)
                {
                    _maximumPdop = value;
                    NotifyPropertyChanged("MaximumPdop");
                }
            }
        }

        /// <summary>
        /// Gets or sets the minimum acceptable fix status.
        /// </summary>
        /// <value>
        /// One of the <see cref="GpsFixStatus"/> values.
        /// The default value is <see cref="GpsFixStatus.GpsFix"/>.
        /// </value>
        public GpsFixStatus FixStatus
        {
            get
            {
                return _fixStatus;
            }
            set
            {
                if (value != _fixStatus)
                {
                    _fixStatus = value;
                    NotifyPropertyChanged("FixStatus");
                }
            }
        }

        #region IXmlSerializable Implementation

        /// <summary>
        /// This method is reserved and should not be used.
        /// When implementing the <see cref="T:System.Xml.Serialization.IXmlSerializable"/>'s
        /// interface, you should return a null reference (Nothing in Visual Basic)
        /// from this method, and instead, if specifying a custom schema is required, apply the 
        /// <see cref="T:XmlSchemaProviderAttribute"/> to the class.
        /// </summary>
        /// <returns>
        /// <b>null</b>
        /// </returns>
        public System.Xml.Schema.XmlSchema GetSchema()
        {
            return null;
        }

        /// <summary>
        /// Reads this instance from the specified XML stream.
        /// </summary>
        /// <param name="reader">The XML stream to read from.</param>
        /// <exception cref="ArgumentNullException">reader</exception>
        /// <exception cref="InvalidOperationException">
        /// The <paramref name="reader"/> does not contain valid data.
        /// </exception>
        public void ReadXml(System.Xml.XmlReader reader)
        {
            if (reader == null)
            {
                throw new ArgumentNullException("reader");
            }
            // A missing attribute makes GetAttribute return null. Convert turns that into false
            // and 0.0 here, while Enum.Parse below throws. The fields are assigned one by one, so
            // a failure on a later attribute leaves the earlier ones already overwritten.
            _allowOverride = Convert.ToBoolean(reader.GetAttribute("allowOverride"), NumberFormatInfo);
            _maximumPdop = Convert.ToDouble(reader.GetAttribute("maximumPdop"), NumberFormatInfo);
            // Parsing is case-sensitive, so the text must match the member name exactly as
            // WriteXml emits it. Renaming a GpsFixStatus member makes previously saved files
            // unreadable.
            _fixStatus = (GpsFixStatus)Enum.Parse(typeof(GpsFixStatus), reader.GetAttribute("fixStatus"), false);
            // Moves past the start tag. WriteXml writes attributes only, so the element has no
            // child content to consume.
            reader.Read();
        }

        /// <summary>
        /// Writes this instance to the specified XML stream.
        /// </summary>
        /// <param name="writer">The XML stream to write to.</param>
        /// <exception cref="ArgumentNullException">writer</exception>
        public void WriteXml(XmlWriter writer)
        {
            if (writer == null)
            {
                throw new ArgumentNullException("writer");
            }
            writer.WriteAttributeString("allowOverride", _allowOverride.ToString(NumberFormatInfo));
            writer.WriteAttributeString("maximumPdop", _maximumPdop.ToString(NumberFormatInfo));
            writer.WriteAttributeString("fixStatus", _fixStatus.ToString());
        }
        #endregion

        /// <summary>Creates a new object that is a memberwise copy of the current instance.</summary>
        /// 
        /// <returns>A new object that is a copy of this instance.</returns>
        public GpsQualityFilter Clone()
        {
            // This is a shallow copy. The three value fields are duplicated, and the
            // PropertyChanged backing delegate is copied too, so the clone notifies the same
            // subscribers as the original.
            return (GpsQualityFilter)MemberwiseClone();
        }

        /// <summary>
        /// Determines whether the specified filter is equivalent to this one.
        /// </summary>
        /// <param name="other">The other filter.</param>
        /// <returns>
        /// <c>true</c> if given filter is equivalent to this one;
        /// otherwise, <c>false</c>.
        /// </returns>
        public bool EquivalentTo(GpsQualityFilter other)
        {
            if (other == null)
            {
                return false;
            }
            // AllowOverride is not compared, so two filters that differ only in that flag count as
            // equivalent. The double comparison is exact, so 6.0 and 6.0000001 differ.
            if (_maximumPdop != other._maximumPdop)
            {
                return false;
            }
            if (_fixStatus != other._fixStatus)
            {
                return false;
            }
            return true;
        }

        #region INotifyPropertyChanged

        /// <summary>
        /// Event that fires when a property is changed.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        private void NotifyPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }
        #endregion

    }
}
