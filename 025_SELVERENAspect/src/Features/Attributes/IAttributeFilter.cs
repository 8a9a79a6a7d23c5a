using System.Collections.Generic;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Projects;

namespace SELVEREN.Aspect.Features.Attributes
{
    /// <summary>
    /// An IAttributeFilter determines whether an object, typically 
    /// a part, should be included in some kind of collection. 
    /// </summary>
    public interface IAttributeFilter : ISerializableFilter
    {
        /// <summary>
        /// Returns the keys of objects in the given layer that pass the filter.
        /// </summary>
        IList<Key> GetMatchingObjectKeys(LayerKey layerKey);

        /// <summary>
        /// Tests a single object, by key, against the filter.
        /// </summary>
        bool IsObjectIncluded(Key objectKey);
    }
}
