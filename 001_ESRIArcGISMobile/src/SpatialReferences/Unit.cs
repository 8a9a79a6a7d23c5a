using System;
using System.Collections.Generic;
using ESRI.ArcGIS.PE;

namespace ESRI.ArcGIS.Mobile.SpatialReferences
{
    /// <summary>
    /// Represents a unit that is associated with a spatial reference.
    /// </summary>
    public sealed class Unit : IEquatable<Unit>
    {
        /// <summary>
        /// For linear units this holds the number of meters per unit; for angular units, the number
        /// of radians per unit.
        /// </summary>
        private double _factor;

        /// <summary>
        /// Cache keyed by the FactoryCode of each unit built. Instances are shared by all callers
        /// and never removed.
        /// </summary>
        private static Dictionary<int, Unit> s_unitCollection = new Dictionary<int, Unit>();
        private static object _lockObject = new object();

        internal Unit(SpatialReference spatialReference)
        {
            // This constructor does not go through GetUnit, so the unit it builds is never placed
            // in the shared cache.
            Initialize(spatialReference.PeCoordsys);
        }

        internal Unit(int factoryCode)
        {
            PeUnit unit = null;
            PeAreaunit areaUnit = null;

            try
            {
                // Codes of 9000 and below are never passed to the factory. They all produce the
                // same placeholder unit, built from a name and a factor of 1, with FactoryCode
                // forced to 0.
                if (factoryCode <= 9000)
                {
                    unit = new PeUnit("Unknown", 1);
                    if (unit.getType() == PeType.PE_TYPE_ANGUNIT)
                        IsAngular = true;
                    else
                        IsAngular = false;

                    if (unit.getType() == PeType.PE_TYPE_AREAUNIT)
                        IsArea = true;
                    else
                        IsArea = false;

                    UnitName = unit.getName();
                    FactoryCode = 0;
                    _factor = unit.getUnitFactor();
                }
                else
                {
                    unit = PeFactory.unit(factoryCode);
                    if (unit != null)
                    {
                        if (unit.getType() == PeType.PE_TYPE_ANGUNIT)
                            IsAngular = true;
                        else
                            IsAngular = false;

                        if (unit.getType() == PeType.PE_TYPE_AREAUNIT)
                            IsArea = true;
                        else
                            IsArea = false;

                        UnitName = unit.getName();
                        FactoryCode = PeFactory.getCode(unit);
                        _factor = unit.getUnitFactor();
                    }
                    else
                    {
                        // When the factory has no linear or angular unit for the code, the
                        // area-unit table is tried next. A code found in neither leaves UnitName
                        // null, FactoryCode 0 and the factor 0.
                        areaUnit = PeFactory.areaunit(factoryCode);
                        if (areaUnit != null)
                        {
                            IsAngular = false;
                            if (areaUnit.getType() == PeType.PE_TYPE_AREAUNIT)
                                IsArea = true;
                            else
                                IsArea = false;

                            UnitName = areaUnit.getName();
                            FactoryCode = PeFactory.getCode(areaUnit);
                            _factor = areaUnit.getUnitFactor();
                        }
                    }
                }
            }
            finally
            {
                if (unit != null)
                    unit.Delete();
                if (areaUnit != null)
                    areaUnit.Delete();
            }
        }

        /// <summary>
        /// Gets a linear or square unit.
        /// </summary>
        /// <param name="factoryCode">Unit identifier on where to initialize from.</param>
        /// <returns>A new Unit instance.</returns>
        public static Unit GetUnit(int factoryCode)
        {
            // One lock guards both the lookup and the insert, so two threads asking for the same
            // new code cannot both add an entry.
            lock (_lockObject)
            {
                Unit unitFind;
                if (s_unitCollection.TryGetValue(factoryCode, out unitFind))
                    return unitFind;

                var newUnit = new Unit(factoryCode);
                // The entry is stored under the code that was asked for, not the code the new unit
                // reports, so a unit that reports code 0 does not replace the cached Unknown entry.
                s_unitCollection[factoryCode] = newUnit;

                return newUnit;
            }
        }

