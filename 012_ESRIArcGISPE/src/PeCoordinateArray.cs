namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// A block of n points (longitude/x in column 0, latitude/y in column 1) in the form the
	/// transformation and notation functions take.
	/// </summary>
	public class PeCoordinateArray
	{
		public double[,] m_coords;

		public PeCoordinateArray(int n)
		{
			m_coords = new double[n, 2];
		}

		/// <summary>Copies the first n points of coords.</summary>
		public PeCoordinateArray(double[,] coords, int n)
		{
			m_coords = new double[n, 2];
			for (int i = 0; i < n; i++)
			{
				m_coords[i, 0] = coords[i, 0];
				m_coords[i, 1] = coords[i, 1];
			}
		}

		public int Count()
		{
			return m_coords.GetLength(0);
		}

		public double Get(int i, int j)
		{
			return m_coords[i, j];
		}

		public void Set(int i, int j, double value)
		{
			m_coords[i, j] = value;
		}

		/// <summary>The points themselves, for the functions that convert them in place.</summary>
		public double[,] op_Implicit()
		{
			return m_coords;
		}
	}
}
