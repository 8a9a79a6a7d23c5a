/*
 * Factory record of type PE_TYPE_HVCOORDSYS holding a header and two integer macros, both zero
 * until set. clone copies the macros and a cloned header into a new object.
 */
using ESRI.ArcGIS.PE;

namespace ESRI.ArcGIS.PE
{
	public class PeFactoryObjHVCoordsys : PeFactoryObj
	{
		
		public int		mMacroCoordsys;	/* macro for 2D coordinate system.	*/
		public int		mMacroVertcs;		/* macro for vertical coordinate system	*/
		
		public PeFactoryObjHVCoordsys()
		{
			mHdr = new PeHeader(PeDefs.PE_TYPE_HVCOORDSYS);
			mMacroCoordsys = 0;
			mMacroVertcs = 0;
		}

		public override PeFactoryObj clone()
		{
			PeFactoryObjHVCoordsys obj;
			obj = new PeFactoryObjHVCoordsys();
			obj.mHdr = (PeHeader)mHdr.clone();
			obj.mMacroCoordsys = mMacroCoordsys;
			obj.mMacroVertcs = mMacroVertcs;
			return obj;
		}
	}
}