        /// <summary>
        /// <para>Gets the square unit that is equivalent to the given linear unit.</para>
        /// <para>If the given unit is already a square unit, the method returns that given unit.</para>
        /// <para>If the given unit is angular, meters are assumed.</para>
        /// </summary>
        /// <param name="unit">The unit to convert.</param>
        /// <returns>Returns the square unit that is equivalent to the given linear unit, or null (Nothing) if not found.</returns>
        public static Unit GetSquareUnitForLinearUnit(Unit unit)
        {
            // Area units pass through unchanged. For linear and angular units, only the seven
            // codes listed below map to a square unit; any other code yields null.
            if (unit.IsArea)
                return unit;

            switch (unit.FactoryCode)
            {
                case Unit.FactoryCodes.Meter:
                    return SquareMeter;
                case Unit.FactoryCodes.Foot:
                    return SquareFeet;
                case Unit.FactoryCodes.FootUs:
                    return SquareFeetUS;
                case Unit.FactoryCodes.MileUs:
                    return SquareMiles;
                case Unit.FactoryCodes.Kilometer:
                    return SquareKilometers;
                case Unit.FactoryCodes.Yard:
                    return SquareYards;
                case Unit.FactoryCodes.YardUs:
                    return SquareYardsUS;
                default:
                    return null;
            }
        }

        /// <summary>
        /// <para>Gets the linear unit that is equivalent to the given square unit.</para>
        /// <para>If the given unit is a linear unit, the method returns that given unit.</para>
        /// </summary>
        /// <param name="unit">The unit to convert.</param>
        /// <returns>Returns the linear unit that is equivalent to the given square unit, or null (Nothing) if not found.</returns>
        public static Unit GetLinearUnitForSquareUnit(Unit unit)
        {
            // Anything that is not an area unit, angular units included, comes back unchanged.
            if (!unit.IsArea)
                return unit;

            switch (unit.FactoryCode)
            {
                case Unit.FactoryCodes.SquareMeter:
                    return Meter;
                case Unit.FactoryCodes.SquareFeet:
                    return Foot;
                case Unit.FactoryCodes.SquareFeetUS:
                    return FootUS;
                case Unit.FactoryCodes.SquareMiles:
                    return Mile;
                case Unit.FactoryCodes.SquareKilometers:
                    return Kilometer;
                case Unit.FactoryCodes.SquareYards:
                    return Yard;
                case Unit.FactoryCodes.SquareYardsUS:
                    return YardUS;
                default:
                    return null;
            }
        }

        /// <summary>
        /// Gets list of common linear units that can be used as arguments to UomToMeters or MetersToUom methods.
        /// </summary>
        public static IList<Unit> GetCommonLinearUnits()
        {
            // A new list is built on each call, so callers may change it freely. Its entries are
            // the shared cached instances, however, not copies.
            return new List<Unit>
            {
                Meter,
                Centimeter,
                Millimeter,
                Kilometer,
                Foot,
                Yard,
                Inch,
                Mile,
                NauticalMile
            };
        }

        #region Static Unit Properties

        /// <summary>
        /// Gets the degrees unit.
        /// </summary>
        public static Unit Degree
        {
            // Each of these shortcuts goes through GetUnit, so repeated calls return the same
            // cached instance.
            get { return GetUnit(FactoryCodes.Degree); }
        }

        /// <summary>
        /// Gets the Foot.
        /// </summary>
        public static Unit Foot
        {
            get { return GetUnit(FactoryCodes.Foot); }
        }

        /// <summary>
        /// Gets the Foot US.
        /// </summary>
        public static Unit FootUS
        {
            get { return GetUnit(FactoryCodes.FootUs); }
        }

        /// <summary>
        /// Gets the Yard.
        /// </summary>
        public static Unit Yard
        {
            get { return GetUnit(FactoryCodes.Yard); }
        }

        /// <summary>
        /// Gets the Yard US.
        /// </summary>
        public static Unit YardUS
        {
            get { return GetUnit(FactoryCodes.YardUs); }
        }

        /// <summary>
        /// Gets the Mile US.
        /// </summary>
        public static Unit Mile
        {
            get { return GetUnit(FactoryCodes.MileUs); }
        }

