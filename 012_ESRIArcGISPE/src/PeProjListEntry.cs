/*
 * Registry record that pairs a projection's numeric code, authority name, authority version and
 * name with its forward and inverse delegates. It also holds an optional constants builder, which
 * is null for projections that cache no constants.
 */
namespace ESRI.ArcGIS.PE
{
	public class PeProjListEntry
	{
		internal PeProjListEntry(int code, string authName, string authVersion, string name, PeProjectionFunction fwd, PeProjectionFunction inv, PePCSConstFunction PCSconstfunc)
		{
		mCode = code;
		mAuthName = authName;
		mAuthVersion = authVersion;
		mName = name;
		mFwd = fwd;
		mInv = inv;
		mPCSconstfunc = PCSconstfunc;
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

		/// <summary>
		/// The fields are internal, so code in this assembly can reach the delegates directly. The
		/// public getters expose only the identifying values.
		/// </summary>
		internal int mCode;
		internal string mAuthName;
		internal string mAuthVersion;
		internal string mName;
		internal PeProjectionFunction mFwd;
		internal PeProjectionFunction mInv;
		internal PePCSConstFunction mPCSconstfunc;
	}
}
