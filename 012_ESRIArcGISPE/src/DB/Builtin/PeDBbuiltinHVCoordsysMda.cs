/*
 * Builds, once, a fixed table of integer pairs, each held in a PeDBbuiltinMDAentry. It hands the
 * table out through one static accessor, so every caller shares the same array.
 */
namespace ESRI.ArcGIS.PE.DB.Builtin
{
	internal class PeDBbuiltinHVCoordsysMda
	{
		internal static PeDBbuiltinMDAentry[] getList()
		{
			return list;
		}
		/// <summary>
		/// Ordered by ascending first value. Second values repeat (1326 appears three times), so
		/// only the first value can serve as a unique key.
		/// </summary>
		private static PeDBbuiltinMDAentry[] list = new PeDBbuiltinMDAentry[] {
		new PeDBbuiltinMDAentry(5554, 3901),
		new PeDBbuiltinMDAentry(5555, 3904),
		new PeDBbuiltinMDAentry(5556, 3879),
		new PeDBbuiltinMDAentry(7400, 1326),
		new PeDBbuiltinMDAentry(7404, 1225),
		new PeDBbuiltinMDAentry(7405, 2792),
		new PeDBbuiltinMDAentry(7406, 1323),
		new PeDBbuiltinMDAentry(7407, 2253),
		new PeDBbuiltinMDAentry(7409, 1299),
		new PeDBbuiltinMDAentry(7410, 3288),
		new PeDBbuiltinMDAentry(7411, 1326),
		new PeDBbuiltinMDAentry(7414, 1129),
		new PeDBbuiltinMDAentry(7415, 1275),
		new PeDBbuiltinMDAentry(7416, 3471),
		new PeDBbuiltinMDAentry(7417, 3472),
		new PeDBbuiltinMDAentry(7418, 2531),
		new PeDBbuiltinMDAentry(7419, 2532),
		new PeDBbuiltinMDAentry(7420, 2533),
		new PeDBbuiltinMDAentry(7421, 1326),
		new PeDBbuiltinMDAentry(7422, 1733)
};
	} // close class
} // close namespace
