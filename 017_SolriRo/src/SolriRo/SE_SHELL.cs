/*
 * A shell's point, path and group index ranges, with its area, envelope, part and shell numbers,
 * plus sected and other status bytes.
 */
namespace SolriRo {
	internal struct SE_SHELL
	{
		public byte a;
		public int ifirst;

		public int ilast;
		public int ifirstpath;
		public int ilastpath;
		public int ifirstgroup;
		public int ilastgroup;
		public double area;
		public ENVELOPE win;
		public uint partno;

		public uint shellno;
		public byte sected;

		public byte type;
		public byte flag1;
		public byte flag2;
	}
}
