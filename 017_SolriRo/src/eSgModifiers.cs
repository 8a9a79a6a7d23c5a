/// <summary>
/// Bit flags and masks for a shape type word: the low byte holds the basic type, and high bits mark
/// Zs, Ms, curves, IDs and more.
/// </summary>
internal enum eSgModifiers
{
	eSgNonBasicModifierMaskEx = 1073676288,
	eSgNonBasicModifierMask = 1056964608,
	eSgBasicModifierMask = -1073741824,
	eSgBasicTypeMask = 255,
	eSgModifierMaskEx = -65536,
	eSgModifierMask = -16777216,
	eSgHasPartIDs = 33554432,
	eSgHasTextures = 67108864,
	eSgHasNormals = 134217728,
	eSgHasIDs = 268435456,
	eSgHasCurves = 536870912,
	eSgHasMs = 1073741824,
	eSgHasZs = -2147483648
}
