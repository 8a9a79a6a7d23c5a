namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Utility class for converting between flat double arrays of format
	/// [x, y, x, y] and two-column double arrays of format [(x, y), (x, y)].
	/// </summary>
	public class PeArrays
	{
		/// <summary>
		/// Method converts from single dimension double array of format
		/// [x, y, x, y] into double dimension arrays of format [(x, y), (x, y)]
		/// </summary>
		/// <param name="f">
		/// The single dimension array to convert from.
		/// It is assumed that the length of this array will be a multiple of 2.
		/// It is expected that the format of the array will be [x, y, x, y] etc.
		/// </param>
		/// <returns>
		/// A double dimension array, of length/2 rows and 2 columns.
		/// For example the following array 
		///
		///		double[] array = { 1, 2, 3, 4, 5, 6 };
		///		double[,] converted = PeArrays.toDoubleDimension(array);
		///		
		/// will produce an array of 3 rows and 2 columns;
		///		double row1Column1 = converted[0,0], // 1
		///			row1Column2 = converted[0,1],    // 2
		///			row2Column1 = converted[1,0],    // 3
        ///			row2Column2 = converted[1,1],    // 4
        ///			row3Column1 = converted[2,0],    // 5
        ///			row3Column2 = converted[2,1];    // 6
        /// </returns>
        public static double[,] toDoubleDimension(double[] f)
		{
			// Integer division drops an odd trailing element: a length of 5 gives 2 rows and f[4]
			// is ignored. An empty f gives a 0×2 array.
			int n = f.Length / 2;
			double[,] t = new double[n, 2];
			toDoubleDimension(f, t, n);
			return t;
		}

		/// <summary>
		/// Method converts from single dimension double array of format
		/// [x, y, x, y] into double dimension arrays of format [(x, y), (x, y)]
		/// </summary>
		/// <param name="f">
		/// The single dimension array to convert from.
		/// It is assumed that the length of this array will be a multiple of 2.
		/// It is expected that the format of the array will be [x, y, x, y] etc.
		/// </param>
		/// <param name="t">
		/// The target double dimension array, with rows = f / 2 and 2 columns.
		/// </param>
		public static void toDoubleDimension(double[] f, double[,] t)
		{
			// The row count comes from the source, so t needs at least f.Length / 2 rows or the
			// copy throws IndexOutOfRangeException.
			toDoubleDimension(f, t, f.Length / 2);
		}

		/// <summary>
		/// Method converts from single dimension double array of format
		/// [x, y, x, y] into double dimension arrays of format [(x, y), (x, y)]
		/// </summary>
		/// <param name="f">
		/// The single dimension array to convert from.
		/// It is assumed that the length of this array will be a multiple of 2.
		/// It is expected that the format of the array will be [x, y, x, y] etc.
		/// </param>
		/// <param name="t">
		/// The target double dimension array, with rows = f / 2 and 2 columns.
		/// </param>
		/// <param name="n">
		/// The number of rows to convert from f into t.
		/// </param>
		public static void toDoubleDimension(double[] f, double[,] t, int n)
		{
			int i;
			// n is not checked. An n above the rows of t or half the length of f throws
			// IndexOutOfRangeException partway, leaving the earlier rows written. An n of zero or
			// less copies nothing.
			for (i = 0; i < n; i++)
			{
				t[i, 0] = f[i * 2];		 // x
				t[i, 1] = f[(i * 2) + 1]; // y
			}
		}

		/// <summary>
		/// Method converts from double dimension double arrays of format
		/// [(x, y), (x, y)] into single dimension arrays of format [x, y, x, y]
		/// </summary>
		/// <param name="f">
		/// The double dimension array to convert from, with n rows and 2 columns.
		/// It is expected that the format of the array will be [(x, y), (x, y)] etc.
		/// </param>
		/// <returns>
		/// A single dimension array, of length 2 times the number of rows n.
		/// For example the following array 
		///
		///		double[,] array = { { 1, 2 },
		///							{ 3, 4 },
		///							{ 5, 6 } };
		///		double[] converted = PeArrays.toSingleDimension(array);
		///		
		/// will produce an array of 6 rows;
		///		double element1 = converted[0], // 1
		///			element2 = converted[1],    // 2
		///			element3 = converted[2],    // 3
        ///			element4 = converted[3],    // 4
        ///			element5 = converted[4],    // 5
        ///			element6 = converted[5];    // 6
        /// </returns>
        public static double[] toSingleDimension(double[,] f)
		{
			// Only columns 0 and 1 are read, so any further columns are dropped.
			int n = f.GetLength(0);
			double[] t = new double[n * 2];
			toSingleDimension(f, t, n);
			return t;
		}

		/// <summary>
		/// Method converts from double dimension double array of format
		/// [(x, y), (x, y)] into single dimension arrays of format [x, y, x, y]
		/// </summary>
		/// <param name="f">
		/// The double dimension array to convert from, with n rows and 2 columns.
		/// It is expected that the format of the array will be [(x, y), (x, y)] etc.
		/// </param>
		/// <param name="t">
		/// The target single dimension array of length 2 times the number of rows n.
		/// </param>
		public static void toSingleDimension(double[,] f, double[] t)
		{
			toSingleDimension(f, t, t.Length / 2);
		}

		/// <summary>
		/// Method converts from double dimension double array of format
		/// [(x, y), (x, y)] into single dimension arrays of format [x, y, x, y]
		/// </summary>
		/// <param name="f">
		/// The double dimension array to convert from, with n rows and 2 columns.
		/// It is expected that the format of the array will be [(x, y), (x, y)] etc.
		/// </param>
		/// <param name="t">
		/// The target single dimension array of length 2 times the number of rows n.
		/// </param>
		/// <param name="n">
		/// The number of rows to convert from f into t.
		/// </param>
		public static void toSingleDimension(double[,] f, double[] t, int n)
		{
			int i;
			// The bounds are the same as in the reverse copy: an out-of-range n throws after
			// writing the earlier pairs.
			for (i = 0; i < n; i++)
			{
				t[i * 2] = f[i, 0];       // x
				t[(i * 2) + 1] = f[i, 1]; // y
			}
		}
	}
}
