/*
 * A factory object that pairs a header with an integer type and a category string; clone gives the
 * copy its own cloned header but the same category string reference.
 */
using System;
namespace ESRI.ArcGIS.PE
{
	public class PeFactoryObjAreainfo : PeFactoryObj
	{
		public int mType;
		public String mCategory;
		public PeFactoryObjAreainfo()
		{
			mHdr = new PeHeader(2097152);
			mType = 0;
			mCategory = null;
		}
		public override PeFactoryObj clone()
		{
			PeFactoryObjAreainfo obj = new PeFactoryObjAreainfo();
			obj.mHdr = ((PeHeader)(mHdr.clone()));
			obj.mType = mType;
			obj.mCategory = mCategory;
			return obj;
		}
	}
}
