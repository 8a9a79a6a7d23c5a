/*
 * Serializable geometry collection options (style, interval, maximum PDOP and number of points to
 * average), written to XML under their own root element and namespace.
 */
using System;
using System.Xml.Serialization;

namespace SELVEREN.Aspect
{
    [Serializable, XmlRoot(ElementName = "GeometryCollectionSettings", 
        Namespace = "http://www.sytador.com/schema/aspect/geometrycollectionsettings", 
        IsNullable = false)]
    public class GeometryCollectionSettings
    {
        public static GeometryCollectionSettings Default
        {
            get 
            { 
                // A new object is built on every read of Default, so changing the returned object
                // never alters later defaults: Manual style, interval 0.0, MaxPdop 6 and 5 points
                // averaged.
                return new GeometryCollectionSettings()
                {
                    Style = GeometryCollectionStyle.Manual,
                    Interval = 0.0,
                    MaxPdop = 6,
                    NumberOfPointsToAverage = 5
                }; 
            }
        }

        #region Public Properties

        public double Interval { get; set; }

        public int MaxPdop { get; set; }

        public int NumberOfPointsToAverage { get; set; }

        public GeometryCollectionStyle Style { get; set; }

        #endregion
    }
}
