/*
 * Pairs an SDELDEX line record with a double vector value.
 */
namespace SolriRo {
	internal struct SDEVECT
	{
		public SDELDEX ldex;
		public double vector;
	}
}
