/*
 * Angle units whose inherited factor counts radians per unit: converting to radians multiplies by
 * it, converting back divides, and the Code values give the angular units as integers.
 */
using ESRI.ArcGIS.PE;

namespace aldeVio
{
    public abstract class AngularUnit : Unit
    {
        public AngularUnit()
        {
        }

        public double ConvertFromRadians(double radians)
        {
            // For example, a factor of 0.5 turns 2 radians into 2 / 0.5 = 4 units.
            return (radians / this.m_factor);
        }

        public double ConvertToRadians(double thisUnitValue)
        {
            return (this.m_factor * thisUnitValue);
        }

        public override Unit.UnitType GetUnitType()
        {
            return Unit.UnitType.Angular;
        }

        public enum Code
        {
            RADIAN = 0x238d,
            MINUTE = 0x238f,
            SECOND = 0x2390,
            GON = 0x2392,
            DEGREE = 0x238e,
            SECOND_CENTESIMAL = 0x2399,
            MINUTE_CENTESIMAL = 0x2398,
            GRAD = 0x2391,
            MICRORADIAN = 0x2395,
            MIL_6400 = 0x239a
        }
    }
}
