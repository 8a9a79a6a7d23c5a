/*
 * Holds a factory code paired with an area code and an accuracy value, all set by the constructor.
 */
using ESRI.ArcGIS.PE;

namespace ESRI.ArcGIS.PE
{
	public class PeFactoryObjMDAentry 
	{
		public int mFactorycode;
		public int mAreacode;
		public double mAccuracy;

		public PeFactoryObjMDAentry(int factorycode, int areacode, double accuracy) 
		{
			mFactorycode = factorycode;
			mAreacode = areacode;
			mAccuracy = accuracy;
		}
	}
}
