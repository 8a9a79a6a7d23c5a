/*
 * Length units whose inherited factor counts meters per unit, so conversion to meters multiplies
 * by it and conversion back divides. The static factory rejects a null area unit with a
 * GeometryException, and the Code enum lists integer identifiers for length units.
 */
using ESRI.ArcGIS.PE;
using System.Diagnostics;

namespace aldeVio
{
    public abstract class LinearUnit : Unit
    {
        public LinearUnit()
        {
        }

        public double ConvertFromMeters(double meters)
        {
            // With a factor of 1000, 2500 meters becomes 2500 / 1000 = 2.5 units.
            return (meters / this.m_factor);
        }

        public double ConvertToMeters(double thisUnitValue)
        {
            // With the same factor of 1000, 2.5 units become 2500 meters.
            return (this.m_factor * thisUnitValue);
        }

        public static LinearUnit CreateFromAreaUnit(AreaUnit areaUnit)
        {
            if (areaUnit != null)
            {
                Debug.Assert(false);
                return null;
            }
            // Reached only with a null argument; the assertion depends on the shared flag, and the
            // invalid_argument exception is thrown in every case.
            if (GeometryException.m_assertOnException)
            {
                Debug.Assert(false);
            }
            throw new GeometryException(GeometryException.Reason.invalid_argument);
        }

        public override Unit.UnitType GetUnitType()
        {
            // Callers use this tag, not the class, to tell length units from area and angular
            // ones.
            return Unit.UnitType.Linear;
        }

        /// <summary>
        /// Values fall in two separate blocks, 0x2329 to 0x2456 and 0x1a9ca to 0x1a9e7, with gaps
        /// inside each, so neighbouring names do not imply neighbouring numbers; none overlaps the
        /// area or angular codes.
        /// </summary>
        public enum Code
        {
            KM150 = 0x1a9e7,
            KM50 = 0x1a9e6,
            VARA_US = 0x1a9d7,
            SMOOT = 0x1a9d6,
            NAUTICAL_MILE_UK = 0x1a9d5,
            NAUTICAL_MILE_US = 0x1a9d4,
            ROD_US = 0x1a9d3,
            ROD = 0x1a9d2,
            INCH_US = 0x1a9d1,
            INCH = 0x1a9d0,
            MILLIMETER = 0x1a9cf,
            CENTIMETER = 0x1a9ce,
            DECIMETER = 0x1a9cd,
            YARD_US = 0x1a9ca,
            LINK_SEARS_1922_TRUNC = 0x2456,
            CHAIN_SEARS_1922_TRUNC = 0x2455,
            FOOT_SEARS_1922_TRUNC = 0x2454,
            YARD_SEARS_1922_TRUNC = 0x238b,
            LINK = 0x238a,
            CHAIN = 0x2389,
            YARD = 0x2388,
            FOOT_BRITISH_1936 = 0x2387,
            FOOT_GOLD_COAST = 0x2386,
            MILE_STATUTE = 0x2385,
            YARD_INDIAN_1975 = 0x237f,
            YARD_INDIAN_1962 = 0x237e,
            YARD_INDIAN_1937 = 0x237d,
            YARD_INDIAN = 0x237c,
            FOOT_INDIAN_1975 = 0x237b,
            FOOT_INDIAN_1962 = 0x237a,
            FOOT_INDIAN_1937 = 0x2379,
            FOOT_INDIAN = 0x2378,
            FOOT_1865 = 0x236e,
            LINK_BENOIT_B = 0x2367,
            CHAIN_BENOIT_B = 0x2366,
            FOOT_BENOIT_B = 0x2365,
            YARD_BENOIT_B = 0x2364,
            LINK_BENOIT_A = 0x235d,
            CHAIN_BENOIT_A = 0x235c,
            FOOT_BENOIT_A = 0x235b,
            YARD_BENOIT_A = 0x235a,
            LINK_SEARS = 0x2353,
            CHAIN_SEARS = 0x2352,
            FOOT_SEARS = 0x2351,
            YARD_SEARS = 0x2350,
            LINK_CLARKE = 0x234f,
            CHAIN_CLARKE = 0x234e,
            YARD_CLARKE = 0x234d,
            KILOMETER = 0x234c,
            MILE_US = 0x234b,
            LINK_US = 0x234a,
            CHAIN_US = 0x2349,
            METER_GERMAN = 0x2347,
            NAUTICAL_MILE = 0x2346,
            FATHOM = 0x2336,
            FOOT_CLARKE = 0x232d,
            FOOT_US = 0x232b,
            FOOT = 0x232a,
            METER = 0x2329
        }
    }
}
