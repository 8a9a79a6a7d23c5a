/*
 * Holds a fixed table of ten angular units and hands it out through getList. Each entry carries an
 * integer code, a name written with underscores, a spaced singular and plural label, an
 * abbreviation and a factor. Radian has factor 1.0 and Degree has 0.0174532925199433, about π/180,
 * so the factor reads as radians per unit.
 */
namespace ESRI.ArcGIS.PE.DB.Builtin
{
    internal class PeDBbuiltinAngunitDat
    {
        private static PeDBbuiltinAngunit[] list = new PeDBbuiltinAngunit[10] { new PeDBbuiltinAngunit(9101, "Radian", "Radian", "Radians", "rad", 1.0), new PeDBbuiltinAngunit(9102, "Degree", "Degree", "Degrees", "deg", 0.0174532925199433), new PeDBbuiltinAngunit(9103, "Minute", "Minute", "Minutes", "min", 0.0002908882086657216), new PeDBbuiltinAngunit(9104, "Second", "Second", "Seconds", "sec", 4.84813681109536E-06), new PeDBbuiltinAngunit(9105, "Grad", "Grad", "Grads", "gr", 0.01570796326794897), new PeDBbuiltinAngunit(9106, "Gon", "Gon", "Gons", "g", 0.01570796326794897), new PeDBbuiltinAngunit(9109, "Microradian", "Microradian", "Microradians", "urad", 1E-06), new PeDBbuiltinAngunit(9112, "Minute_Centesimal", "Centesimal Minute", "Centesimal Minutes", "c", 0.0001570796326794897), new PeDBbuiltinAngunit(9113, "Second_Centesimal", "Centesimal Second", "Centesimal Seconds", "cc", 1.570796326794897E-06), new PeDBbuiltinAngunit(9114, "Mil_6400", "Mil 6400", "Mils 6400", "mil6400", 0.0009817477042468104) };

        /// <summary>
        /// Returns the same static array on every call, not a copy, so a write into it is seen by
        /// every later caller.
        /// </summary>
        internal static PeDBbuiltinAngunit[] getList()
        {
            return PeDBbuiltinAngunitDat.list;
        }
    }
}
