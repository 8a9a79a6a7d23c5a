namespace ESRI.ArcGIS.PE.DB.Builtin
{
    /// <summary>
    /// Built-in horizontal datum table: code, name and spheroid code.
    /// </summary>
    internal class PeDBbuiltinDatumDat
    {
        private static PeDBbuiltinDatum[] list =
        {
new PeDBbuiltinDatum(6269, "D_North_American_1983", 7019),
new PeDBbuiltinDatum(6326, "D_WGS_1984", 7030),
        };

        internal static PeDBbuiltinDatum[] getList()
        {
            return list;
        }
    }
}
