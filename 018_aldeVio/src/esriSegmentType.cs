namespace aldeVio
{
	/// <summary>
	/// Type of segments
	/// </summary>
	internal enum esriSegmentType
	{
		/// <summary>
		/// esriSegmentArc
		/// </summary>
		esriSegmentArc = 1,
		/// <summary>
		///  esriSegmentLine
		/// </summary>
		esriSegmentLine,
		/// <summary>
		/// esriSegmentSpiral
		/// </summary>
		esriSegmentSpiral,
		/// <summary>
		/// esriSegmentBezier3Curve
		/// </summary>
		esriSegmentBezier3Curve,
		/// <summary>
		/// esriSegmentEllipticArc
		/// </summary>
		esriSegmentEllipticArc

	}
}
