using System;
using System.Diagnostics.CodeAnalysis;
using System.ComponentModel;
using ESRI.ArcGIS.Mobile.Properties;
using ESRI.ArcGIS.Mobile.SpatialReferences;

namespace ESRI.ArcGIS.Mobile
{
    /// <summary>
    /// <para><b>Product:</b> All</para>
    /// </summary>
    public class MetricUnitLabels : ScaleBarUnitLabels
    {
        /// <summary>
        /// Creates an instance of the MetricUnitLabels class using the default unit labels.
        /// </summary>
        public MetricUnitLabels()
        {
            Kilometer = Resources.MetricScaleBarUnitLabel_Kilometers;
            Meter = Resources.MetricScaleBarUnitLabel_Meters;
            Centimeter = Resources.MetricScaleBarUnitLabel_Centimeters;
        }

        ///<summary>
        /// The kilometer label for a scale bar that uses the metric unit system. 
        ///</summary>
        [DefaultValue("km")]
        public string Kilometer { get; set; }

        ///<summary>
        /// The meter label for a scale bar that uses the metric unit system. 
        ///</summary>
        [DefaultValue("m")]
        public string Meter { get; set; }

        ///<summary>
        /// The centimeter label for a scale bar that uses the metric unit system.
        ///</summary>
        [DefaultValue("cm")]
        public string Centimeter { get; set; }

        ///<summary>
        /// Returns the unit label corresponding to the specified map/scale unit. 
        ///</summary>
        ///<param name="spatialUnit">The specified spatial unit.</param>
        public override string ToString(Unit spatialUnit)
        {
            // Any unit other than km, m or cm returns an empty string.
            if (spatialUnit == Unit.Kilometer)
                return Kilometer;
            if (spatialUnit == Unit.Meter)
                return Meter;
            if (spatialUnit == Unit.Centimeter)
                return Centimeter;
            return string.Empty;
        }

        ///<summary>
        /// Returns the String representation of each unit label.
        ///</summary>
        public override string ToString()
        {
            return Kilometer + ", " + Meter + ", " + Centimeter;
        }

        /// <summary>
        /// Check for the content equality of the unit labels. 
        /// <para>The format of the unit label is not considered.</para>
        /// </summary>
        /// <param name="other">The instance to be checked for content equality.</param>
        public override bool IsEquivalentTo(ScaleBarUnitLabels other)
        {
            var castedInstance = other as MetricUnitLabels;
            if (castedInstance == null) return false;

            // Compares with ordinal string equality, so labels that differ only in case are not
            // equivalent.
            if (Kilometer != castedInstance.Kilometer)
                return false;
            if (Meter != castedInstance.Meter)
                return false;
            return Centimeter == castedInstance.Centimeter;
        }

        /// <summary>
        /// Returns the recommended spatial reference's linear unit that is most appropriate 
        /// for a scale bar with the specified distance in the map/scene unit. 
        /// </summary>
        /// <param name="distanceInBaseUnit">The specified distance in the map/scene unit specified by the BaseUnit property. </param>
        public override Unit RecommendedUnit(double distanceInBaseUnit)
        {
            // calibrate the units between meter to centmeter and centmeter to meter for different base units
            long magnitudeDistance = Convert.ToInt64(Math.Abs(distanceInBaseUnit)).ToString().Length;
            // Magnitude is the number of digits in the rounded absolute distance, in centimetres
            // (BaseUnit). For example, 123456 has 6 digits, giving km; 500 has 3 digits, giving m;
            // 99 has 2 digits, giving cm.
            if (magnitudeDistance > 5)
                return Unit.Kilometer;
            if (magnitudeDistance > 2)
                return Unit.Meter;
            return Unit.Centimeter;
        }

        ///<summary>
        /// The smallest linear unit used on the metric scale bar.  
        /// </summary>
        public override Unit BaseUnit
        {
            get { return Unit.Centimeter; }
        }

        /// <summary>
        /// The unit system used by the scale bar.
        /// </summary>
        public override ScaleBarUnitSystem UnitSystem
        {
            get { return ScaleBarUnitSystem.Metric; }
        }

    }
}
