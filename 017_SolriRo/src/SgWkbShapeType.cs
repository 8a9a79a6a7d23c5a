/// <summary>
/// Well-known binary geometry type codes. The base types run from 1 to 7, point through geometry
/// collection. Adding 1000 marks Z, 2000 marks M and 3000 marks both, so 3002 is a line string with
/// Z and M.
/// </summary>
internal enum SgWkbShapeType
{
	eSgWkbGeometryCollectionZM = 3007,
	eSgWkbMultiPolygonZM = 3006,
	eSgWkbMultiLineStringZM = 3005,
	eSgWkbMultiPointZM = 3004,
	eSgWkbPolygonZM = 3003,
	eSgWkbLineStringZM = 3002,
	eSgWkbPointZM = 3001,
	eSgWkbGeometryCollectionM = 2007,
	eSgWkbMultiPolygonM = 2006,
	eSgWkbMultiLineStringM = 2005,
	eSgWkbMultiPointM = 2004,
	eSgWkbPolygonM = 2003,
	eSgWkbLineStringM = 2002,
	eSgWkbPointM = 2001,
	eSgWkbGeometryCollectionZ = 1007,
	eSgWkbMultiPolygonZ = 1006,
	eSgWkbMultiLineStringZ = 1005,
	eSgWkbMultiPointZ = 1004,
	eSgWkbPolygonZ = 1003,
	eSgWkbLineStringZ = 1002,
	eSgWkbPointZ = 1001,
	eSgWkbGeometryCollection = 7,
	eSgWkbMultiPolygon = 6,
	eSgWkbMultiLineString = 5,
	eSgWkbMultiPoint = 4,
	eSgWkbPolygon = 3,
	eSgWkbLineString = 2,
	eSgWkbPoint = 1
}
