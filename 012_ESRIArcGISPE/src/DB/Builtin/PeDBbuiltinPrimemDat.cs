/*
 * Provides a fixed table of built-in prime meridian entries. Each entry is built from an integer
 * code, a name and a double value, and getList returns them in declaration order.
 */
namespace ESRI.ArcGIS.PE.DB.Builtin
{
	internal class PeDBbuiltinPrimemDat
	{
		/// <summary>
		/// getList hands out this array itself rather than a copy, so a write into it changes the
		/// table for every later caller. Greenwich and Reference_Meridian share the value 0.0 but
		/// have different codes.
		/// </summary>
		private static PeDBbuiltinPrimem[] list = 
			{
				new PeDBbuiltinPrimem(8901,"Greenwich",0.0),
				new PeDBbuiltinPrimem(8902,"Lisbon",-9.131906111111112),
				new PeDBbuiltinPrimem(8903,"Paris",2.337229166666667),
				new PeDBbuiltinPrimem(8904,"Bogota",-74.08091666666667),
				new PeDBbuiltinPrimem(8905,"Madrid",-3.687938888888889),
				new PeDBbuiltinPrimem(8906,"Rome",12.45233333333333),
				new PeDBbuiltinPrimem(8907,"Bern",7.439583333333333),
				new PeDBbuiltinPrimem(8908,"Jakarta",106.8077194444444),
				new PeDBbuiltinPrimem(8909,"Ferro",-17.66666666666667),
				new PeDBbuiltinPrimem(8910,"Brussels",4.367975),
				new PeDBbuiltinPrimem(8911,"Stockholm",18.05827777777778),
				new PeDBbuiltinPrimem(8912,"Athens",23.7163375),
				new PeDBbuiltinPrimem(8913,"Oslo",10.72291666666667),
				new PeDBbuiltinPrimem(8914,"Paris_RGS",2.337208333333333),
				new PeDBbuiltinPrimem(108900,"Reference_Meridian",0.0)
			};

		internal static PeDBbuiltinPrimem[] getList() {return list;}
	}

}
