using System;
using System.Collections.Generic;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Common.Data;

namespace SELVEREN.Aspect.Features.Attributes {
	/// <summary>
	/// Represents an interface for filtering objects based on their values for one or several
	/// specific spatial feature attributes.
	/// </summary>
	public interface IAttributeFilter : ISerializableFilter {

		/// <summary>
		/// Gets the keys of all spatial features in a layer that match this filter's
		/// selection criteria.
		/// </summary>
		/// <param name="layerKey">the key of the spatial feature layer</param>
		/// <returns>a list of matching spatial feature keys</returns>
		/// <exception cref="ArgumentNullException">if layerKey is null</exception>
		/// <exception cref="DataContainerException">if the data container that contains the
		/// feature layer does not contain the specified feature layer</exception>
		IList<Key> GetMatchingObjectKeys(LayerKey layerKey);

		/// <summary>
		/// Determines whether a spatial feature matches this filter's selection criteria.
		/// </summary>
		/// <param name="objectKey">the object key of the spatial feature</param>
		/// <returns>true if the feature does match the filter, false if it does not</returns>
		/// <exception cref="ArgumentNullException">if objectKey is null</exception>
		/// <exception cref="DataContainerException">if the data container that contains the
		/// spatial feature does not contain the specified spatial feature</exception>
		bool IsObjectIncluded(Key objectKey);
	}
}
