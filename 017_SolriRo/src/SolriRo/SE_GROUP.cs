/*
 * An index range, ifirst to ilast, with its integer envelope.
 */
namespace SolriRo {

	internal struct SE_GROUP
	{
		public int ifirst;
		public int ilast;
		public ENVELOPE win;
	}
}
