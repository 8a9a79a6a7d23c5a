namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// An array of strings in the form the notation functions fill or read.
	/// </summary>
	public class PeStringArray
	{
		private readonly string[] m_strings;

		/// <summary>n strings, each null, for a notation function to fill; size is not used.</summary>
		public PeStringArray(int n, int size)
		{
			m_strings = new string[n];
		}

		public PeStringArray(string[] strings)
		{
			m_strings = (string[])strings.Clone();
		}

		public string[] GetPEArray()
		{
			return m_strings;
		}

		public string[] ToArray()
		{
			return (string[])m_strings.Clone();
		}
	}
}
