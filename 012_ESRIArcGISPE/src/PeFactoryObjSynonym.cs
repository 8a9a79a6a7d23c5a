/*
 * Holds a name synonym: an alternate name, the actual name, an authority name and a flag, under a
 * header built from the given type.
 */
namespace ESRI.ArcGIS.PE
{
	public class PeFactoryObjSynonym : PeFactoryObj
	{
		public string syn_name;

		public string act_name;

		public string auth_name;

		public bool mistake;

		public PeFactoryObjSynonym(int type, string syn, string act, string auth, bool m)
		{
			this.mHdr = new PeHeader(type);
			this.syn_name = syn;
			this.act_name = act;
			this.auth_name = auth;
			this.mistake = m;
		}

		public override PeFactoryObj clone()
		{
			PeFactoryObjSynonym peFactoryObjSynonym = new PeFactoryObjSynonym(this.mHdr.getType(), this.syn_name, this.act_name, this.auth_name, this.mistake);
			// The constructor set only the header type. This line replaces that header with the
			// original's clone, so the other header fields carry over to the copy.
			peFactoryObjSynonym.mHdr = this.mHdr.clone();
			return peFactoryObjSynonym;
		}
	}
}