        /// <summary>
        /// Gets the Nautical Mile.
        /// </summary>
        public static Unit NauticalMile
        {
            get { return GetUnit(FactoryCodes.NauticalMile); }
        }

        /// <summary>
        /// Gets the Meter.
        /// </summary>
        public static Unit Meter
        {
            get { return GetUnit(FactoryCodes.Meter); }
        }

        /// <summary>
        /// Gets the kilometer.
        /// </summary>
        public static Unit Kilometer
        {
            get { return GetUnit(FactoryCodes.Kilometer); }
        }

        /// <summary>
        /// Gets the Centimeter.
        /// </summary>
        public static Unit Centimeter
        {
            get { return GetUnit(FactoryCodes.Centimeter); }
        }

        /// <summary>
        /// Gets the Millimeter.
        /// </summary>
        public static Unit Millimeter
        {
            get { return GetUnit(FactoryCodes.Millimeter); }
        }

        /// <summary>
        /// Gets the Inch.
        /// </summary>
        public static Unit Inch
        {
            get { return GetUnit(FactoryCodes.Inch); }
        }

        /// <summary>
        /// Gets the hectare
        /// </summary>
        public static Unit Hectare
        {
            get { return GetUnit(FactoryCodes.Hectare); }
        }

        /// <summary>
        /// Gets the acre
        /// </summary>
        public static Unit Acre
        {
            get { return GetUnit(FactoryCodes.Acre); }
        }

        /// <summary>
        /// Gets the Acre US
        /// </summary>
        public static Unit AcreUS
        {
            get { return GetUnit(FactoryCodes.AcreUS); }
        }

        /// <summary>
        /// Gets the square meter.
        /// </summary>
        public static Unit SquareMeter
        {
            get { return GetUnit(FactoryCodes.SquareMeter); }
        }

        /// <summary>
        /// Gets the Square Miles
        /// </summary>
        public static Unit SquareMiles
        {
            get { return GetUnit(FactoryCodes.SquareMiles); }
        }

        /// <summary>
        /// Gets the Square Yards
        /// </summary>
        public static Unit SquareYards
        {
            get { return GetUnit(FactoryCodes.SquareYards); }
        }

        /// <summary>
        /// Gets the Square Yards US
        /// </summary>
        public static Unit SquareYardsUS
        {
            get { return GetUnit(FactoryCodes.SquareYardsUS); }
        }

        /// <summary>
        /// Gets the Square Kilometers
        /// </summary>
        public static Unit SquareKilometers
        {
            get { return GetUnit(FactoryCodes.SquareKilometers); }
        }

        /// <summary>
        /// Gets the Square Feet
        /// </summary>
        public static Unit SquareFeet
        {
            get { return GetUnit(FactoryCodes.SquareFeet); }
        }

        /// <summary>
        /// Gets the Square Feet US
        /// </summary>
        public static Unit SquareFeetUS
        {
            get { return GetUnit(FactoryCodes.SquareFeetUS); }
        }

        /// <summary>
        /// Gets an instance of the type Unit, where the FactoryCode value is zero.
        /// </summary>
        public static Unit Unknown
        {
            // Code 0 falls into the placeholder branch of the constructor, whose factor is 1.
            get { return GetUnit(0); }
        }

        #endregion

        #region Private Methods

        private void Initialize(PeCoordsys coordsys)
        {
            //GCS
            PeUnit unit;
            // A geographic coordinate system takes its unit from the geographic unit. Every other
            // type is treated as projected, and its linear unit is used.
            if (coordsys.getType() == PeType.PE_TYPE_GEOGCS)
            {
                unit = (coordsys as PeGeogcs).getUnit();
                FactoryCode = Convert.ToInt32(PeFactory.getCode(unit));
                if (unit.getType() == 512)
                    IsAngular = true;
                UnitName = unit.getName();
                _factor = ((PeUnit)(unit)).getUnitFactor();
            }
            else //PCS
            {
                // Projected units are always linear, so IsAngular is cleared. IsArea is never set
                // on this path and stays at its default of false.
                PeLinunit pcsUnit = (coordsys as PeProjcs).getUnit();
                FactoryCode = Convert.ToInt32(PeFactory.getCode(pcsUnit));
                IsAngular = false;
                UnitName = pcsUnit.getName();
                _factor = ((PeUnit)(pcsUnit)).getUnitFactor();
            }
        }

