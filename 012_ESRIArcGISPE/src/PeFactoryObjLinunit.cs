/*
 * Holds the data for one linear unit: display name, plural, abbreviation, conversion factor and
 * reference code, under a header typed as a linear unit.
 */
namespace ESRI.ArcGIS.PE
{
	/**
	 * Describes a factory linunit object.
	 */
	public class PeFactoryObjLinunit : PeFactoryObj
	{
        public string mDisplay;
        public string mPlural;
        public string mAbbr;
        public double mFactor;
        public int mRefcode;

        /// <summary>
        /// The header is fixed to the linear-unit type. The string fields stay null until they are
        /// assigned.
        /// </summary>
        public PeFactoryObjLinunit()
        {
            mHdr = new PeHeader(PeDefs.PE_TYPE_LINUNIT);
            mFactor = 0.0;
            mRefcode = 0;
        }


        /** @copydoc PeFactoryObj.clone()
         */
        public override PeFactoryObj clone()
        {
            PeFactoryObjLinunit ans = new PeFactoryObjLinunit();
            // The header is cloned, so the copy does not share it with the original.
            ans.mHdr = mHdr.clone();
            ans.mDisplay = this.mDisplay;
            ans.mPlural = this.mPlural;
            ans.mAbbr = this.mAbbr;
            ans.mFactor = this.mFactor;
            ans.mRefcode = this.mRefcode;


            return ans;
        }

    }

}
