/*
 * Keeps a fixed table pairing two PeHTMethodDefs method codes with their constant names as
 * strings, handed out by getList.
 */
using ESRI.ArcGIS.PE.DB.Builtin;

namespace ESRI.ArcGIS.PE.DB.Builtin
{
    class PeDBbuiltinHTMethodDef
    {
        /// <summary>
        /// Returns the one shared array, not a copy.
        /// </summary>
        internal static PeDBbuiltinDefEntry[] getList()
        {
            return list;
        }
        private static PeDBbuiltinDefEntry[] list = new PeDBbuiltinDefEntry[] { 
                new PeDBbuiltinDefEntry(PeHTMethodDefs.PE_HTMTH_2D_PROJECTIVE_PARAMETRIC, "PE_HTMTH_2D_PROJECTIVE_PARAMETRIC"),
			    new PeDBbuiltinDefEntry(PeHTMethodDefs.PE_HTMTH_AFFINE_PARAMETRIC, "PE_HTMTH_AFFINE_PARAMETRIC"),
            };
    }
}
