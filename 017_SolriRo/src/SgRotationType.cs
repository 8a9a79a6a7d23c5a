/// <summary>
/// Rotation sense: default is 0, left-hand is 1, right-hand is 2.
/// </summary>
internal enum SgRotationType
{
	eSgRightHandRotation = 2,
	eSgLeftHandRotation = 1,
	eSgDefaultRotation = 0
}
