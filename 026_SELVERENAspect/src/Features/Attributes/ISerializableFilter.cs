using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Common.Data;

namespace SELVEREN.Aspect.Features.Attributes
{
	/// <summary>
	/// Represents a serializable filter for selecting spatial features.
	/// </summary>
	public interface ISerializableFilter
	{
		/// <summary>
		/// Gets an attribute filter that contains all the values in the serializable filter, including
		/// user entered values like DateTimes or added filters.
		/// </summary>
		/// <param name="storage">the project storage to use to create attribute filters</param>
		/// <returns>the attribute filter</returns>
		IAttributeFilter GetAttributeFilter(IProjectStorage storage);

		/// <summary>
		/// Gets a serializable filter that contains all the values in the serializable filter, including
		/// user entered values like DateTimes or added filters.
		/// </summary>
		/// <returns>the serializable filter</returns>
		ISerializableFilter GetSerializableFilter();
	}
}
