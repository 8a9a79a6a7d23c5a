/*
 * Combines several attribute filters into one, joined by a single And or Or rule. Key queries for
 * a layer combine each child's key list, and single-object checks combine each child's verdict
 * under the same rule. With no children, the key query returns null and IsObjectIncluded returns
 * true. The filter is serialized through SerializableMultiFilter, and GetAttributeFilter rebuilds
 * it by asking each child for its own storage-bound filter.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common;

namespace SELVEREN.Aspect.Features.Attributes
{
    [Serializable]
    public class AttributeMultiFilter : IAttributeFilter, ISerializableFilter
    {
        /// <summary>
        /// Child filters are kept in insertion order. AddFilter rejects null and skips any filter
        /// that Contains reports as already present, which relies on the children's Equals.
        /// </summary>
        private readonly List<IAttributeFilter> _filters = new List<IAttributeFilter>();

        public AttributeMultiFilter(FilterCombinationType combinationType)
        {
            CombinationType = combinationType;
        }

        public FilterCombinationType CombinationType { get; private set; }

        /// <summary>
        /// Each get wraps the live list in a new read-only view, so the view shows later AddFilter
        /// calls but cannot modify the list.
        /// </summary>
        public ReadOnlyCollection<IAttributeFilter> Filters
        {
            get { return new ReadOnlyCollection<IAttributeFilter>(_filters); }
        }

        #region IAttributeFilter Members

        /// <summary>
        /// The key sequence is materialized with ToList, so the lazy Intersect and Union chain runs
        /// once, here. With a single child filter, the result is a copy of that child's list.
        /// </summary>
        public IList<Key> GetMatchingObjectKeys(LayerKey layerKey)
        {
            if (_filters.Count == 0)
            {
                return null;
            }

            IEnumerable<Key> keys = GetMatchingKeysFromFilters(layerKey);
            if (keys == null)
            {
                return null;
            }

            return keys.ToList();
        }

        public bool IsObjectIncluded(Key objectKey)
        {
            if (objectKey == null)
            {
                throw new ArgumentNullException("objectKey");
            }

            // With no filters, every object is included, which agrees with the unrestricted null
            // returned by GetMatchingObjectKeys.
            if (_filters.Count == 0)
            {
                return true;
            }

            return IsObjectIncludedInFilters(objectKey);
        }

        #endregion

        public string SerializeToString()
        {
            return SerializationHelpers.SerializeToString(GetSerializableFilter());
        }

        /// <summary>
        /// The string is parsed into a SerializableMultiFilter, which then rebuilds the filter
        /// against the given storage.
        /// </summary>
        public static AttributeMultiFilter Deserialize(string serializedString, IProjectStorage storage)
        {
            var serializableMultiFilter = SerializationHelpers.Deserialize<SerializableMultiFilter>(serializedString);
            return serializableMultiFilter.GetAttributeMultiFilter(storage);
        }

        public void AddFilter(IAttributeFilter filter)
        {
            if (filter == null)
            {
                throw new ArgumentNullException("filter");
            }

            if (!_filters.Contains(filter))
            {
                _filters.Add(filter);
            }
        }

        /// <summary>
        /// The first filter giving a key list seeds the set; each later one is intersected (And) or
        /// unioned (Or) with it. For example, {1,2,3} And {2,3,4} gives {2,3}, while Or gives
        /// {1,2,3,4}. A filter giving null sets no restriction: And skips it, Or returns null.
        /// </summary>
        private IEnumerable<Key> GetMatchingKeysFromFilters(LayerKey layerKey)
        {
            IEnumerable<Key> keys = null;
            foreach (var filter in _filters)
            {
                IList<Key> filterKeys = filter.GetMatchingObjectKeys(layerKey);
                if (filterKeys == null)
                {
                    if (CombinationType == FilterCombinationType.And)
                    {
                        continue;
                    }
                    return null;
                }

                if (keys == null)
                {
                    keys = filterKeys;
                }
                else
                {
                    keys = CombinationType == FilterCombinationType.And
                               ? keys.Intersect(filterKeys).Distinct()
                               : keys.Union(filterKeys).Distinct();
                }
            }
            return keys;
        }

        /// <summary>
        /// The first child sets the verdict. Under And, any later false makes it false; under Or,
        /// any later true makes it true. For example, And over true, false, true gives false, and
        /// Or over false, true gives true. Every child is queried, and none is skipped.
        /// </summary>
        private bool IsObjectIncludedInFilters(Key objectKey)
        {
            bool? isIncluded = null;
            foreach (var filter in _filters)
            {
                if (isIncluded == null)
                {
                    isIncluded = filter.IsObjectIncluded(objectKey);
                }
                else if (CombinationType == FilterCombinationType.And)
                {
                    isIncluded = filter.IsObjectIncluded(objectKey) ? isIncluded : false;
                }
                else
                {
                    isIncluded = filter.IsObjectIncluded(objectKey) ? true : isIncluded;
                }
            }

            // isIncluded is still null only when there are no children, a case IsObjectIncluded
            // handles before calling this method.
            return isIncluded != null && (bool) isIncluded;
        }

        /// <summary>
        /// The rebuilt filter has the same combination type, and each of its children is the result
        /// of the matching child's GetAttributeFilter. AddFilter still drops duplicates among those
        /// results.
        /// </summary>
        public IAttributeFilter GetAttributeFilter(IProjectStorage storage)
        {
            var attributeMultiFilter = new AttributeMultiFilter(CombinationType);

            foreach (IAttributeFilter filter in Filters)
            {
                attributeMultiFilter.AddFilter(filter.GetAttributeFilter(storage));
            }

            return attributeMultiFilter;
        }

        public ISerializableFilter GetSerializableFilter()
        {
            var serializableInListFilter = new SerializableMultiFilter(this);
            return serializableInListFilter;
        }

        #region Equality members

        protected bool Equals(AttributeMultiFilter other)
        {
            return Equals(_filters, other._filters) && CombinationType == other.CombinationType;
        }

        public override bool Equals(object obj)
        {
            if (ReferenceEquals(null, obj))
            {
                return false;
            }

            if (ReferenceEquals(this, obj))
            {
                return true;
            }

            // Only objects of the exact same runtime type can be equal, so a subclass instance
            // never equals a base instance.
            if (obj.GetType() != GetType())
            {
                return false;
            }

            return Equals((AttributeMultiFilter) obj);
        }

        public override int GetHashCode()
        {
            // unchecked lets the multiplication wrap on overflow instead of throwing when the
            // build checks arithmetic.
            unchecked
            {
                return ((_filters != null ? _filters.GetHashCode() : 0)*397) ^ (int) CombinationType;
            }
        }

        #endregion
    }
}
