/*
 * Three ints that can be read and written by index 0 to 2.
 */
namespace SolriRo {
	internal struct IntTriple
	{
		public int m_0;
		public int m_1;
		public int m_2;

		/// <summary>
		/// An out-of-range index reads as 0, and writing to one changes nothing, so no exception is
		/// thrown.
		/// </summary>
		public int this[int index]  {
		get {
			switch (index) {
			  case 0:
				   return m_0;
			  case 1:
				   return m_1;
			  case 2:
				   return m_2;
			  default:
				   return 0;
			}
		}

		set {
			switch (index) {
			  case 0:
				   m_0 = value;
				   break;
			  case 1:
				   m_1 = value;
				   break;
			  case 2:
				   m_2 = value;
				   break;
			 }
			}
		}
	}
}
