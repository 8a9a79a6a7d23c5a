/*
 * A ring's index span istart to iend, with envelope, flags and area.
 */
namespace SolriRo {
	internal struct POLY_SHELL
	{
		public int istart;
		public int iend;
		public ENVELOPE win;
		public int inside;
		public int type;
		public double area;
	}
}
