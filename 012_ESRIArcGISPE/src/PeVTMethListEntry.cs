/*
 * Pairs a vertical transformation method's code, authority name, authority version and name with
 * its forward, inverse, constants and defaults delegates. The constructor is internal, so only
 * this assembly creates entries. The getters expose the four identifying values, while the
 * delegates stay reachable only through the internal fields.
 */
namespace ESRI.ArcGIS.PE
{
	/**
	 * Entry of the vertical transformation method list
	 */
	public class PeVTMethListEntry
	{
		internal int mCode;
		internal string mAuthName;
		internal string mAuthVersion;
		internal string mName;
		internal PeVTMethodFunction mFwd;
		internal PeVTMethodFunction mInv;
		internal PeVTConstFunction mVTconstfunc;
		internal PeVTDefaultsFunction mVTdefaultsfunc;

		internal PeVTMethListEntry(int code, string authName, string authVersion, string name, 
			PeVTMethodFunction fwd, PeVTMethodFunction inv, 
			PeVTConstFunction vtconstfunc, PeVTDefaultsFunction vtdefaultsfunc)
		{
			mCode = code;
			mAuthName = authName;
			mAuthVersion = authVersion;
			mName = name;
			mFwd = fwd;
			mInv = inv;
			mVTconstfunc = vtconstfunc;
			mVTdefaultsfunc = vtdefaultsfunc;
		}

		public int getCode()
		{
			return mCode;
		}

		public string getName()
		{
			return mName;
		}

		public string getAuthName()
		{
			return mAuthName;
		}

		public string getAuthVersion()
		{
			return mAuthVersion;
		}
	}
}
