namespace ESRI.ArcGIS.PE
{
	// Public tables and objects for the angunit class

	// This table has EPSG codes and unit names.

	/// <summary> Public tables and objects for the angunit class
	/// 
	/// This table has EPSG codes and unit names.
	/// 
	/// PE unit table
	/// </summary>
	internal class PeAngunitTbl
	{
		// Angular Units

		static internal PeUnitTblEntry[] list = new PeUnitTblEntry[]{
            new PeUnitTblEntry(9102, "Degree", 1.7453292519943295e-002),
            new PeUnitTblEntry(9106, "Gon", 1.5707963267948967e-002),
            new PeUnitTblEntry(9105, "Grad", 1.5707963267948967e-002),
            new PeUnitTblEntry(9109, "Microradian", 1.000000000000000e-006),
            new PeUnitTblEntry(9114, "Mil_6400", 9.8174770424681035e-004),
            new PeUnitTblEntry(9103, "Minute", 2.9088820866572159e-004),
            new PeUnitTblEntry(9112, "Minute_Centesimal", 1.5707963267948965e-004),
            new PeUnitTblEntry(9101, "Radian", 1.0000000000000000e+000),
            new PeUnitTblEntry(9104, "Second", 4.8481368110953598e-006),
            new PeUnitTblEntry(9113, "Second_Centesimal", 1.5707963267948967e-006)
        };
	}
}
