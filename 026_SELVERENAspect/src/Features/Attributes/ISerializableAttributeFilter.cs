using System;
using SELVEREN.Common.Data;

namespace SELVEREN.Aspect.Features.Attributes {
	/// <summary>
	/// Represents an interface for filtering objects based on the values for a specific feature attribute.
	/// </summary>
	public interface ISerializableAttributeFilter : ISerializableFilter {

		/// <summary>
		/// Gets the name of the attribute to which the filter applies
		/// </summary>
		/// <exception cref="ArgumentNullException">if the attribute name is set to null</exception>
		/// <exception cref="ArgumentException">if the attribute name is set to an empty string</exception>
		/// <exception cref="InvalidOperationException">if IsDirty is true</exception>
		string AttributeName { get; }

	}
}
