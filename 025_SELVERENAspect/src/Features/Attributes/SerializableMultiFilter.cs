/*
 * Holds a combined attribute filter in a form XmlSerializer can write: the combination type plus a
 * list of child filters already converted to their serializable forms. The converting constructor
 * turns each child of an AttributeMultiFilter into its serializable filter.
 * GetAttributeMultiFilter rebuilds a working AttributeMultiFilter for a given project storage by
 * converting each child back.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using SELVEREN.Aspect.Projects;

namespace SELVEREN.Aspect.Features.Attributes
{
    /// <summary>
    /// Filters is typed List&lt;object&gt;, so these declarations let XmlSerializer recognise the
    /// concrete child filter types it may contain.
    /// </summary>
    [XmlInclude(typeof(SerializableEqualityFilter))]
    [XmlInclude(typeof(SerializableStringFilter))]
    [Serializable]
    public class SerializableMultiFilter: ISerializableFilter
    {
        protected bool Equals(SerializableMultiFilter other)
        {
            // The static object.Equals compares the lists by reference, since List<T> does not
            // override Equals. Two instances are therefore equal only when they share the same
            // Filters list, or both have none, and have the same combination type.
            return Equals(Filters, other.Filters) && CombinationType == other.CombinationType;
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
            if (obj.GetType() != GetType())
            {
                return false;
            }
            return Equals((SerializableMultiFilter)obj);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                // Uses the list's reference-based hash, which matches Equals; multiplying by 397
                // spreads the list hash before it is combined with the enum value.
                return ((Filters != null ? Filters.GetHashCode() : 0) * 397) ^ (int)CombinationType;
            }
        }

        public List<object> Filters { get; set; }

        /// <summary>
        /// Needed by XmlSerializer; Filters stays null until deserialization fills it.
        /// </summary>
        public SerializableMultiFilter()
        {
        }

        public SerializableMultiFilter(AttributeMultiFilter attributeMultiFilter)
        {
            if (attributeMultiFilter == null)
            {
                throw new ArgumentNullException("attributeMultiFilter");
            }

            CombinationType = attributeMultiFilter.CombinationType;

            Filters = new List<object>();
            foreach (IAttributeFilter filter in attributeMultiFilter.Filters)
            {
                // Each child adds its own serializable form, and the list keeps the original
                // order.
                Filters.Add(filter.GetSerializableFilter());
            }
        }

        public IAttributeFilter GetAttributeFilter(IProjectStorage storage)
        {
            return GetAttributeMultiFilter(storage);
        }

        public ISerializableFilter GetSerializableFilter()
        {
            return this;
        }

        public FilterCombinationType CombinationType { get; set; }

        public AttributeMultiFilter GetAttributeMultiFilter(IProjectStorage storage)
        {
            var attributeMultiFilter = new AttributeMultiFilter(CombinationType);

            // Filters must be set here, because a null list throws. Entries that are not
            // ISerializableFilter, and children that yield no attribute filter for this storage,
            // are skipped; the rest of the filter is still built.
            foreach (object filter in Filters)
            {
                var serializableFilter = filter as ISerializableFilter;
                if (serializableFilter != null)
                {
                    IAttributeFilter attributeFilter = serializableFilter.GetAttributeFilter(storage);
                    if (attributeFilter != null)
                    {
                        attributeMultiFilter.AddFilter(attributeFilter);
                    }
                }
            }

            return attributeMultiFilter;
        }
    }
}
