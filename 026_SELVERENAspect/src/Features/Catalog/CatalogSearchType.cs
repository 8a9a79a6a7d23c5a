using SELVEREN.Common.Data.SqlCe;
using System.Data.SqlServerCe;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Symbology;
using SELVEREN.Aspect.DataStorage;

namespace SELVEREN.Aspect.Features.Catalog
{
	/// <summary>
	/// Represents the different types of searches in the database
	/// </summary>
	public enum CatalogSearchType
	{
		/// <summary>
		/// Limits search to just category names (field name)
		/// </summary>
		/// <example>searching just for the name of a category such as color or size</example>
		Categories,

		/// <summary>
		/// Limits search to just category values (user entered category value)
		/// </summary>
		/// <example>searching just for the value of a category, such as red or large</example>
		CategoryValues,

		/// <summary>
		/// Limits seach to just part name & part number
		/// </summary>
		Part
	}
}
