/*
 * Settings for collecting geometry, serialized as the XML root GeometryCollectionSettings.
 */
using System;
using System.Xml.Serialization;

namespace SELVEREN.Aspect
{
    [Serializable]
    [XmlRoot("GeometryCollectionSettings", Namespace = "http://www.fieldsurvey.example/schema/aspect/geometrycollectionsettings", IsNullable = false)]
    public class GeometryCollectionSettings
    {
        /// <summary>
        /// Returns a new instance on each call, so callers may change it: manual style, interval
        /// 0.0, a maximum PDOP of 6 and 5 points to average.
        /// </summary>
        public static GeometryCollectionSettings Default
        {
            get { return new GeometryCollectionSettings { Style = GeometryCollectionStyle.Manual, Interval = 0.0, MaxPdop = 6, NumberOfPointsToAverage = 5 }; }
        }

        public double Interval { get; set; }
        public int MaxPdop { get; set; }
        public int NumberOfPointsToAverage { get; set; }
        public GeometryCollectionStyle Style { get; set; }
    }
}
