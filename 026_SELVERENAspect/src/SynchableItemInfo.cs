/*
 * Base for items that are synced, giving each an id, a name and creation and edit dates, with
 * value equality on id and name only. The dates and JustUpgraded play no part in Equals or
 * GetHashCode, and JustUpgraded is never written to XML. GetSanitizedContents rewrites any
 * namespace declaration ending in synchableiteminfo to the current URI.
 */
using System.Text.RegularExpressions;

namespace SELVEREN.Aspect
{
    using System;
    using System.Xml.Serialization;

    [Serializable]
    [XmlRoot(ElementName = "SynchableItemInfo", Namespace = "http://www.fieldschema.example/schema/aspect/synchableiteminfo", IsNullable = false)]
    public abstract class SynchableItemInfo
    {
        #region Constructors
        protected SynchableItemInfo()
        {
            // Guid.Empty marks an item created without an id.
            Id = Guid.Empty;
        }

        protected SynchableItemInfo(Guid id)
        {
            Id = id;
        }
        #endregion

        #region Properties
        public DateTime CreationDate { get; set; }

        public Guid Id { get; set; }

        [XmlIgnore]
        public bool JustUpgraded { get; set; }

        public DateTime LastEditedDate { get; set; }

        public string Name { get; set; }
        #endregion

        #region Methods
        protected bool Equals(SynchableItemInfo other)
        {
            return Id.Equals(other.Id) && String.Equals(Name, other.Name);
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
            // Requires an exact type match, so a subclass instance never equals an instance of a
            // different subclass with the same id and name.
            if (obj.GetType() != GetType())
            {
                return false;
            }
            return Equals((SynchableItemInfo)obj);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                // The hash uses the mutable Id and Name, so changing either while the item sits in
                // a hash-based collection makes it unfindable there.
                return (Id.GetHashCode() * 397) ^ (Name != null ? Name.GetHashCode() : 0);
            }
        }

        public static bool operator ==(SynchableItemInfo left, SynchableItemInfo right)
        {
            // object.Equals returns true for two nulls and false for exactly one, then calls the
            // virtual Equals, so both operators are null-safe.
            return Equals(left, right);
        }

        public static bool operator !=(SynchableItemInfo left, SynchableItemInfo right)
        {
            return !Equals(left, right);
        }

        public static string GetSanitizedContents(string contents)
        {
            return Regex.Replace(contents, _rootNsRegex, "xmlns=\"http://www.fieldschema.example/schema/aspect/synchableiteminfo\"", RegexOptions.Compiled | RegexOptions.IgnoreCase);
        }

        #endregion

        private static string _rootNsRegex = "xmlns=\".*synchableiteminfo\"";
    }
}
