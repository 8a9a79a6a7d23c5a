namespace aldeVio
{
	/// <summary>
	/// ESRI_SHAPEIMPORT
	/// </summary>
	internal enum esriShapeImportFlags
	{
		/// <summary>
		/// esriShapeImportDefaults
		/// </summary>
		esriShapeImportDefaults		= 0x0,
		/// <summary>
		/// esriShapeImportNoSwap
		/// </summary>
		esriShapeImportNoSwap		= 0x1,
		/// <summary>
		/// esriShapeImportNoTrusted
		/// </summary>
		esriShapeImportNonTrusted	= 0x2,
		/// <summary>
		/// esriShapeImportAttach
		/// </summary>
		esriShapeImportAttach		= 0x4
	}
}
