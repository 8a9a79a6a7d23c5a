/*
 * A factory object for an area unit that holds display, plural and abbreviated names, a factor and
 * a reference code; clone gives a new object with a cloned header.
 */
namespace ESRI.ArcGIS.PE
{
	public class PeFactoryObjAreaunit : PeFactoryObj
	{
		public string mDisplay;
		public string mPlural;
		public string mAbbr;
		public double mFactor;
		public int mRefcode;

		public PeFactoryObjAreaunit()
		{
			mHdr = new PeHeader(67108864);
			mFactor = 0.0;
			mRefcode = 0;
		}

		public override PeFactoryObj clone()
		{
			PeFactoryObjAreaunit u = new PeFactoryObjAreaunit();
			u.mHdr = mHdr.clone();
			u.mDisplay = mDisplay;
			u.mPlural = mPlural;
			u.mAbbr = mAbbr;
			u.mFactor = mFactor;
			u.mRefcode = mRefcode;

			return u;
		}
	}
}
