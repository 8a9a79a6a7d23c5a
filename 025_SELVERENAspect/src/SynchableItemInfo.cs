/*
 * Base for item descriptors identified by Id and Name, giving value equality over those two
 * properties and a helper that normalizes the base-class XML namespace in serialized text.
 * Subclasses such as ProjectInfo add fields, which equality and hashing ignore.
 */
using System;
using System.Text.RegularExpressions;
using System.Xml.Serialization;

namespace SELVEREN.Aspect
{
    [Serializable]
    [XmlRoot(ElementName = "SynchableItemInfo", Namespace = "http://www.fieldsoft.example/schema/aspect/synchableiteminfo", IsNullable = false)]
    public abstract class SynchableItemInfo
    {
        /// <summary>
        /// Parameterless construction leaves Id as Guid.Empty until a caller or deserializer sets
        /// it.
        /// </summary>
        protected SynchableItemInfo()
        {
            this.Id = Guid.Empty;
        }

        protected SynchableItemInfo(Guid id)
        {
            this.Id = id;
        }

        public DateTime CreationDate { get; set; }

        public Guid Id { get; set; }

        /// <summary>
        /// Never written to or read from XML, so a freshly deserialized instance has it false.
        /// </summary>
        [XmlIgnore]
        public bool JustUpgraded { get; set; }

        public DateTime LastEditedDate { get; set; }

        public string Name { get; set; }

        protected bool Equals(SynchableItemInfo other)
        {
            return Id.Equals(other.Id) && string.Equals(Name, other.Name);
        }

        /// <summary>
        /// Equal only when the runtime types match exactly and Id and Name are equal, with Name
        /// compared ordinally and case-sensitively; null never equals, and an instance always
        /// equals itself.
        /// </summary>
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

            return Equals((SynchableItemInfo)obj);
        }

        public override int GetHashCode()
        {
            // Overflow of the multiply wraps instead of throwing; Id and Name are settable, so
            // changing them after adding the object to a hash-based collection changes its hash.
            unchecked
            {
                return (Id.GetHashCode() * 397) ^ (Name != null ? Name.GetHashCode() : 0);
            }
        }

        public static bool operator ==(SynchableItemInfo left, SynchableItemInfo right)
        {
            // The static object.Equals handles null on either side before calling the override, so
            // two nulls compare equal.
            return Equals(left, right);
        }

        public static bool operator !=(SynchableItemInfo left, SynchableItemInfo right)
        {
            return !Equals(left, right);
        }

        /// <summary>
        /// Same case-insensitive, greedy pattern as in ProjectInfo, aimed at the base-class
        /// namespace.
        /// </summary>
        private static string _rootNsRegex = "xmlns=\".*synchableiteminfo\"";

        public static string GetSanitizedContents(string contents)
        {
            return Regex.Replace(contents, _rootNsRegex, "xmlns=\"http://www.fieldsoft.example/schema/aspect/synchableiteminfo\"", RegexOptions.IgnoreCase | RegexOptions.Compiled);
        }
    }
}
