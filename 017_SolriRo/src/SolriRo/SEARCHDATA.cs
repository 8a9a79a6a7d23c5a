/*
 * State shared while two features are compared: result mask, per-point flag arrays, the dims
 * matrix and the secondary feature sf.
 */
namespace SolriRo {
	internal class SEARCHDATA
	{
		public uint mask;
		public int polys;
		public SE_FEATURESPEC sf;
		public double comlength;
		public int ishell1;
		public int ishell2;
		public byte[] pflag;
		public byte[] sflag;
		public byte pin;
		public byte sin;
		public int pdim;
		public int sdim;
		public int onside;
		public int[,] dims;
		/// <summary>
		/// Only sf is created here; pflag, sflag and dims stay null until assigned.
		/// </summary>
		public SEARCHDATA()
		{
			sf = new SE_FEATURESPEC();
		}
	}
}
