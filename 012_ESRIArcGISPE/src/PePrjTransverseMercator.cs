/*
 * Registers Transverse_Mercator under the ESRI authority with the PePrjGaussKruger forward,
 * inverse and constants functions instead of functions of its own.
 */
namespace ESRI.ArcGIS.PE
{    
	internal class PePrjTransverseMercator
	{
		internal static PeProjListEntry vector = new PeProjListEntry
			(PeProjectionDefs.PE_PRJ_TRANSVERSE_MERCATOR,"ESRI","10.1.0","Transverse_Mercator",new PeProjectionFunction(PePrjGaussKruger.forward),new PeProjectionFunction(PePrjGaussKruger.inverse),new PePCSConstFunction(PePrjGaussKruger.constants));
	}
}
