/*
 * Bits for segment kind, masks that combine them, and a densified bit.
 */
namespace aldeVio
{
	enum SegmentFlags
	{
		enumLineSeg = 0x1,
		enumBezierSeg = 0x2,
		/// <summary>
		/// 0x2 | 0x4 = 0x6; C# allows enumArcSeg here before its declaration.
		/// </summary>
		enumNonLinearSegmentMask = enumBezierSeg | enumArcSeg,
		enumArcSeg = 0x4,
		enumSegmentMask = enumLineSeg | enumBezierSeg | enumArcSeg,
		enumDensified = 0x8
	}
}
