/*
 * A major/minor version number that can be XML-serialized as attributes, compared, and used as a
 * dictionary key. Equality and hashing use both numbers. Ordering compares Major first and then
 * Minor. The operators route through Equals and CompareTo.
 */
using System;
using System.Xml.Serialization;

namespace SELVEREN.Common.Data.Schema
{
    [Serializable, XmlRoot("SchemaVersion", Namespace = "http://schemas.example/sahara/schemaversion", IsNullable = false)]
    public class SchemaVersion : IComparable
    {
        public static SchemaVersion Empty = new SchemaVersion(0, 0);

        #region Public Properties

        [XmlAttribute]
        public int Major { get; set; }

        [XmlAttribute]
        public int Minor { get; set; }

        #endregion

        #region Constructors

        /// <summary>
        /// XmlSerializer needs this parameterless constructor; it leaves both numbers at 0.
        /// </summary>
        public SchemaVersion()
        {
        }

        public SchemaVersion(int major, int minor)
        {
            Major = major;
            Minor = minor;
        }

        #endregion

        /// <summary>
        /// Negative counts become 1 and counts above 2 become 2; any count other than 1, including
        /// 0, gives both parts. For 3.7, ToString(1) and ToString(-4) give "3", while ToString(0),
        /// ToString(2) and ToString(5) give "3_7".
        /// </summary>
        public string ToString(int count)
        {
            if (count < 0)
            {
                count = 1;
            }
            else if (count > 2)
            {
                count = 2;
            }
            if (count == 1)
            {
                return Major.ToString();
            }
            return Major + "_" + Minor;
        }

        public bool Equals(SchemaVersion other)
        {
            if (ReferenceEquals(null, other))
            {
                return false;
            }
            if (ReferenceEquals(this, other))
            {
                return true;
            }
            return other.Major == Major && other.Minor == Minor;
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
            // This is an exact type check, so an instance of a derived type never equals a
            // SchemaVersion.
            if (obj.GetType() != typeof (SchemaVersion))
            {
                return false;
            }
            return Equals((SchemaVersion) obj);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                // Multiplication binds before XOR: for 1.2 the hash is 397 ^ 2 = 399.
                return Major * 397 ^ Minor;
            }
        }

        public int CompareTo(object obj)
        {
            if (obj == null)
            {
                // Any version sorts after null. For example, 2.0 compared with 1.9 returns a
                // positive value because Major decides before Minor is looked at.
                return 1;
            }
            var other = obj as SchemaVersion;
            if (other == null)
            {
                throw new ArgumentException("The specified object is not a SchemaVersion");
            }
            int comparison;
            comparison = Major.CompareTo(other.Major);
            if (comparison != 0)
            {
                return comparison;
            }
            return Minor.CompareTo(other.Minor);
        }

        public static bool operator ==(SchemaVersion left, SchemaVersion right)
        {
            // Calls the static object.Equals, which returns true for two nulls and false for
            // exactly one null before the override is reached.
            return Equals(left, right);
        }

        public static bool operator !=(SchemaVersion left, SchemaVersion right)
        {
            return !Equals(left, right);
        }

        public static bool operator <(SchemaVersion left, SchemaVersion right)
        {
            // Calls CompareTo on the left operand, so a null left operand throws
            // NullReferenceException. This also applies to <= and >=, which try < or > first.
            return left.CompareTo(right) < 0;
        }

        public static bool operator >(SchemaVersion left, SchemaVersion right)
        {
            return left.CompareTo(right) > 0;
        }

        public static bool operator <=(SchemaVersion left, SchemaVersion right)
        {
            return left < right || left == right;
        }

        public static bool operator >=(SchemaVersion left, SchemaVersion right)
        {
            return left > right || left == right;
        }
    }
}
