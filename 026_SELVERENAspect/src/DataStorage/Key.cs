/*
 * Identifies a stored record by an integer Id paired with a client GUID. A static client id shared
 * by the whole process is generated when the type is first used and can be replaced on demand
 * through GenerateNewClientId. Equality, hashing and the == and != operators all use both parts,
 * so two keys with the same Id but different ClientId values are distinct. Key.Empty and the
 * parameterless constructor both give Id 0 with Guid.Empty.
 */
using System;
using System.Diagnostics.CodeAnalysis;

namespace SELVEREN.Aspect.DataStorage
{
    [Serializable]
    public class Key
    {
        /// <summary>
        /// Shared by every Key in the process; the static constructor sets it before any member of
        /// the type runs.
        /// </summary>
        private static Guid _currentClientId;
        static Key()
        {
            GenerateNewClientId();
        }

        public static void GenerateNewClientId()
        {
            _currentClientId = Guid.NewGuid();
        }

        public static Guid CurrentClientId
        {
            get
            {
                // Replaces Guid.Empty with a fresh GUID on first read, so this property never
                // hands out the empty id.
                if (_currentClientId == Guid.Empty)
                {
                    _currentClientId = Guid.NewGuid();
                }
                return _currentClientId;
            }
        }

        public static Key Empty
        {
            // Builds a new instance on every read, so changing the returned key never alters later
            // Empty values; compare it with == rather than by reference.
            get {return new Key(0, Guid.Empty); }
        }

        public Key()
        {

        }

        public Key(int id, Guid clientId)
        {
            Id = id;
            ClientId = clientId;
        }

        #region Properties

        public int Id { get; set; }

        [SuppressMessage("Microsoft.Design", "CA1720:IdentifiersShouldNotContainTypeNames", MessageId = "field", Justification = "Determined that this a valid use of 'Field'."), SuppressMessage("Microsoft.Naming", "CA1720:IdentifierContainsTypeName", MessageId = "field", Justification = "Determined that this a valid use of 'Field'.")]
        public Guid ClientId { get; set; }

        #endregion

        #region Public Methods

        ///<summary>
        ///Indicates whether the current object is equal to another object of the same type.
        ///</summary>
        ///<param name="other">An object to compare with this object.</param>
        ///<returns>
        ///true if the current object is equal to the <paramref name="other"/> parameter; otherwise, false.
        ///</returns>
        [SuppressMessage("Microsoft.Performance", "CA1806:DoNotIgnoreMethodResults", MessageId = "System.Object.ReferenceEquals(System.Object,System.Object)"), SuppressMessage("Microsoft.Performance", "CA1062:Validate arguments of public methods", MessageId = "0")]
        public bool Equals(Key other)
        {
            if (ReferenceEquals(null, other))
                return false;
            if (ReferenceEquals(this, other))
                return true;
            // Both parts must match: (5, A) and (5, B) are unequal.
            if (other.Id == Id)
                return other.ClientId.Equals(ClientId);
            return false;
        }

        [SuppressMessage("Microsoft.Performance", "CA1806:DoNotIgnoreMethodResults", MessageId = "System.Object.ReferenceEquals(System.Object,System.Object)"), SuppressMessage("Microsoft.Performance", "CA1062:Validate arguments of public methods", MessageId = "1")]
        public override bool Equals(object obj)
        {
            if (ReferenceEquals(null, obj))
                return false;
            if (ReferenceEquals(this, obj))
                return true;
            // The exact type check means an instance of a derived type never equals a Key through
            // this overload.
            if (obj.GetType() != typeof (Key))
                return false;
            return Equals((Key) obj);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                // Example: Id 2 gives 794 XOR the GUID hash; unchecked lets a large Id wrap
                // instead of throwing.
                return (Id*397) ^ ClientId.GetHashCode();
            }
        }

        public static bool operator ==(Key left, Key right)
        {
            // The static object.Equals treats two nulls as equal and one null as unequal, and
            // otherwise calls the overridden Equals.
            return Equals(left, right);
        }

        public static bool operator !=(Key left, Key right)
        {
            return !Equals(left, right);
        }

        #endregion
    }
}