        #endregion

        /// <summary>
        /// Gets the factory code associated with this unit.
        /// </summary>
        /// <value>The unique factory identifier.</value>
        public int FactoryCode { get; private set; }

        /// <summary>
        /// Returns the unit name.
        /// </summary>
        public override string ToString()
        {
            return UnitName;
        }

        /// <summary>
        /// Gets the unit name.
        /// </summary>
        /// <value>For example: degree, foot_us, acre. The unit's name is the unit's text description.</value>
        public string UnitName { get; private set; }

        /// <summary>
        /// Gets whether the unit is an angular unit.
        /// </summary>
        /// <value><c>true</c> if angular unit, <c>false</c> otherwise.</value>
        public bool IsAngular { get; private set; }

        /// <summary>
        /// Gets whether the unit is an square unit.
        /// </summary>
        /// <value><c>true</c> if square unit, <c>false</c> otherwise.</value>
        public bool IsArea { get; private set; }

        /// <summary>
        /// Gets the unit factor.
        /// </summary>
        /// <value>For linear units, this is the number of meters per unit.
        /// For angular units, this is the number of radians per unit.</value>
        public double Factor { get { return _factor; } }

        /// <summary>
        /// <para>Converts a distance value from one linear or angular unit to another.</para>
        /// <para>Or converts a square unit value from one square unit to another.</para>
        /// <para>Angular units have no effect in converting square units, so they are considered linear units.</para>
        /// </summary>
        /// <param name="value">Value to convert.</param>
        /// <param name="sourceUnit">Unit of value.</param>
        /// <param name="targetUnit">Unit to convert to.</param>
        /// <exception cref="ArgumentNullException">sourceUnit or targetUnit is null</exception>
        /// <exception cref="ArgumentException">sourceUnit and targetUnit are not both linear units or not both square units.</exception>
        public static double FromUnitToUnit(double value, Unit sourceUnit, Unit targetUnit)
        {
            if (sourceUnit == null)
                throw new ArgumentNullException("sourceUnit");
            if (targetUnit == null)
                throw new ArgumentNullException("targetUnit");
            // Mixing a square unit with a linear or angular unit is rejected here. Conversion
            // between those kinds goes through FromSquareUnitToSquareUnit instead.
            if (sourceUnit.IsArea != targetUnit.IsArea)
                throw new ArgumentException("sourceUnit and targetUnit need to be both linear or square units.");

            // Equal units return the value untouched, with no factor arithmetic and so no
            // rounding.
            if (sourceUnit.Equals(targetUnit))
                return value;

            // When both units are of the same kind, the value passes through the base unit: value
            // × source factor ÷ target factor. Example: 10 feet to meters is 10 × 0.3048 ÷ 1,
            // which is 3.048.
            if (sourceUnit.IsAngular == targetUnit.IsAngular && sourceUnit.IsArea == sourceUnit.IsArea)
                return value * sourceUnit.Factor / targetUnit.Factor;

            // An angular source is first turned into meters through MeterUnitFactor, then
            // converted again from Meter to the target.
            if (sourceUnit.IsAngular)
                return FromUnitToUnit(sourceUnit.MeterUnitFactor * value, Unit.Meter, targetUnit);

            //Assuming Geographic unit is degree, 1 degree nearly = 111194.87222222223 meters
            var valueInMeter = value * sourceUnit.Factor / Unit.Degree.MeterUnitFactor;
            return FromUnitToUnit(valueInMeter, Unit.Degree, targetUnit);
        }

