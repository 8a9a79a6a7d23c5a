using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common;

namespace SELVEREN.Aspect.Features.Attributes
{
    /// <summary>
    /// An attribute filter which contains multiple filters, which can be combined in different ways.
    /// </summary>
    [Serializable]
    public class AttributeMultiFilter : IAttributeFilter, ISerializableFilter
    {
        #region Constructors

        /// <summary>
        /// Initializes a new instance of the AttributeMultiFilter class.
        /// </summary>
        /// <param name="combinationType">The way in which the filters should be combined.</param>
        public AttributeMultiFilter(FilterCombinationType combinationType)
        {
            // The combination type cannot change after construction; only filters can be added.
            CombinationType = combinationType;
        }

        #endregion

		#region Public Properties

        /// <summary>
        /// Returns the combination type of this multi-filter.
        /// </summary>
        public FilterCombinationType CombinationType { get; private set; }

        /// <summary>
        /// Gets a collection of filters contained in this multi-filter.
        /// </summary>
        public ReadOnlyCollection<IAttributeFilter> Filters
        {
            // Each call wraps the live list, so later AddFilter calls show through an older
            // wrapper.
            get { return new ReadOnlyCollection<IAttributeFilter>(_filters); }
        }

		#endregion

		#region Public Methods

        /// <summary>
        /// Gets a list of object keys that match the search of this multi-filter.
        /// </summary>
        /// <param name="layerKey">The key for the layer or field for which to get the matching object keys.</param>
        /// <returns>A list of object keys.</returns>
        /// <exception cref="ArgumentNullException">The layerKey argument is null.</exception>
        /// <exception cref="InvalidOperationException">The feature data source type is not supported for this task.</exception>
        /// <exception cref="ArgumentException">The layerKey is invalid.</exception>
        public IList<Key> GetMatchingObjectKeys(LayerKey layerKey)
        {
            // With no filters this returns null, which callers read as no restriction, not as an
            // empty match.
            if ( _filters.Count == 0 )
                return null;

            // The result is materialized here because the combined keys are a deferred LINQ chain
            // over the child filters.
            IEnumerable<Key> keys = GetMatchingKeysFromFilters( layerKey );
            return keys == null ? null : keys.ToList();
        }

        /// <summary>
        /// Returns a values indicating whether or not an object should be included in search results for the search provided by this filter.
        /// </summary>
        /// <param name="objectKey">The key for the object to check for inclusion.</param>
        /// <returns>True means it should be included; false means it should not be included.</returns>
        /// <exception cref="ArgumentNullException">The objectKey argument is null.</exception>
        /// <exception cref="InvalidOperationException">The feature data source type is not supported for this task.</exception>
        /// <exception cref="ArgumentException">The objectKey is invalid.</exception>
        public bool IsObjectIncluded(Key objectKey)
        {
            if ( objectKey == null )
                throw new ArgumentNullException( "objectKey" );

		    // With no filters every object is included, consistent with the null from
		    // GetMatchingObjectKeys.
		    if ( _filters.Count == 0 )
                return true;

            return IsObjectIncludedInFilters( objectKey );
        }
		
		#endregion

        #region ISerializableFilter Implementation

        /// <summary>
        /// Converts a filter to a serializable object.
        /// </summary>
        /// <returns>The serializable filter.</returns>
        public string SerializeToString()
        {
            return SerializationHelpers.SerializeToString( GetSerializableFilter() );
        }

        /// <summary>
        /// Deserializes the multi-filter from a string.
        /// </summary>
        /// <param name="serializedString">The string to deserialize.</param>
        /// <param name="storage">The Aspect project the filter will be applied to.</param>
        /// <returns>An attribute multi-filter.</returns>
        public static AttributeMultiFilter Deserialize( string serializedString, IProjectStorage storage )
        {
            SerializableMultiFilter s = SerializationHelpers.Deserialize<SerializableMultiFilter>( serializedString );
            return s.GetAttributeMultiFilter( storage );
        }

        #endregion
		
		#region Public Methods

        /// <summary>
        /// Adds a filter to this multi-filter.
        /// </summary>
        /// <param name="filter">The filter to add.</param>
        /// <exception cref="ArgumentNullException">The filter argument is null.</exception>
        public void AddFilter(IAttributeFilter filter)
        {
            if ( filter == null )
                throw new ArgumentNullException("filter");

            // Filters equal to one already added are skipped, so duplicates never change the
            // result.
            if ( !_filters.Contains( filter ) )
                _filters.Add( filter );
        }

