namespace ESRI.ArcGIS.PE.DB.Builtin
{
    /// <summary>
    /// Built-in spheroid table: code, name, semi-major axis (metres) and flattening.
    /// </summary>
    internal class PeDBbuiltinSpheroidDat
    {
        private static PeDBbuiltinSpheroid[] list =
        {
new PeDBbuiltinSpheroid(7019, "GRS_1980", 6378137.0, 1.0 / 298.257222101),
new PeDBbuiltinSpheroid(7030, "WGS_1984", 6378137.0, 1.0 / 298.257223563),
        };

        internal static PeDBbuiltinSpheroid[] getList()
        {
            return list;
        }
    }
}
