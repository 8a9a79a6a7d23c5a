using System;
using System.Diagnostics;

namespace aldeVio
{

internal struct SpatialReferencePrecisionDescriptor
{
	public enum Precision
	{	
		enumFloatingPoint	= 2,
		enumInteger64		= 1,
		enumInteger32		= 0
	}
	
private double	m_falseX;
private double	m_falseY;
private double	m_unitsXY;	// number of grid units per meter or degree;
							// units of this quatnity : grid_unit / ( 1.0 m or 1.0 deg )
							
private double	m_falseZ;
private double	m_unitsZ;	// number of grid units per meter; 
							//units of this quatnity : grid_unit /1 m

private double	m_falseM;
private double	m_unitsM;  //number of grid units per meter; 
						// units of this quatnity : grid_unit /1 m
							

private double	m_toleranceXY;  // in m/deg
private double	m_toleranceZ;   // in m
private double	m_toleranceM;   // in m

private	SpatialReferencePrecisionDescriptor.Precision m_precision;

// idea behind "snapping" the precision is that we do not want to waste 
// too many bits to scatter vertices coordinates over the entire range of 64 bit integers
// but we also do not want to scatter the x and y by more or less across the x and y ranges of
// -180 degree to + 180 degree. The fix is to allow x and y (which by statement above can differ only
// in the floor) to spread only the same range, which is   m_unitsXY * (range of x values).
// NOTE: for higher precision, 64 bit we are ok by snapping the values.
// For the 32 bits it may be prudent to go back to the semantics where  we specify the
// "grid res", and if 64 bit is not enough to give it, set the unit to be  min_admissable_precision
// Doing so, we might lose the precision in y but is any such data is very unlikely.
// (where specifying 64 bit integer for grid precision hgas gone to decoding it to floor and unint and computing the 32 bit
// precision as snapping the 64 bit one.)

private void _SnapPrecision()
{
	long maxInt;
	switch (m_precision)
	{
		case Precision.enumInteger64:
		{
			maxInt = 9007199254740990; // largest integer range a double holds exactly
			break;
		}
		case Precision.enumInteger32:
		{
			maxInt = 2147483645; // max that Arcobjects Geometry uses
			break;
		}
		// Floating-point precision has no integer grid, so there is nothing to snap.
		default:
			return;
	} 
	double diffX, diffY;
	double maxRange = maxInt;
	double unitY = maxRange / m_unitsXY;
	// Adding at falseX's magnitude and subtracting back gives the span a double can actually hold
	// there, which may differ from unitY once rounding occurs.
	diffX =  (m_falseX + unitY) - m_falseX;
	// If the grid over that span would pass maxInt, the resolution is lowered so the span fits
	// exactly into maxInt cells. Y is checked after X against the possibly lowered value.
	if ((long) (m_unitsXY * (diffX)) > maxInt)
	{
		m_unitsXY = maxRange / diffX;
	}

	diffY  = (m_falseY + unitY) - m_falseY;

	if ((long) (m_unitsXY * (diffY )) > maxInt)
	{
		m_unitsXY = maxRange / diffY;
	}	
}



public void _Init(PeCoordSysValue horzSys, ESRI.ArcGIS.PE.PeVertcs vertCS, Precision precision)
{
	Debug.Assert(horzSys != null);
	// Set as default the floating point
	_Init();

	if (precision != Precision.enumInteger32 &&
		precision != Precision.enumInteger64)
	{
		if (GeometryException.m_assertOnException)
			Debug.Assert(false); // unexpected input parameters types
		throw new GeometryException(GeometryException.Reason.internal_error);
	}
	m_precision = precision;

	Envelope2D Domain = horzSys.GetDomainXY();
	m_falseX = Domain.xmin;
	m_falseY = Domain.ymin;

	double scaleFactor = 0;
	// This branch sizes the grid per degree and the next per meter. Any other type keeps unitsXY =
	// 1 from _Init. For example, with one meter equal to 1 unit, Integer64 gives 1 / 0.0001 =
	// 10000 grid units per meter.
	if (((ESRI.ArcGIS.PE.PeObject)horzSys.m_peCoordSys).getType() == 1)
	{

				
		if (precision == Precision.enumInteger64)
			scaleFactor = 1e-9;

		else if (precision == Precision.enumInteger32)
			scaleFactor = 0.0000005555555555555555;

		m_unitsXY = 1 / (horzSys.GetOneDegreeGCSUnit() *
						scaleFactor);
	}
	else if (((ESRI.ArcGIS.PE.PeObject)horzSys.m_peCoordSys).getType() == 2)
	{
		
		if (precision == Precision.enumInteger64)
			scaleFactor = 0.0001;

		else if (precision == Precision.enumInteger32)
			scaleFactor = 0.001;

		m_unitsXY = 1 / (horzSys.GetOneMeterPCSUnit() *
							scaleFactor);	
	}
						

	// Z and M get a fixed 1000 units with false origin 0. Snapping below only adjusts XY.
	m_unitsZ = 1000;
	m_unitsM = 1000;

	// Snapping must run before any tolerance is derived from unitsXY.
	_SnapPrecision();

	// By default, the tolerance is one millimiter. Tolerances below 1 mm
	// are not considered.
	m_toleranceXY = horzSys.GetUnitsPerMillimiter();

	// Otherwise, default tolerance is exact
	m_toleranceZ = m_toleranceM = 2.220446049250313e-14;
					  
}

public void _Init()
{
		m_falseX = 0;
		m_falseY = 0;
		m_unitsXY = 1;
		m_falseZ = 0;
		m_unitsZ = 1;
		m_falseM = 0;
		m_unitsM = 1;
		m_toleranceXY = 2.220446049250313e-14;
		m_toleranceZ = 2.220446049250313e-14;
		m_toleranceM = 2.220446049250313e-14;
		m_precision = Precision.enumFloatingPoint;
}

public void _InitForLocalCS(Unit unit, Precision precision)
{
	Debug.Assert(unit != null);

	// Set as default the floating point
	_Init();

	if (precision != Precision.enumInteger32 &&
		precision != Precision.enumInteger64)
	{
		if (GeometryException.m_assertOnException)
			Debug.Assert(false); // unexpected input parameters types
		throw new GeometryException(GeometryException.Reason.internal_error);
	}
	m_precision = precision;

	long maxInt;
	if (precision == Precision.enumInteger32)
		maxInt =(long) 2147483645 /* 0x7ffffffd */;
	else
		maxInt = 9007199254740990;

	double domainMax;
	// Arc restricts local CS's to have domain size equal to the size of
	// the earth in the unit.
	if (unit.GetUnitType() == Unit.UnitType.Angular)
		// Arc restricts angular unit's domain to be 400 degrees. not just 360
		domainMax = 400 * Math.PI / 180.0 /* 400 degrees */;
	else
		// Arc restricts planar unit's domain to be 40,000 km, but without the
		// -20,000 km offset
		domainMax = ((long)(maxInt / 2)) * 0.00001/*0.01mm*/;

	// The domain is computed in base units and converted to the given unit here.
	domainMax = domainMax / unit.GetUnitToBaseFactor();

	double domainMin = -domainMax;

	// The domain is centred on zero, so the grid spans 2 * domainMax.
	m_falseX = m_falseY = domainMin;
	m_unitsXY =(double) maxInt / (domainMax * 2);
	
	_SnapPrecision();
	// By default, the tolerance is ten times the precison. Tolerances below 
	// 10 times precision (when no looser tolerance is specified) are probably
	// not considered.
	m_toleranceXY = 10 / m_unitsXY; // tol = 10 * precision

	// Otherwise, default tolerance is exact
	m_toleranceZ = m_toleranceM = 2.220446049250313e-14;
}

public void SetTolerance(VertexDescription.Semantics semantics, double tol)
{
	switch (semantics)
	{
	case VertexDescription.Semantics.POSITION:
		m_toleranceXY = tol;
		break;
	case VertexDescription.Semantics.Z:
		m_toleranceZ = tol;
		break;
	case VertexDescription.Semantics.M:
		m_toleranceM = tol;
		break;
	default:
		break;
	}
}

public double GetTolerance(VertexDescription.Semantics semantics)
{
	// Integer grids never report a tolerance below 10 grid cells. Floating point has no such
	// floor.
	bool bFloatingPoint = (m_precision == Precision.enumFloatingPoint);

	double toleranceNoSnap;
	switch (semantics)
	{
	case VertexDescription.Semantics.POSITION:
		double minTol;
		if (bFloatingPoint)
		{
			minTol = 0;
		}
		else
		{
			minTol = 10 / m_unitsXY;
		}
		return Math.Max(m_toleranceXY, minTol);
	case VertexDescription.Semantics.Z:
			if (bFloatingPoint)
			{
				toleranceNoSnap = 0;
			}
			else
			{
				toleranceNoSnap = 10 / m_unitsZ;
			}
			return Math.Max(m_toleranceZ, toleranceNoSnap);
	case VertexDescription.Semantics.M:
			if (bFloatingPoint)
			{
				toleranceNoSnap = 0;
			}
			else
			{
				toleranceNoSnap = 10 / m_unitsM;
			}			
			return Math.Max(m_toleranceM, toleranceNoSnap);
	} // switch
	// Semantics other than position, Z and M report zero tolerance.
	return 0;

}

/// <summary>
/// Values are stored as given and not re-snapped. A zero unitsXY makes the integer tolerance floor
/// infinite.
/// </summary>
public void SetGridParams(double falseX, double falseY, double unitsXY)
{
	m_falseX = falseX;
	m_falseY = falseY;
	m_unitsXY = unitsXY;
}

public void SetZParams(double falseZ, double unitsZ)
{
	m_falseZ = falseZ;
	m_unitsZ = unitsZ;
}

public void SetMParams(double falseM, double unitsM)
{
	m_falseM = falseM;
	m_unitsM = unitsM;
}

public double GetFalseX() { return m_falseX; }
public double GetFalseY() { return m_falseY; }
public double GetFalseZ() { return m_falseZ; }	// the returned units do not agree
public double GetFalseM() { return m_falseM; }	// the returned units do not agree
public double GetGridUnitsXY() { return m_unitsXY; }
public double GetGridUnitsZ() { return m_unitsZ; }	// the returned units do not agree
public double GetGridUnitsM() { return m_unitsM; }	// the returned units do not agree 
public Precision GetPrecision() { return m_precision; }

}
} // namespace aldeVio
