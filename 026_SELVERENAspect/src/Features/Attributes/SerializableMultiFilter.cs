/*
 * Carries an AttributeMultiFilter in a form XmlSerializer can write and read, and rebuilds a live
 * filter from it. The converting constructor copies the combination type and stores each child's
 * serializable form in Filters. Filters is typed as object, so the XmlInclude list decides which
 * concrete subtypes can appear in it. GetAttributeMultiFilter reverses this against a project
 * storage, resolving each stored child and adding those that resolve.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Xml.Serialization;
using SELVEREN.Aspect.Projects;

namespace SELVEREN.Aspect.Features.Attributes
{
    [Serializable]
    [XmlInclude(typeof(SerializableEqualityFilter))]
    [XmlInclude(typeof(SerializableStringFilter))]
    public class SerializableMultiFilter : ISerializableFilter
    {
        #region Constructors
        public SerializableMultiFilter()
        { }

        /// <summary>
        /// Filters is allocated only here; after the parameterless constructor it stays null until
        /// assigned, and GetAttributeMultiFilter needs it set.
        /// </summary>
        public SerializableMultiFilter(AttributeMultiFilter attributeMultiFilter)
        {
            if (attributeMultiFilter == null)
            {
                throw new ArgumentNullException("attributeMultiFilter");
            }
            CombinationType = attributeMultiFilter.CombinationType;

            Filters = new List<object>();
            foreach (var attributeFilter in attributeMultiFilter.Filters)
            {
                Filters.Add(attributeFilter.GetSerializableFilter());
            }

        }
        #endregion

        #region Properties
        [SuppressMessage("Microsoft.Naming", "CA1721:PropertyNamesShouldNotMatchGetMethods", Justification = "Through the awesome use of XmlIncludes, the base SerializableFilter's Get methods do not need to be overridden in sub classes")]
        public List<Object> Filters { get; set; }

        #endregion

        #region Methods
        protected bool Equals(SerializableMultiFilter other)
        {
            // The static object.Equals on the two lists compares references, so equality here
            // means the same list instance (or both null) plus the same combination type; separate
            // lists holding equal items do not count as equal.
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
                // Multiplies by 397 and XORs in the enum value; unchecked lets the product wrap
                // instead of throwing on overflow.
                return ((Filters != null ? Filters.GetHashCode() : 0) * 397) ^ (int)CombinationType;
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

            foreach (var filter in Filters)
            {
                // Entries that are not ISerializableFilter, and children whose storage lookup
                // returns null, are dropped silently, so the rebuilt filter can hold fewer
                // children than Filters.
                var serializableFilter = filter as ISerializableFilter;
                if(serializableFilter != null)
                {
                    var attributeFilter = serializableFilter.GetAttributeFilter(storage);
                    if (attributeFilter != null)
                    {
                        attributeMultiFilter.AddFilter(attributeFilter);
                    }
                }
            }
            return attributeMultiFilter;
        }
        #endregion
    }
}
