namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Summary description for PeSynonymEntry.
	/// </summary>
	public class PeSynonymEntry
	{
		#region Instance data members

		private string	synName	= null;
		private string	actName	= null;
		private string	auth	= null;
		private bool	mistake	= false;

		#endregion

		#region Constructors

		public PeSynonymEntry( string syn, string act, string ath, bool mis)
		{
			synName = syn;
			actName = act;
			auth = ath;
			mistake = mis;
		}

		#endregion

		#region Methods 

		/// <summary>
		/// method to retrive the synonym entry
		/// </summary>
		/// <returns>synonym</returns>
		public string getSynName() 
		{
			return synName; 
		}

		/// <summary>
		/// method to retrive the actual entry
		/// </summary>
		/// <returns>actual</returns>
		public string getActName() 
		{
			return actName; 
		}

		/// <summary>
		/// method to retrive the authority entry
		/// </summary>
		/// <returns>authority</returns>
		public string getAuthority() 
		{
			return auth; 
		}

		/// <summary>
		/// method to retrive the mistake entry
		/// </summary>
		/// <returns>mistake</returns>
		public bool getMistake() 
		{
			return mistake; 
		}
		#endregion
	}
}
