using System;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Common.Data;

namespace SELVEREN.Aspect.Features.Attributes {
	/// <summary>
	/// Represents an interface for filtering spatial features based on their matching to a string value
	/// in a certain way (contains, exact match, etc).
	/// </summary>
	public interface IStringFilter : ISerializableAttributeFilter {

		/// <summary>
		/// Gets the comparison method to use on the attribute value
		/// </summary>
		/// <exception cref="InvalidOperationException">if IsDirty is true</exception>
		StringFilterComparison Comparison { get; }

		/// <summary>
		/// Gets the comparison value to be compared to the attribute value using the comparison method
		/// </summary>
		/// <exception cref="ArgumentNullException">if the comparison value is set to null</exception>
		/// <exception cref="InvalidOperationException">if IsDirty is true</exception>
		string ComparisonValue { get; }
	}
}
