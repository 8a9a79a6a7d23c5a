using System;
namespace ESRI.ArcGIS.PE
{
	
	/// <summary>* Factory object for deprecated id </summary>
	/// <remarks>*  represents objects that are not used, but left for backward compatibility
	/// *
	/// *  Type = PE_TYPE_COORDSYS:
	/// *     code = id of the coordsys it has been refactored to.  (Replacement)
	/// *     status is same as coordsys. (Renamed or renumbered.)
	/// *
	/// *  Type = PE_TYPE_DATUM :
	/// *     code = id of the datum it has been refactored to. (Replacement)
	/// *     status is same as datum. (Renamed or renumbered.) </remarks>
	public class PeFactoryObjDeprecated:PeFactoryObj
	{
		/// <summary>
		/// The meaning of code and status depends on the header type: for coordinate systems and
		/// datums, code is the id of the replacement.
		/// </summary>
		public int code;
		public int status;
		
		public PeFactoryObjDeprecated(int type, int code, int status)
		{
			mHdr = new PeHeader(type);
			this.code = code;
			this.status = status;
		}
		
		public override PeFactoryObj clone()
		{
			// The constructor builds a fresh header, which the initializer then replaces with a
			// clone of this one.
			return new PeFactoryObjDeprecated(mHdr.getType(), code, status) {mHdr = mHdr.clone()};
		}
	}
}
