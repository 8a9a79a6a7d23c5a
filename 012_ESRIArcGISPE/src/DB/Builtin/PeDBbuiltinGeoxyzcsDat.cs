using System;

namespace ESRI.ArcGIS.PE.DB.Builtin {
	/// <summary>
	/// Array of geocentric coord sys for builtin
	/// </summary>
	internal class PeDBbuiltinGeoxyzcsDat {
		internal static PeDBbuiltinGeoxyzcs[] getList() {
			return list;
		}

		/// <summary>
		/// Empty table, so getList() returns a zero-length array, never null.
		/// </summary>
		private static PeDBbuiltinGeoxyzcs[] list = { };
	}
}
