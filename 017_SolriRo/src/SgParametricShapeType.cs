/// <summary>
/// Parametric shape kind: none is 0, circle is 1, ellipse is 2.
/// </summary>
internal enum SgParametricShapeType
{
	eSgParametricShapeTypeEllipse = 2,
	eSgParametricShapeTypeCircle = 1,
	eSgParametricShapeTypeNone = 0
}
