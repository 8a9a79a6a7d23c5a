/*
 * Abstract base for filters on one named attribute. It holds the name and defines value equality,
 * while subclasses decide which object keys match and how to convert to and from a serializable
 * form.
 */
using System.Collections.Generic;
using SELVEREN.Aspect.DataStorage;
using System.Xml.Serialization;
using SELVEREN.Aspect.Projects;

namespace SELVEREN.Aspect.Features.Attributes {
    public abstract class AttributeFilter : IAttributeFilter, ISerializableFilter {
        
        protected AttributeFilter(string attributeName) {
            // An empty name is rejected as well, although the exception thrown is
            // ArgumentNullException.
            if (string.IsNullOrEmpty(attributeName))
                throw new System.ArgumentNullException("attributeName");

            AttributeName = attributeName;
        }

        public string AttributeName { get; private set; }

        protected bool Equals(AttributeFilter other) {
            return string.Equals(AttributeName, other.AttributeName);
        }

        public override bool Equals(object obj) {
            if (System.Object.ReferenceEquals(null, obj)) return false;
            if (System.Object.ReferenceEquals(this, obj)) return true;
            // Instances of different runtime types never compare equal, even when their names
            // match.
            if (obj.GetType() != GetType()) return false;
            return Equals((AttributeFilter) obj);
        }

        public override int GetHashCode() {
            return (AttributeName != null ? AttributeName.GetHashCode() : 0);
        }

        /// <summary>
        /// Object.Equals treats two nulls as equal and otherwise calls the virtual Equals, so each
        /// subclass's own rules apply.
        /// </summary>
        public static bool operator ==(AttributeFilter left, AttributeFilter right) {
            return System.Object.Equals(left, right);
        }

        public static bool operator !=(AttributeFilter left, AttributeFilter right) {
            return !System.Object.Equals(left, right);
        }

        #region Abstract
        public abstract IList<Key> GetMatchingObjectKeys(LayerKey layerKey);

        public abstract bool IsObjectIncluded(Key objectKey);

        public abstract IAttributeFilter GetAttributeFilter(IProjectStorage storage);

        public abstract ISerializableFilter GetSerializableFilter();
        #endregion
    }
}
