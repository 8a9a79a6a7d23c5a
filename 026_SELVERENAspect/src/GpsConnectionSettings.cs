using System;
using System.Xml.Serialization;

using ESRI.ArcGIS.Mobile.Gps;

using SELVEREN.Common;

namespace SELVEREN.Aspect
{
    /// <summary>
    /// Holds settings about the ArcGIS GPS connection.
    /// </summary>
    [XmlRootAttribute(ElementName = "GpsConnectionSettings",
        Namespace = "http://www.schemas.example/schema/aspect/gpsconnectionsettings", IsNullable = false)]
    [Serializable]
    public class GpsConnectionSettings
    {
        /// <summary>
        /// Gets or sets the COM port name for the GPS.
        /// </summary>
        public string PortName { get; set; }

        /// <summary>
        /// Gets or sets the baud rate for the GPS.
        /// </summary>
        public GpsBaudRate BaudRate { get; set; }

        /// <summary>
        /// Gets the default settings for the data service.
        /// </summary>
        public static GpsConnectionSettings Default
        {
            get
            {
                // A new instance is built on every call, so callers may change the result without
                // affecting later defaults.
                return new GpsConnectionSettings
                           {BaudRate = GpsBaudRate.BaudRate4800, PortName = "COM2"};
            }
        }

    }

}
