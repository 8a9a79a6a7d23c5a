namespace aldeVio
{
	/// <summary>
	/// Export flags
	/// </summary>
	
	internal enum esriShapeExportFlags
	{
		/// <summary>
		/// Default - no flag set
		/// </summary>
		esriShapeExportDefaults				= 0x0,
		/// <summary>
		/// Don't swap
		/// </summary>
		esriShapeExportNoSwap				= 0x1, 
		/// <summary>
		/// AngularDensify
		/// </summary>
		esriShapeExportAngularDensify		= 0x2,
		/// <summary>
		/// DistanceDensify
		/// </summary>
		esriShapeExportDistanceDensify		= 0x4,
		/// <summary>
		/// Do Not convert to NaNs.
		/// </summary>
		esriShapeExportTrueNaNs				= 0x8,
		/// <summary>
		/// Set if Z's need to be dropped.
		/// </summary>
		esriShapeExportStripZs				= 0x10,
		/// <summary>
		/// Set if m's need to be dropped.
		/// </summary>
		esriShapeExportStripMs				= 0x20,
		/// <summary>
		/// Set if IDs need to be dropped.
		/// </summary>
		esriShapeExportStripIDs				= 0x40,
		/// <summary>
		/// Set if textures need to be dropped.
		/// </summary>
		esriShapeExportStripTextures		= 0x80,
		/// <summary>
		/// Set if normals need to be dropped.
		/// </summary>
		esriShapeExportStripNormals			= 0x100,
		/// <summary>
		/// Set if materials need to be dropped.
		/// </summary>
		esriShapeExportStripMaterials		= 0x200,
		/// <summary>
		/// Preserve new arc format.
		/// </summary>
		esriShapeExportNewArcFormat			= 0x400,
		/// <summary>
		/// Do not attempt compression.
		/// </summary>
		esriShapeExportNoCompress			= 0x800
	}
}
