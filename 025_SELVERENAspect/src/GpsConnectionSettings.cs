namespace SELVEREN.Aspect
{
    using System;
    using System.Xml.Serialization;
    using ESRI.ArcGIS.Mobile.Gps;

    /// <summary>
    /// Describes the settings for connecting to the Gps device.
    /// </summary>
    [Serializable]
    [XmlRoot(
        ElementName = "GpsConnectionSettings",
        Namespace = "http://www.fieldmapper.example/schema/aspect/gpsconnectionsettings",
        IsNullable = false)]
    public class GpsConnectionSettings
    {

        /// <summary>
        /// The default connection settings for the gps connection if there are no settings found.
        /// </summary>
        public static GpsConnectionSettings Default
        {
            get
            {
                return new GpsConnectionSettings 
                { 
                    BaudRate = GpsBaudRate.BaudRate4800,
                    PortName = "COM2" 
                };
            }
        }

        /// <summary>
        /// The Baud Rate for the connected gps device.
        /// </summary>
        public GpsBaudRate BaudRate
        {
            get;
            set;
        }

        /// <summary>
        /// The port name for the connected gps device.
        /// </summary>
        public string PortName
        {
            get;
            set;
        }
    }
}
