/*
 * Base for all units: each carries a factor toward its kind's base unit, ConvertUnits scales
 * values by the factor the source unit reports for the target, and Create builds a linear, angular
 * or area unit from an integer id through the projection engine factory, throwing
 * GeometryException when none fits.
 */
namespace aldeVio
{
    using ESRI.ArcGIS.PE;
    using System.Diagnostics;

    public abstract class Unit
    {
        /// <summary>
        /// Base units in one of this unit; subclasses multiply by it to reach the base unit and
        /// divide to leave it, and GetUnitToBaseFactor exposes it.
        /// </summary>
        protected double m_factor;

        public Unit()
        {
        }

        /// <summary>
        /// The factor is computed once; both arrays need at least countIn entries, a countIn of
        /// zero or less writes nothing, and valueOut may be valueIn since each slot is read before
        /// it is written.
        /// </summary>
        public static void ConvertUnits(double[] valueIn, int countIn, Unit unitFrom, Unit unitTo, double[] valueOut)
        {
            double factor = unitFrom.GetConversionFactor(unitTo);
            for (int i = 0; i < countIn; i++)
            {
                valueOut[i] = valueIn[i] * factor;
            }
        }

        public static double ConvertUnits(double valueIn, Unit unitFrom, Unit unitTo)
        {
            return (unitFrom.GetConversionFactor(unitTo) * valueIn);
        }

        public static Unit Create(int id)
        {
            AutoPEUnit autoUnit = new AutoPEUnit(ESRI.ArcGIS.PE.PeFactory.unit(id));
            // When no plain unit matches the id, the same id is retried as an area unit.
            if (autoUnit.op_LogicalNot())
            {
                AutoPEAreaUnit autoArea = new AutoPEAreaUnit(ESRI.ArcGIS.PE.PeFactory.areaunit(id));
                ESRI.ArcGIS.PE.PeAreaunit peArea = autoArea.op_Implicit();
                if (peArea != null)
                {
                    Debug.Assert(ESRI.ArcGIS.PE.PeFactory.getType(peArea) == 67108864);
                    return new AreaUnitImpl(peArea);
                }
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            }
            ESRI.ArcGIS.PE.PeUnit unit = autoUnit.op_Implicit();
            // Type 256 maps to a linear unit and 512 to an angular one; any other type falls
            // through to the exception.
            if (ESRI.ArcGIS.PE.PeFactory.getType(unit) == 256)
            {
                return new LinearUnitImpl(unit);
            }
            if (ESRI.ArcGIS.PE.PeFactory.getType(unit) == 512)
            {
                return new AngularUnitImpl(unit);
            }
            if (GeometryException.m_assertOnException)
            {
                Debug.Assert(false);
            }
            throw new GeometryException(GeometryException.Reason.invalid_argument);
        }

        public abstract string GetAbbreviation();
        public abstract int GetID();
        public abstract double GetConversionFactor(Unit dstUnit);
        public abstract string GetDisplayName();
        public abstract string GetName();

        public double GetUnitToBaseFactor()
        {
            return this.m_factor;
        }

        public abstract string GetPluralDisplayName();
        public abstract Unit.UnitType GetUnitType();

        public enum UnitType
        {
            Area = 2,
            Angular = 1,
            Linear = 0
        }
    }
}