        #endregion

        #region Private Methods

        private IEnumerable<Key> GetMatchingKeysFromFilters(LayerKey layerKey)
        {
            // The first filter seeds the set. For example, with Intersect, {1,2,3} then {2,3,4}
            // gives {2,3}; with Union it gives {1,2,3,4}.
            IEnumerable<Key> keys = null;
            foreach ( IAttributeFilter filter in _filters )
            {
                // A filter returning null sets no restriction: And skips it, and Or returns null.
                IList<Key> filterKeys = filter.GetMatchingObjectKeys(layerKey);
                if ( filterKeys == null )
                {
                    if ( CombinationType == FilterCombinationType.Or )
                        return null;
                    continue;
                }

                if ( keys == null )
                    keys = filterKeys;
                else
                {
                    // A combination type other than Intersect or Union leaves keys as they were
                    // after the first filter.
                    switch ( CombinationType )
                    {
                        case FilterCombinationType.And:
                            keys = keys.Intersect( filterKeys ).Distinct();
                            break;
                        case FilterCombinationType.Or:
                            keys = keys.Union( filterKeys ).Distinct();
                            break;
                    }
                }
            }

            return keys;
        }

        private bool IsObjectIncludedInFilters(Key objectKey)
        {
	        bool? result = null;
            foreach ( IAttributeFilter filter in _filters )
            {
                // The first filter seeds the result, then each later one is ANDed for Intersect or
                // ORed for Union. Every filter is evaluated; there is no early exit.
                if ( result == null )
                    result = filter.IsObjectIncluded(objectKey);
                else
                {
                    switch ( CombinationType )
                    {
                        case FilterCombinationType.And:
                            result = result.Value && filter.IsObjectIncluded(objectKey);
                            break;
                        case FilterCombinationType.Or:
                            result = result.Value || filter.IsObjectIncluded(objectKey);
                            break;
                    }
                }
            }

            // result should not ever be null, but this silences warnings
            return result.HasValue && result.Value;
        }

        /// <summary>
        /// Gets a FileAttributeFilter object that can be used to filter by part.
        /// </summary>
        /// <param name="storage">The Aspect project the filter will be applied to.</param>
        /// <returns>A FileAttributeFilter object that can be used to filter by part.</returns>
        /// <exception cref="ArgumentException">The attribute or value is invalid, or the key is invalid.</exception>
        public IAttributeFilter GetAttributeFilter( IProjectStorage storage )
        {
            // Converts each child filter with the given storage into a new multi-filter of the
            // same combination type.
            AttributeMultiFilter result = new AttributeMultiFilter( CombinationType );

            foreach ( var filter in Filters )
            {
                result.AddFilter( filter.GetAttributeFilter( storage ) );
            }

            return result;
        }

        /// <summary>
        /// Converts a filter to a serializable object.
        /// </summary>
        /// <returns>The serializable filter.</returns>
        public ISerializableFilter GetSerializableFilter()
        {
            SerializableMultiFilter result =
                new SerializableMultiFilter( this );

            return result;
        }

        #endregion
		
		#region Private Variables / Properties

        private readonly List<IAttributeFilter> _filters = new List<IAttributeFilter>();
		
		#endregion

        #region Equality Members

        protected bool Equals( AttributeMultiFilter other )
	    {
		    // This compares the two lists by reference, so separate instances with the same
		    // filters are not equal unless they share the list.
		    return Equals( _filters, other._filters ) && CombinationType == other.CombinationType;
	    }

	    public override bool Equals( object obj )
	    {
		    if ( ReferenceEquals( null, obj ) ) return false;
		    if ( ReferenceEquals( this, obj ) ) return true;
		    if ( obj.GetType() != this.GetType() ) return false;
		    return Equals( (AttributeMultiFilter)obj );
	    }

	    public override int GetHashCode()
	    {
		    unchecked
		    {
			    // The hash uses the list reference and the combination type, matching the
			    // reference comparison in Equals.
			    return ( ( _filters != null ? _filters.GetHashCode() : 0 )* 397 ) ^ (int)CombinationType;
		    }
	    }

	    #endregion
    }
}
