namespace ESRI.ArcGIS.PE{

	/// <summary>
	/// Bounds give the south, north, west and east limits of the area.
	/// </summary>
	public class PeFactoryObjAreacode{
		public string mName;
		public int mAreacode;
		public double mSlat;	//Southern-most latitude of area
		public double mNlat;	//Northern-most latitude of area
		public double mLlon;	//Western-most longitude of area
		public double mRlon;	//Eastern-most longitude of area
	
		public PeFactoryObjAreacode(string name
							,int areacode
							,double slat
							,double nlat
							,double llon
							,double rlon) {
			mName=name;
			mAreacode=areacode;
			mSlat=slat;
			mNlat=nlat;
			mLlon=llon;
			mRlon=rlon;
		}
	}
}
