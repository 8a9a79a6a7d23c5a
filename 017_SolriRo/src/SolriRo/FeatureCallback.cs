/*
 * Delegate that receives a pair of shape records and returns nothing.
 */
namespace SolriRo {
	internal delegate void FeatureCallback(SgShapeRecord shape1, SgShapeRecord shape2);
}
