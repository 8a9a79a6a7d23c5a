using System;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Common.Data;

namespace SELVEREN.Aspect.Features.Attributes {
	/// <summary>
	/// Represents an interface for filtering spatial features based on one of their attribute values being
	/// greater than, less than, or equal to a certain number or DateTime.
	/// </summary>
	public interface IEqualityFilter : ISerializableAttributeFilter {

		/// <summary>
		/// Gets the comparison method to use on the attribute value (less than, greater than, equal to, etc)
		/// </summary>
		/// <exception cref="InvalidOperationException">if IsDirty is true</exception>
		EqualityFilterComparison Comparison { get; }

		/// <summary>
		/// Gets the comparison value to be compared to the attribute value using the comparison method
		/// </summary>
		/// <exception cref="InvalidOperationException">if IsDirty is true</exception>
		object ComparisonValue { get; }
	}
}
