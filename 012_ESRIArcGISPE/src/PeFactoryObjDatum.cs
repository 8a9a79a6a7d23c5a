/*
 * Datum factory record whose only own field is its spheroid code; clone copies that code plus a
 * cloned header.
 */
namespace ESRI.ArcGIS.PE
{
	/// <summary>* Factory object for Datum </summary>
	///
	public class PeFactoryObjDatum:PeFactoryObj
	{
		public int mMacroSpheroid; // Macro spheroid

		public PeFactoryObjDatum()
		{
			mHdr = new PeHeader(32);
			mMacroSpheroid = 0;
		}
		
		public override PeFactoryObj clone()
		{
			PeFactoryObjDatum copy = new PeFactoryObjDatum();
			copy.mHdr = mHdr.clone();
			copy.mMacroSpheroid = mMacroSpheroid;
			
			return copy;
		}
	}
}
