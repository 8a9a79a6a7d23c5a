/*
 * Identifies a stored record by an integer Id paired with a client Guid, so keys with the same Id
 * but different ClientId are distinct. A process-wide client Guid is created when the type is
 * first used and can be replaced with GenerateNewClientId; CurrentClientId hands it out. Equality,
 * hashing and the == and != operators all compare Id and ClientId by value, not by reference.
 */
using System;

namespace SELVEREN.Aspect.DataStorage
{
    [Serializable]
    public class Key
    {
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
                if (_currentClientId == Guid.Empty)
                {
                    _currentClientId = Guid.NewGuid();
                }

                return _currentClientId;
            }
        }

        public static Key Empty
        {
            // Each read builds a new instance, so compare against Empty with == or Equals, never
            // by reference.
            get { return new Key(0, Guid.Empty); }
        }

        public Key()
        {
        }

        public Key(int id, Guid clientId)
        {
            Id = id;
            ClientId = clientId;
        }

        public int Id { get; set; }
        public Guid ClientId { get; set; }

        public bool Equals(Key other)
        {
            if (ReferenceEquals(null, other))
            {
                return false;
            }

            if (ReferenceEquals(this, other))
            {
                return true;
            }

            if (other.Id == Id)
            {
                return other.ClientId.Equals(ClientId);
            }

            return false;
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

            // An exact type match is required, so an instance of a subclass never equals a Key
            // even when Id and ClientId match.
            if (obj.GetType() != typeof (Key))
            {
                return false;
            }

            return Equals((Key) obj);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                // The multiply by 397 is allowed to wrap inside unchecked; for example Id 3 gives
                // 1191, which is then XORed with the Guid's hash.
                return (Id * 397) ^ ClientId.GetHashCode();
            }
        }

        public static bool operator ==(Key left, Key right)
        {
            // This is the static object.Equals: two nulls are equal, one null is unequal,
            // otherwise the Equals override above decides.
            return Equals(left, right);
        }

        public static bool operator !=(Key left, Key right)
        {
            return !Equals(left, right);
        }

    }
}
