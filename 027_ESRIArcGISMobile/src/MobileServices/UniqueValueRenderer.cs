using System.Collections.Generic;
using System.Collections;


namespace ESRI.ArcGIS.Mobile.MobileServices
{
	/// <summary>
	/// UniqueValueRenderer renders a single feature class by its specified value.
	/// </summary>
	public class UniqueValueRenderer : FeatureRenderer
	{
		public UniqueValueRenderer(){}

		/// <summary>
		/// Gets a list of field indexes to draw with certain symbols.
		/// </summary>
		/// <returns></returns>
		public IList<int> ColumnIndexes
		{
			get {
				return new List<int>();
			}
		}

		/// <summary>
		/// Gets a list of UniqueValue objects containing symbol settings for each field.
		/// </summary>
		public IList<IList<UniqueValue>> SymbolMap
		{
			get {
				return new List<IList<UniqueValue>>();
			}
		}

		/// <summary>
		/// Sets the character, which is seperating field values. The default is '/' a slash character.
		/// </summary>
		public string ColumnDelimiter
		{
			set { ; }
		}
	}
}
