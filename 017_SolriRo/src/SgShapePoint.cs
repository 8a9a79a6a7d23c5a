/// <summary>
/// One point as four doubles: x, y, z and the m value.
/// </summary>
internal struct SgShapePoint
{
	public double x;
	public double y;
	public double z;
	public double m;
}
