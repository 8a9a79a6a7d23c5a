namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Public class used to represent information about code ranges used by the PeFactory
	/// </summary>
	public class PeFactoryCodeRangeEntry
	{
		/// <summary>
		/// Internal, so code ranges are only built inside the library; min and max are stored as
		/// given, without ordering them.
		/// </summary>
		internal PeFactoryCodeRangeEntry(int minCode, int maxCode, string authName, string authVersion)
		{
			mMinCode = minCode;
			mMaxCode = maxCode;
			mAuthName = authName;
			mAuthVersion = authVersion;
		}
		
		/// <summary>
		/// Returns true if the code is in range
		/// </summary>
		/// <param name="code">Code to check against range</param>
		/// <returns>bool : True if code is in range</returns>
		public bool checkCode(int code)
		{
			// Both bounds are inclusive: with a range of 7001 to 7058, 7001 and 7058 pass, 7000
			// and 7059 fail. If min exceeds max, every code fails.
			if ( (code < mMinCode) ||
                (code > mMaxCode))
			{
				return false;
			}
			
			return true;
		}

        /// <summary>
        /// Returns the smallest valid code in this factory's code range
        /// </summary>
        /// <returns>int</returns>
		public int getMinCode()
        {
            return mMinCode;
        }

        /// <summary>
        /// Returns the largest valid code in this factory's code range
        /// </summary>
        /// <returns>int</returns>
		public int getMaxCode()
        {
            return mMaxCode;
        }

        /// <summary>
        /// Returns the name of the authority that this code range points towards
        /// </summary>
        /// <returns>string</returns>
		public string getAuthName()
        {
            return mAuthName;
        }

        /// <summary>
        /// Returns the version of the authority that this code range points towards
        /// </summary>
        /// <returns>string</returns>
		public string getAuthVersion()
        {
            return mAuthVersion;
        }

		private int mMinCode;
		private int mMaxCode;
		private string mAuthName;
		private string mAuthVersion;
	}
}
