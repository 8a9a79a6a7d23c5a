/*
 * Reverses the byte order of 32-bit ints and floats and 64-bit doubles, either singly or over the
 * first ntimes elements of an array in place. Each value is turned into bytes with BitConverter,
 * reversed by pe_flip4 or pe_flip8, and read back.
 */
using System;

namespace ESRI.ArcGIS.PE
{
	#region Binary Input / Output Backup class PeSwap

	class PeSwap
	{
		internal static double min(double a, double b)
		{
			return( a < b ? a : b );
		}

		static void pe_flip4(byte[] b)
		{
		  byte temp;
		  temp = b[0]; b[0] = b[3]; b[3]=temp;
		  temp = b[1]; b[1] = b[2]; b[2]=temp;
		}

		static void pe_flip8(byte[] b)
		{
		  byte temp;
		  temp = b[0]; b[0] = b[7]; b[7]=temp;
		  temp = b[1]; b[1] = b[6]; b[6]=temp;
		  temp = b[2]; b[2] = b[5]; b[5]=temp;
		  temp = b[3]; b[3] = b[4]; b[4]=temp;
		}

		#region integer

		/// <summary>
		/// Example: 1 becomes 16777216 (0x01000000), since GetBytes and ToInt32 use the same
		/// machine byte order.
		/// </summary>
		internal static int pe_swap4_int(int val)
		{
			byte[] buf = BitConverter.GetBytes(val);
			PeSwap.pe_flip4(buf);
			return BitConverter.ToInt32(buf, 0);
		}

		/// <summary>
		/// Swaps elements 0 to ntimes-1 in place; ntimes must not exceed the array length.
		/// </summary>
		internal static void pe_swap4_int(int[] val, int ntimes) 
		{
			for(long k=0; k<ntimes; k++)
				val[k] = pe_swap4_int(val[k]);
		}

		#endregion

		#region floating

		internal static float pe_swap4_flt(float val) 
		{
			byte[] buf = BitConverter.GetBytes(val);
			PeSwap.pe_flip4(buf);
			return BitConverter.ToSingle(buf, 0);
		}

		internal static void pe_swap4_flt(float[] val, int ntimes) 
		{
			for(long k=0; k<ntimes; k++)
				val[k] = pe_swap4_flt(val[k]);
		}

		#endregion

		#region double

		internal static double pe_swap8_dbl(double val) 
		{
			byte[] buf = BitConverter.GetBytes(val);
			PeSwap.pe_flip8(buf);
			return BitConverter.ToDouble(buf, 0);
		}

		internal static void pe_swap8_dbl(double[] val, int ntimes) 
		{
			for(long k=0; k<ntimes; k++)
				val[k] = pe_swap8_dbl(val[k]);
		}

		#endregion
	}
	
	#endregion
}
