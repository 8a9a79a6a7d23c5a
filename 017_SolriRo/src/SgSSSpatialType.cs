/// <summary>
/// Spatial type selector: geometry is 1, the two geography variants 2 and 3.
/// </summary>
internal enum SgSSSpatialType
{
	eSgSSGeography = 3,
	eSgSSGeographyCTP6 = 2,
	eSgSSGeometry = 1
}