        /// <summary>
        /// Converts an square unit value from one square unit to another.
        /// </summary>
        /// <param name="squareValue">Square value to convert.</param>
        /// <param name="sourceUnit">Square unit of squareValue.</param>
        /// <param name="targetUnit">Square unit to convert to.</param>
        /// <exception cref="ArgumentNullException">sourceUnit is null</exception>
        /// <exception cref="ArgumentOutOfRangeException">squareValue is less than zero.</exception>
        public static double FromSquareUnitToSquareUnit(double squareValue, Unit sourceUnit, Unit targetUnit)
        {
            if (sourceUnit == null)
                throw new ArgumentNullException("sourceUnit");
            // Negative areas are rejected. Zero is allowed and converts to zero.
            if (squareValue < 0)
                throw new ArgumentOutOfRangeException("squareValue");

            if (sourceUnit.Equals(targetUnit))
                return squareValue;

            // An angular source is squared into square meters first, and Meter becomes the source,
            // so the branches below only ever see linear or area units.
            if (sourceUnit.IsAngular)
            {
                squareValue = squareValue * sourceUnit.MeterUnitFactor * sourceUnit.MeterUnitFactor;
                sourceUnit = Unit.Meter;
            }

            if (!sourceUnit.IsArea && !targetUnit.IsArea)
            {
                // Both units are linear, so the length ratio is squared. Example: 1 unit of 3
                // feet, converted feet to meters, gives 3 × 0.3048 × 0.3048.
                var valueInMeter = FromUnitToUnit(1, sourceUnit, targetUnit);
                return squareValue * valueInMeter * valueInMeter;
            }

            if (sourceUnit.IsArea && targetUnit.IsArea)
            {
                // Both units are already square units, so their ratio applies once with no
                // squaring.
                var valueInMeter = FromUnitToUnit(1, sourceUnit, targetUnit);
                return squareValue * valueInMeter;
            }

            if (!sourceUnit.IsArea && targetUnit.IsArea)
            {
                // The linear source is replaced by its square unit. GetSquareUnitForLinearUnit
                // returns null for any unit it does not list, and FromUnitToUnit then throws
                // ArgumentNullException.
                var valueInMeter = FromUnitToUnit(1, GetSquareUnitForLinearUnit(sourceUnit), targetUnit);
                return squareValue * valueInMeter;
            }

            if (sourceUnit.IsArea && !targetUnit.IsArea)
            {
                // The linear target is replaced by its square unit, with the same null outcome for
                // units that are not listed.
                var valueInMeter = FromUnitToUnit(1, sourceUnit, GetSquareUnitForLinearUnit(targetUnit));
                return squareValue * valueInMeter;
            }
            // Reached only if none of the four flag combinations above matched.
            return Double.NaN;
        }

        /// <summary>
        /// Values in Inches
        /// </summary>
        public double InchUnitFactor
        {
            get
            {
                Unit cInch = Unit.Inch;
                if (!IsAngular)
                    return Unit.FromUnitToUnit(1, this, cInch);

                // For an angular unit, the value is first expressed in degrees, then multiplied by
                // the meters-per-degree figure noted in FromUnitToUnit, then divided by the inch
                // factor. Example: 1 degree gives 111194.87222222223 divided by the inch unit's
                // Factor.
                return Unit.FromUnitToUnit(1, this, Degree) * 111194.87222222223 / cInch.Factor;
            }
        }

        /// <summary>
        /// Values in Meters
        /// </summary>
        public double MeterUnitFactor
        {
            get
            {
                Unit cMeter = Unit.Meter;
                // A linear unit converts directly. For Foot, this gives that unit's Factor divided
                // by Meter's Factor.
                if (!IsAngular)
                    return Unit.FromUnitToUnit(1, this, cMeter);

                // Same route as InchUnitFactor, with meters as the target. One radian, for
                // example, becomes about 57.2958 degrees times the meters-per-degree figure.
                return Unit.FromUnitToUnit(1, this, Degree) * 111194.87222222223 / cMeter.Factor;
            }
        }

        /// <summary>
        /// Determines whether the specified object is equal to the current object.
        /// </summary>
        /// <param name="obj">The object to compare with the current object.</param>
        public override bool Equals(object obj)
        {
            if (obj == null)
                return false;

            Unit unit = obj as Unit;
            if (unit == null)
                return false;

            return Equals(unit);

        }

        /// <summary>
        /// Serves as a hash function for a particular type. GetHashCode is suitable for use in hashing algorithms and data structures such as a hash table.
        /// </summary>
        /// <returns>A hash code for the current Object.</returns>
        public override int GetHashCode()
        {
            // Codes above 9000 hash by code alone, matching Equals, which treats two such units as
            // equal whenever their codes match. Any other unit hashes on its angular flag and
            // factor, which are among the fields Equals compares for those units.
            if (FactoryCode > 9000)
                return FactoryCode.GetHashCode();

            return string.Format("{0}{1}", IsAngular, Factor).GetHashCode();
        }

