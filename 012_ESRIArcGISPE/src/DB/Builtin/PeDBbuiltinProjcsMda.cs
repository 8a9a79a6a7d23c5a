/*
 * Exposes the built-in PeDBbuiltinMDAentry table that this partial class holds.
 */
namespace ESRI.ArcGIS.PE.DB.Builtin
{
    internal partial class PeDBbuiltinProjcsMda
    {
        /// <summary>
        /// Returns the array reference itself, so every caller shares one array.
        /// </summary>
        internal static PeDBbuiltinMDAentry[] getList() { return list; }
    }
}
