namespace ESRI.ArcGIS.PE
{
/// <summary> This class stores string literal entities definition information.</summary>
    public class PeFactoryObjDefstring : PeFactoryObj
	{
		/// <summary> Initialize an empty object.</summary>
		public PeFactoryObjDefstring()
		{
			// The header type value is passed through unchanged; the type and code fields start at
			// zero until a caller sets them.
			this.mHdr = new PeHeader(33554432);
			this.type=0;
			this.code=0;
		}
		
		/// <summary> Clone this object.</summary>
		public override PeFactoryObj clone()
		{
			PeFactoryObjDefstring p=new PeFactoryObjDefstring();
			p.mHdr=this.mHdr.clone();
			p.type=this.type;
			p.code=this.code;
			return p;
		}
		public int type;
		public int code;
	}
	
	//
	// PeFactoryObjCodechange
	//
	/// <summary> This class stores code change information.</summary>
	public class PeFactoryObjCodechange:PeFactoryObj
	{
		/// <summary> Initialize a specified object.</summary>
		public PeFactoryObjCodechange(int type, int old_code, int new_code)
		{
			// The type given here becomes the header type; old_code and new_code map one code to
			// its replacement.
			this.mHdr = new PeHeader(type);
			this.old_code = old_code;
			this.new_code = new_code;
		}
		
		/// <summary> Clone this object.</summary>
		public override PeFactoryObj clone()
		{
			// The header is cloned afterwards so the copy does not share the header object created
			// from the type alone.
			PeFactoryObjCodechange p = new PeFactoryObjCodechange(this.mHdr.getType(), this.old_code, this.new_code);
			p.mHdr = this.mHdr.clone();
			return p;
		}
		public int old_code;
		public int new_code;
	}
}
