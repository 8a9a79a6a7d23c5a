namespace ESRI.ArcGIS.PE
{
	/// <summary>* Factory object for Geographic Coordinate System </summary>
	///
	public class PeFactoryObjGeogcs:PeFactoryObj
	{
		/// <summary>
		/// All three references are codes into other tables, and zero means unset. The copy
		/// routines treat zero as nothing to copy.
		/// </summary>
		public int mMacroDatum; // Macro datum
		public int mMacroPrimem; // Macro prime meridian
		public int mMacroAngunit; // Macro angular unit
		
		public PeFactoryObjGeogcs()
		{
			mHdr = new PeHeader(1);
			mMacroDatum = 0;
			mMacroPrimem = 0;
			mMacroAngunit = 0;
		}
		
		public override PeFactoryObj clone()
		{
			PeFactoryObjGeogcs copy = new PeFactoryObjGeogcs();
			// The header is cloned separately; the remaining fields are plain ints.
			copy.mHdr = mHdr.clone();
			copy.mMacroDatum = mMacroDatum;
			copy.mMacroPrimem = mMacroPrimem;
			copy.mMacroAngunit = mMacroAngunit;
			return copy;
		}
	}
}
