namespace aldeVio
{
	/// <summary>
	/// Shape type modifiers and masks.
	/// </summary>
	internal enum esriShapeModifiers
	{
		/// <summary>
		/// esriShapeExtendedModifierMask;
		/// </summary>
		esriShapeExtendedModifierMask = unchecked((int)0xDD000000),
		/// <summary>
		/// esriShapeNonBasicModifierMask;
		/// </summary>
		esriShapeNonBasicModifierMask = 0x3F000000,
		/// <summary>
		/// esriShapeBasicModifierMask;
		/// </summary>
		esriShapeBasicModifierMask = unchecked((int)0xC0000000),
		/// <summary>
		/// esriShapeBasicTypeMask;
		/// </summary>
		esriShapeBasicTypeMask = 0x000000FF,
		/// <summary>
		/// esriShapeMultiPatchModifierMask;
		/// </summary>
		esriShapeMultiPatchModifierMask = 0x00F00000,
		/// <summary>
		/// esriShapeModifierMask;
		/// </summary>
		esriShapeModifierMask = unchecked((int)0xFF000000),
		/// <summary>
		/// esriShapeIsCompressed;
		/// </summary>
		esriShapeIsCompressed = 0x00800000,
		/// <summary>
		/// esriShapeHasMaterials;
		/// </summary>
		esriShapeHasMaterials = 0x01000000,
		/// <summary>
		/// esriShapeHasPartIDs;
		/// </summary>
		esriShapeHasPartIDs = 0x02000000,
		/// <summary>
		/// esriShapeHasTextures;
		/// </summary>
		esriShapeHasTextures = 0x04000000,
		/// <summary>
		/// esriShapeHasNormals;
		/// </summary>
		esriShapeHasNormals = 0x08000000,
		/// <summary>
		/// esriShapeHasIDs;
		/// </summary>
		esriShapeHasIDs = 0x10000000,
		/// <summary>
		/// esriShapeHasCurves;
		/// </summary>
		esriShapeHasCurves = 0x20000000,
		/// <summary>
		/// esriShapeHasMs;
		/// </summary>
		esriShapeHasMs = 0x40000000,
		/// <summary>
		/// esriShapeHasZs;
		/// </summary>
		esriShapeHasZs = unchecked((int)0x80000000)
	}
}
