/*
 * Area units whose inherited factor counts square meters per unit, so conversion to square meters
 * multiplies by it and conversion back divides. The static factory rejects a null linear unit with
 * a GeometryException, and the Code enum gives integer identifiers for area units.
 */
using ESRI.ArcGIS.PE;
using System.Diagnostics;

namespace aldeVio
{
    public abstract class AreaUnit : Unit
    {
        public AreaUnit()
        {
        }

        public double ConvertFromSquareMeters(double squareMeters)
        {
            // Inverse of ConvertToSquareMeters: with a factor of 4, 20 square meters becomes 20 /
            // 4 = 5 units, and a round trip gives back the start value up to floating-point
            // rounding.
            return (squareMeters / this.m_factor);
        }

        public double ConvertToSquareMeters(double thisUnitValue)
        {
            // With the same factor of 4, 5 units become 4 * 5 = 20 square meters.
            return (this.m_factor * thisUnitValue);
        }

        public static AreaUnit CreateFromLinearUnit(LinearUnit linUnit)
        {
            if (linUnit != null)
            {
                Debug.Assert(false);
                return null;
            }
            // Only a null argument gets here; the assertion fires just when the shared
            // GeometryException flag is set, while the invalid_argument exception is thrown in
            // every case.
            if (GeometryException.m_assertOnException)
            {
                Debug.Assert(false);
            }
            throw new GeometryException(GeometryException.Reason.invalid_argument);
        }

        /// <summary>
        /// Lets callers tell area units from linear and angular ones by this tag instead of a type
        /// test.
        /// </summary>
        public override Unit.UnitType GetUnitType()
        {
            return Unit.UnitType.Area;
        }

        /// <summary>
        /// Its 62 values run consecutively from 0x1ab59 to 0x1ab96 with no gaps, and none repeats a
        /// value from the linear or angular Code enums, so an integer belongs to at most one of the
        /// three.
        /// </summary>
        public enum Code
        {
            VARA_US = 0x1ab96,
            SQUARE_KM150 = 0x1ab95,
            SQUARE_KM50 = 0x1ab94,
            SQUARE_SMOOT = 0x1ab93,
            SQUARE_NAUTICAL_MILE_UK = 0x1ab92,
            SQUARE_NAUTICAL_MILE_US = 0x1ab91,
            SQUARE_ROD_US = 0x1ab90,
            SQUARE_ROD = 0x1ab8f,
            SQUARE_INCH_US = 0x1ab8e,
            SQUARE_INCH = 0x1ab8d,
            SQUARE_MILLIMETER = 0x1ab8c,
            SQUARE_CENTIMETER = 0x1ab8b,
            SQUARE_DECIMETER = 0x1ab8a,
            SQUARE_LINK_SEARS_1922_TRUNC = 0x1ab89,
            SQUARE_CHAIN_SEARS_1922_TRUNC = 0x1ab88,
            SQUARE_FOOT_SEARS_1922_TRUNC = 0x1ab87,
            SQUARE_YARD_SEARS_1922_TRUNC = 0x1ab86,
            SQUARE_LINK = 0x1ab85,
            SQUARE_CHAIN = 0x1ab84,
            SQUARE_YARD_US = 0x1ab83,
            SQUARE_YARD = 0x1ab82,
            SQUARE_FOOT_BRITISH_1936 = 0x1ab81,
            SQUARE_FOOT_GOLD_COAST = 0x1ab80,
            SQUARE_MILE_STATUTE = 0x1ab7f,
            SQUARE_YARD_INDIAN_1975 = 0x1ab7e,
            SQUARE_YARD_INDIAN_1962 = 0x1ab7d,
            SQUARE_YARD_INDIAN_1937 = 0x1ab7c,
            SQUARE_YARD_INDIAN = 0x1ab7b,
            SQUARE_FOOT_INDIAN_1975 = 0x1ab7a,
            SQUARE_FOOT_INDIAN_1962 = 0x1ab79,
            SQUARE_FOOT_INDIAN_1937 = 0x1ab78,
            SQUARE_FOOT_INDIAN = 0x1ab77,
            SQUARE_FOOT_1865 = 0x1ab76,
            SQUARE_LINK_BENOIT_B = 0x1ab75,
            SQUARE_CHAIN_BENOIT_B = 0x1ab74,
            SQUARE_FOOT_BENOIT_B = 0x1ab73,
            SQUARE_YARD_BENOIT_B = 0x1ab72,
            SQUARE_LINK_BENOIT_A = 0x1ab71,
            SQUARE_CHAIN_BENOIT_A = 0x1ab70,
            SQUARE_FOOT_BENOIT_A = 0x1ab6f,
            SQUARE_YARD_BENOIT_A = 0x1ab6e,
            SQUARE_LINK_SEARS = 0x1ab6d,
            SQUARE_CHAIN_SEARS = 0x1ab6c,
            SQUARE_FOOT_SEARS = 0x1ab6b,
            SQUARE_YARD_SEARS = 0x1ab6a,
            SQUARE_LINK_CLARKE = 0x1ab69,
            SQUARE_CHAIN_CLARKE = 0x1ab68,
            SQUARE_YARD_CLARKE = 0x1ab67,
            SQUARE_KILOMETER = 0x1ab66,
            SQUARE_MILE_US = 0x1ab65,
            SQUARE_LINK_US = 0x1ab64,
            SQUARE_CHAIN_US = 0x1ab63,
            SQUARE_METER_GERMAN = 0x1ab62,
            SQUARE_NAUTICAL_MILE = 0x1ab61,
            SQUARE_FATHOM = 0x1ab60,
            SQUARE_FOOT_CLARKE = 0x1ab5f,
            SQUARE_FOOT_US = 0x1ab5e,
            SQUARE_FOOT = 0x1ab5d,
            SQUARE_METER = 0x1ab5c,
            ACRE_US = 0x1ab5b,
            ACRE = 0x1ab5a,
            HECTARE = 0x1ab59
        }
    }
}
