/*
 * Factory record for a prime meridian's longitude; clone copies the header and the longitude.
 */
namespace ESRI.ArcGIS.PE {

    public class PeFactoryObjPrimem : PeFactoryObj {
		public double mLongitude;
		
		public PeFactoryObjPrimem() {
			mHdr=new PeHeader(PeType.PE_TYPE_PRIMEM);
			mLongitude=0.0;
		}

		public override PeFactoryObj clone() {
			return new PeFactoryObjPrimem() {
				mHdr=mHdr.clone(),
				mLongitude=mLongitude
			};
		}
	}
}
