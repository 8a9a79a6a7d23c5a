/*
 * Factory record for an angular unit; clone copies the header through its own clone and the names
 * and factor as values.
 */
namespace ESRI.ArcGIS.PE {
	public class PeFactoryObjAngunit : PeFactoryObj {
		public string mDisplay;
		public string mPlural;
		public string mAbbr;
		public double mFactor;

		public PeFactoryObjAngunit() {
			mHdr=new PeHeader(PeType.PE_TYPE_ANGUNIT);
			mFactor=0.0;
		}

		public override PeFactoryObj clone() {
			return new PeFactoryObjAngunit() {
				mHdr=mHdr.clone(),
				mDisplay=mDisplay,
				mPlural=mPlural,
				mAbbr=mAbbr,
				mFactor=mFactor
			};
		}
	}
}
