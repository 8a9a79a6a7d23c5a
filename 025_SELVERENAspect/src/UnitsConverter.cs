/*
 * Converts between feet and meters and supplies the unit suffix used for display.
 */
using System;
using SELVEREN.Common;

namespace SELVEREN.Aspect
{
    public static class UnitsConverter
    {
        public const string FEET = " ft";
        public const string METER = " m";
        public const string SQUARE_METER = " m²";
        public const string SQUARE_FEET = " ft²";

        public static double FeetToMeters(double distanceInFeet)
        {
            return distanceInFeet * 0.3048;
        }

        public static double MetersToFeet(double distanceInMeters)
        {
            // 3.28084 is a rounded inverse of 0.3048, so a round trip drifts slightly: 1 ft
            // becomes 0.3048 m and then 1.000000032 ft.
            return distanceInMeters * 3.28084;
        }

        public static double MetersSquaredToFeetSquared(double squareMeters)
        {
            return squareMeters * 10.7639;
        }

        /// <summary>
        /// Each suffix starts with a space so it can follow a number directly, as in 12.5 followed
        /// by " ft" giving "12.5 ft". Any unit other than Feet or Meters throws.
        /// </summary>
        public static string GetUnitString(MeasureUnit measureUnit, bool squaredUnits)
        {
            switch (measureUnit)
            {
                case MeasureUnit.Feet:
                    return squaredUnits ? SQUARE_FEET : FEET;
                case MeasureUnit.Meters:
                    return squaredUnits ? SQUARE_METER : METER;
                default:
                    throw new ArgumentOutOfRangeException("measureUnit");
            }
        }
    }    
}
