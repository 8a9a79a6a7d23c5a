using System;
using System.ComponentModel;

using ESRI.ArcGIS.Mobile.SpatialReferences;
using ESRI.ArcGIS.Mobile.Properties;

namespace ESRI.ArcGIS.Mobile
{
    /// <summary>
    /// Base class to support localized scale bar labels.
    /// </summary>
    public abstract class ScaleBarUnitLabels
    {
        /// <summary>
        /// Gets the unit system.
        /// </summary>
        public abstract ScaleBarUnitSystem UnitSystem { get; }

        /// <summary>
        /// Gets a value indicating the base unit used by the system.
        /// </summary>
        public abstract Unit BaseUnit { get; }

        /// <summary>
        /// Returns the localized string representation of the unit.
        /// </summary>
        /// <param name="spatialUnit">A spatial unit.</param>
        public abstract string ToString(Unit spatialUnit);

        /// <summary>
        /// Returns a string representation of this object.
        /// The localized strings may include the class name also,
        /// and additional parameterizer added.
        /// </summary>
        /// <returns>A serialized string of all parameterizers.</returns>
        /// <remarks>This method is used by the string to type converter
        /// to serialize to and from a type converter to its internal instance.</remarks>
        public abstract override string ToString();

        /// <summary>
        /// Compares with a known object whether its localized
        /// strings values are the same or not.
        /// </summary>
        /// <param name="other">An object instance.</param>
        public abstract bool IsEquivalentTo(ScaleBarUnitLabels other);

        /// <summary>
        /// Returns the recommended unit to use with this system.
        /// </summary>
        /// <param name="distance">A distance measure in native units.</param>
        /// <returns></returns>
        public abstract Unit RecommendedUnit(double distance);
    }

    /// <summary>
    /// Scale bar labels for units of measure used in the US, such as miles, yards, and feet.
    /// </summary>
    /// <remarks>
    /// If the data cannot be converted to mapping units, the application will attempt convert
    /// to the units in this class in succession of [miles, yards, feet and inches].
    /// </remarks>
    public class USCustomaryUnitLabels : ScaleBarUnitLabels
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="USCustomaryUnitLabels"/> class.
        /// </summary>
        public USCustomaryUnitLabels()
        {
            // The labels come from localized resources. The DefaultValue attributes only guide
            // designer serialization and do not set these values.
            this.Miles = Resources.USCustomaryUnitLabels_Miles;
            this.Yards = Resources.USCustomaryUnitLabels_Yards;
            this.Feet = Resources.USCustomaryUnitLabels_Feet;
            this.Inches = Resources.USCustomaryUnitLabels_Inches;
        }

        /// <summary>
        /// Gets or sets a label for the units of miles.
        /// </summary>
        [System.ComponentModel.DefaultValue("mi")]
        public string Miles
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets a label for the units of yards.
        /// </summary>
        [System.ComponentModel.DefaultValue("yd")]
        public string Yards
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets a label for the units of feet.
        /// </summary>
        [System.ComponentModel.DefaultValue("ft")]
        public string Feet
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets a label for the units of inches.
        /// </summary>
        [System.ComponentModel.DefaultValue("in")]
        public string Inches
        {
            get;
            set;
        }

        /// <summary>
        /// Returns the localized string repesentation of the unit.
        /// </summary>
        /// <param name="spatialUnit">A spatial unit.</param>
        public override string ToString(Unit spatialUnit)
        {
            if (spatialUnit == Unit.Mile)
                return this.Miles;
            if (spatialUnit == Unit.Yard)
                return this.Yards;
            if (spatialUnit == Unit.Foot)
                return this.Feet;
            if (spatialUnit == Unit.Inch)
                return this.Inches;
            // A unit outside miles, yards, feet and inches gives an empty string, never null.
            return String.Empty;
        }

        /// <summary>
        /// Returns a string representation of the state.
        /// </summary>
        /// <returns></returns>
        public override string ToString()
        {
            // The four labels joined with ", " in the fixed order miles, yards, feet, inches.
            return String.Concat(this.Miles, ", ", this.Yards, ", ",
                this.Feet, ", ", this.Inches);
        }

        public override bool IsEquivalentTo(ScaleBarUnitLabels other)
        {
            // Only another USCustomaryUnitLabels can match. Labels are compared by ordinal string
            // equality, and two null labels count as equal.
            USCustomaryUnitLabels o = other as USCustomaryUnitLabels;
            if (o == null)
                return false;
            if (this.Miles != o.Miles)
                return false;
            if (this.Yards != o.Yards)
                return false;
            if (this.Feet != o.Feet)
                return false;
            if (this.Inches != o.Inches)
                return false;
            return true;
        }

        /// <summary>
        /// Returns the recommended unit to use with this system.
        /// </summary>
        /// <param name="distanceInBaseUnit">A distance measure in native units.</param>
        /// <returns></returns>
        public override Unit RecommendedUnit(double distanceInBaseUnit)
        {
            // Thresholds are in inches, the base unit: 63360 in is 1 mile, 3600 in is 100 yards,
            // 120 in is 10 feet. For example, 2 miles (126720) gives Mile, 500 ft (6000) gives
            // Yard, 50 ft (600) gives Foot, and 100 in gives Inch. The sign is ignored, and NaN
            // fails every test and gives Inch.
            double interval = Math.Abs(distanceInBaseUnit);
            if (interval >= 63360d)
                return Unit.Mile;
            if (interval >= 3600d)
                return Unit.Yard;
            if (interval >= 120d)
                return Unit.Foot;
            return Unit.Inch;
        }

        /// <summary>
        /// Gets a value indicating the base unit used by the system.
        /// </summary>
        public override Unit BaseUnit
        {
            // The base unit is inches, so the input to RecommendedUnit is taken in inches.
            get { return Unit.Inch; }
        }

        /// <summary>
        /// Gets the unit system.
        /// </summary>
        public override ScaleBarUnitSystem UnitSystem
        {
            get { return ScaleBarUnitSystem.USCustomary; }
        }
    }
}
