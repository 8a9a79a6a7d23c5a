/*
 * Registers code 43006 with PeHznGaussKruger's horizon, defaults and info functions, leaving the
 * two middle slots null.
 */
namespace ESRI.ArcGIS.PE
{
    internal class PeHznTransverseMercator
    {
        internal static PeHorzListEntry vector = new PeHorzListEntry(43006, new PeHorizonFunction(PeHznGaussKruger.horizonGCS), new PeHorizonFunction(PeHznGaussKruger.horizonPCS), null, null, new PePCSDefaultsFunction(PeHznGaussKruger.defaults), new PePCSInfoFunction(PeHznGaussKruger.pcsinfo));
     }
}
