/// <summary>
/// Shape build modes 1 to 5: simple lines, then four polygon orderings.
/// </summary>
internal enum SgShapeBuildMode
{
	eSgShapeBuildBackwardPolygons = 5,
	eSgShapeBuildForwardPolygons = 4,
	eSgShapeBuildCounterClockwisePolygons = 3,
	eSgShapeBuildClockwisePolygons = 2,
	eSgShapeBuildSimpleLines = 1
}
