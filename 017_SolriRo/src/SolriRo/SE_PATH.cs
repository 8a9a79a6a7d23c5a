/*
 * A path index range with a quad value and shell number.
 */
namespace SolriRo {

	internal struct SE_PATH
	{
		public int ifirst;
		public int ilast;
		public ushort quad;
		public uint ishell;
	}
}
