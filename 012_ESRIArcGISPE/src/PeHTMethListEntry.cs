/*
 * Holds one registry entry: an integer code, an authority name and version, a name, and forward,
 * inverse and array delegates. The constructor and the delegate fields are internal, so only this
 * assembly builds entries and calls the functions; public getters expose only the code and the
 * names.
 */
namespace ESRI.ArcGIS.PE 
{
	public class PeHTMethListEntry 
	{
		internal int	mCode;
		internal string mAuthName;
		internal string mAuthVersion;
		internal string mName;
		internal PeHTMethodFunction mFwd;
		internal PeHTMethodFunction mInv;
		internal PeHTMethodArrayFunction mArray;

		internal PeHTMethListEntry(int code , string authName , string authVersion , string name , PeHTMethodFunction fwd , PeHTMethodFunction inv , PeHTMethodArrayFunction array ) 
		{
			mCode = code ;
			mAuthName = authName;
			mAuthVersion = authVersion;
			mName = name ;
			mFwd = fwd ;
			mInv = inv ;
			mArray = array ;
		}

		public int getCode() 
		{
			return (mCode);
		}

		public string getName() 
		{
			return (mName);
		}

		public string getAuthName() 
		{
			return (mAuthName);
		}

		public string getAuthVersion() 
		{
			return (mAuthVersion );
		}
	};
}
