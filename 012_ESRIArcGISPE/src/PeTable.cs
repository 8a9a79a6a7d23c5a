using System;
namespace ESRI.ArcGIS.PE
{
	
	/// <summary>* Define a number table by id and name </summary>
	///
	public class PeTable
	{
		
		/// <summary>
		/// The id and name are independent; setCode and setName change one without checking the
		/// other.
		/// </summary>
		private int mCode;
		private System.String mName;
		// Table id
		// Table name
		
		public PeTable(int code, System.String name)
		{
			mCode = code;
			mName = name;
		}
		/// <summary>* Returns the table id number.</summary>
		///
		public int getCode()
		{
			return mCode;
		}
		/// <summary>* Returns the table name.</summary>
		///
		public System.String getName()
		{
			return mName;
		}
		/// <summary>* Set the table's id.</summary>
		///
		public void setCode(int code)
		{
			mCode = code;
		}
		/// <summary>* Set the table's name.</summary>
		///
		public void setName(System.String name)
		{
			mName = name;
		}
	}
}
