/*
 * Factory record with a header created as PeHeader(4) and two integer macro fields, both zero at
 * start.
 */
namespace ESRI.ArcGIS.PE
{
    public class PeFactoryObjGeoxyzcs : PeFactoryObj
    {
        public int mMacroGeogcs;
        public int mMacroLinunit;

        public PeFactoryObjGeoxyzcs()
        {
            mHdr = new PeHeader(4);
            mMacroGeogcs = 0;
            mMacroLinunit = 0;
        }

        public override PeFactoryObj clone()
        {
            PeFactoryObjGeoxyzcs newEntry = new PeFactoryObjGeoxyzcs();
            // The header is copied through its own clone and the two integers by value, so the
            // copy shares no header with the source.
            newEntry.mHdr = mHdr.clone();
            newEntry.mMacroGeogcs = mMacroGeogcs;
            newEntry.mMacroLinunit = mMacroLinunit;
            return newEntry;
        }

    }
}