        /// <summary>
        /// Indicates whether the current object is equal to another object of the same type.
        /// </summary>
        /// <param name="other">A object to compare with this object.</param>
        public bool Equals(Unit other)
        {
            if (other == null) return false;
            // A factory-issued code above 9000 identifies the unit fully, so no other field needs
            // to be compared.
            if (this.FactoryCode > 9000 && this.FactoryCode == other.FactoryCode)
                return true;

            // Units with code 0, or other low codes, are equal only when their code, kind flags
            // and exact factor all match.
            if (this.FactoryCode != other.FactoryCode)
                return false;

            if (this.IsAngular != other.IsAngular || this.IsArea != other.IsArea)
                return false;

            if (this.Factor != other.Factor)
                return false;

            return true;
        }

        #region Constant Data

        /// <summary>
        /// List of unit FactoryCode values that are use by ArcGIS.
        /// </summary>
        public static class FactoryCodes
        {
            /// <summary>
            /// Unit FactoryCode for meters.
            /// </summary>
            public const int Meter = 9001;

            /// <summary>
            /// Unit FactoryCode for feet.
            /// </summary>
            public const int Foot = 9002;

            /// <summary>
            /// Unit FactoryCode for US feet.
            /// </summary>
            public const int FootUs = 9003;

            /// <summary>
            /// Unit FactoryCode for nautical mile.
            /// </summary>
            public const int NauticalMile = 9030;

            /// <summary>
            /// Unit FactoryCode for US mile.
            /// </summary>
            public const int MileUs = 9035;

            /// <summary>
            /// Unit FactoryCode for kilometer.
            /// </summary>
            public const int Kilometer = 9036;
            /// <summary>
            /// Unit FactoryCode for yard.
            /// </summary>
            public const int Yard = 9096;
            /// <summary>
            /// Unit FactoryCode for US yard.
            /// </summary>
            public const int YardUs = 109002;

            /// <summary>
            /// Unit FactoryCode for decimeters.
            /// </summary>
            public const int Decimeter = 109005;

            /// <summary>
            /// Unit FactoryCode for centimeters.
            /// </summary>
            public const int Centimeter = 109006;

            /// <summary>
            /// Unit FactoryCode for millimeters.
            /// </summary>
            public const int Millimeter = 109007;

            /// <summary>
            /// Unit FactoryCode for inch.
            /// </summary>
            public const int Inch = 109008;

            /// <summary>
            /// Unit FactoryCode for US inch.
            /// </summary>
            public const int InchUs = 109009;

            /// <summary>
            /// Unit FactoryCode for degrees.
            /// </summary>
            public const int Degree = 9102;

            /// <summary>
            /// Unit FactoryCode for hectare.
            /// </summary>
            public const int Hectare = 109401;

            /// <summary>
            /// Unit FactoryCode for acre.
            /// </summary>
            public const int Acre = 109402;
            /// <summary>
            /// Unit FactoryCode for US acre.
            /// </summary>
            public const int AcreUS = 109403;

            /// <summary>
            /// Unit FactoryCode for square meter.
            /// </summary>
            public const int SquareMeter = 109404;
            /// <summary>
            /// Unit FactoryCode for square foot.
            /// </summary>
            public const int SquareFeet = 109405;
            /// <summary>
            /// Unit FactoryCode for US square foot.
            /// </summary>
            public const int SquareFeetUS = 109406;
            /// <summary>
            /// Unit FactoryCode for Square Yard.
            /// </summary>
            public const int SquareYards = 109442;
            /// <summary>
            /// Unit FactoryCode for US Square Yard.
            /// </summary>
            public const int SquareYardsUS = 109443;
            /// <summary>
            /// Unit FactoryCode for Square Mile.
            /// </summary>
            public const int SquareMiles = 109413;
            /// <summary>
            /// Unit FactoryCode for Square Kilometer.
            /// </summary>
            public const int SquareKilometers = 109414;
        }

        #endregion
    }
}
