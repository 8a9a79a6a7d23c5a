/*
 * Holds one projected coordinate system: macro codes for its geographic system, projection and
 * linear unit, all 0 at first, plus 16 parameter slots that start as null.
 */
namespace ESRI.ArcGIS.PE
{
    public class PeFactoryObjProjcs : PeFactoryObj
    {
        public int mMacroGeogcs;
        public int mMacroProjection;
        public int mMacroLinunit;
        public PeFactoryObjParameter[] mParams;

        public PeFactoryObjProjcs()
        {
            this.mHdr = new PeHeader(2);
            this.mMacroGeogcs = 0;
            this.mMacroProjection = 0;
            this.mMacroLinunit = 0;
            this.mParams = new PeFactoryObjParameter[16];
            for (int index = 0; index < 16; ++index)
                this.mParams[index] = null;
        }

        /// <summary>
        /// Makes a deep copy: the header and every non-null parameter are cloned, so changing the
        /// copy's parameters leaves the original untouched. It reads 16 entries from mParams, so a
        /// shorter array throws.
        /// </summary>
        public override PeFactoryObj clone()
        {
            PeFactoryObjProjcs peFactoryObjProjcs = new PeFactoryObjProjcs();
            peFactoryObjProjcs.mHdr = this.mHdr.clone();
            peFactoryObjProjcs.mMacroGeogcs = this.mMacroGeogcs;
            peFactoryObjProjcs.mMacroProjection = this.mMacroProjection;
            peFactoryObjProjcs.mMacroLinunit = this.mMacroLinunit;
            peFactoryObjProjcs.mParams = new PeFactoryObjParameter[16];
            for (int index = 0; index < 16; ++index)
                peFactoryObjProjcs.mParams[index] = this.mParams[index] == null ? (PeFactoryObjParameter)null : this.mParams[index].clone();
            return peFactoryObjProjcs;
        }
    }
}
