namespace ESRI.ArcGIS.PE
{
/// <summary> This class stores one parameter definition</summary>
	public class PeFactoryObjParameter
	{
		/// <summary> Initialize an empty object.
		/// </summary>
		public PeFactoryObjParameter()
		{
			mCode = 0;
			mValue = 0;
		}
		
		/// <summary> Initialize a specified object.
		/// </summary>
		public PeFactoryObjParameter(int code, double value)
		{
			mCode = code;
			mValue = value;
		}
		
		/// <summary> Clone this object.
		/// </summary>
		public PeFactoryObjParameter clone()
		{
			// Copies both fields by value; the copy shares no state with this object, so changing
			// one never affects the other.
			PeFactoryObjParameter p=new PeFactoryObjParameter();
			p.mCode=this.mCode;
			p.mValue=this.mValue;
			return p;
		}
		public int mCode;
		public double mValue;
	}
}
