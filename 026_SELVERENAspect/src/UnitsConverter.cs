/*
 * Converts lengths and areas between feet and meters and picks the unit suffix for display.
 */
namespace SELVEREN.Aspect {

    using System;

    public static class UnitsConverter {
        /// <summary>
        /// Each suffix starts with a space so it can be appended directly to a number.
        /// </summary>
        public const string FEET = " ft";
        public const string METER = " m";
        public const string SQUARE_METER = " m²";
        public const string SQUARE_FEET = " ft²";

        public static double FeetToMeters(double distanceInFeet) {
            return distanceInFeet * 0.3048;
        }

        public static double MetersToFeet(double distanceInMeters) {
            // The factor 3.28084 is rounded, so 10 ft converted to 3.048 m and back gives about
            // 10.0000003 ft.
            return distanceInMeters * 3.28084;
        }

        public static double MetersSquaredToFeetSquared(double squareMeters) {
            return squareMeters * 10.7639;
        }

        public static string GetUnitString(MeasureUnit measureUnit, bool squaredUnits) {
            switch (measureUnit) {
                case MeasureUnit.Feet:
                    return squaredUnits ? SQUARE_FEET : FEET;
                case MeasureUnit.Meters:
                    return squaredUnits ? SQUARE_METER : METER;
                default:
                    // Any other unit value throws.
                    throw new ArgumentOutOfRangeException("measureUnit");
            }
        }
    }
}
