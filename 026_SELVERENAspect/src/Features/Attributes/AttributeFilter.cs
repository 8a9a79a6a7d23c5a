/*
 * Base for filters on one named attribute: subclasses supply matching keys, inclusion tests and
 * the storage and serializable forms, while this class fixes the name and bases equality on it.
 */
using System;
using System.Collections.Generic;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Projects;

namespace SELVEREN.Aspect.Features.Attributes
{
    public abstract class AttributeFilter : IAttributeFilter
    {
        protected AttributeFilter(string attributeName)
        {
            // An empty name is rejected like null, both with ArgumentNullException, so
            // AttributeName is never null or empty afterwards.
            if (string.IsNullOrEmpty(attributeName))
            {
                throw new ArgumentNullException("attributeName");
            }

            AttributeName = attributeName;
        }

        public abstract IList<Key> GetMatchingObjectKeys(LayerKey layerKey);

        public abstract bool IsObjectIncluded(Key objectKey);

        public abstract IAttributeFilter GetAttributeFilter(IProjectStorage storage);

        public abstract ISerializableFilter GetSerializableFilter();

        public string AttributeName { get; private set; }

        protected bool Equals(AttributeFilter other)
        {
            // string.Equals is ordinal and case sensitive, so names differing only in case give
            // unequal filters.
            return string.Equals(AttributeName, other.AttributeName);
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

            return Equals((AttributeFilter) obj);
        }

        public override int GetHashCode()
        {
            return (AttributeName != null ? AttributeName.GetHashCode() : 0);
        }

        public static bool operator ==(AttributeFilter left, AttributeFilter right)
        {
            // The static object.Equals treats two nulls as equal and one null as unequal, then
            // calls the virtual Equals, so subclass overrides take effect through these operators.
            return Equals(left, right);
        }

        public static bool operator !=(AttributeFilter left, AttributeFilter right)
        {
            return !Equals(left, right);
        }
    }
}
