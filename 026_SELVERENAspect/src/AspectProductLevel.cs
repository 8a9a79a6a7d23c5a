namespace SELVEREN.Aspect {
	/// <summary>
	/// Represents the product levels (editions) of the application.
	/// </summary>
	public enum AspectProductLevel {
		None, Standard, Professional, Free, Demo,

		// One level model: the names the programs gate features by stand for the levels a part number
		// gives above. The last ones no part number gives, so what they unlock stays locked. An alias may only make a
		// gate stricter: Volume and DesktopMobile, which gates pass in any licence state, are among the last ones.
		Unset = None,
		Desktop = Professional,
		ProPlus = Professional,
		Premium = Professional,
		ISO = Professional,
		Core = Free,
		Advanced = Free,
		TimeLimitedFree = Demo,
		Enterprise = 5,
		ProClient = 6,
		ServerPublished = 7,
		ArcGISDirect = 8,
		ArcGISRDTAOO = 9,
		Volume = 10,
		DesktopMobile = 11,
	}

}
