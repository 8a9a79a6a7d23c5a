/*
 * Factory record of type PE_TYPE_VERTCS holding a header, two integer macros and a fixed array of
 * PE_PARM_MAX parameter slots, with empty slots left null. clone gives the copy its own new array,
 * filled with a clone of each filled slot and null for each empty one.
 */
using ESRI.ArcGIS.PE;

namespace ESRI.ArcGIS.PE
{
	public class PeFactoryObjVertcs : PeFactoryObj
	{
		
		public int		mMacroHVDatum;  /* macro for HV Datum, if any.	*/
		public int		mMacroLinunit;  /* macro for linear units		*/
		public PeFactoryObjParameter[] mParams = new PeFactoryObjParameter[PeDefs.PE_PARM_MAX];
		
		public PeFactoryObjVertcs()
		{
			mHdr = new PeHeader(PeDefs.PE_TYPE_VERTCS);
			mMacroHVDatum = 0;
			mMacroLinunit = 0;
			for (int i=0; i<PeDefs.PE_PARM_MAX; ++i)
				mParams[i] = null;
		}

		public override PeFactoryObj clone()
		{
			PeFactoryObjVertcs obj = new PeFactoryObjVertcs();
			obj.mHdr = (PeHeader)mHdr.clone();
			obj.mMacroHVDatum = mMacroHVDatum;
			obj.mMacroLinunit = mMacroLinunit;
			
			obj.mParams = new PeFactoryObjParameter[PeDefs.PE_PARM_MAX];
			for (int i=0; i<PeDefs.PE_PARM_MAX; i++)
				obj.mParams[i] = (mParams[i] == null) ? null : (PeFactoryObjParameter)mParams[i].clone();
			
			return obj;
		}
	}
}
