/*
 * Value key for a layer that pairs a layer name with a catalog id, and two keys are equal only
 * when both parts match. Empty pairs an empty name with Guid.Empty.
 */
using System;

namespace SELVEREN.Aspect.Projects
{
    public struct LayerKey
    {
        public static readonly LayerKey Empty = new LayerKey(string.Empty, Guid.Empty);

        public LayerKey(string layerName, Guid catalogId)
            : this()
        {
            LayerName = layerName;
            CatalogId = catalogId;
        }

        public Guid CatalogId { get; private set; }

        public string LayerName { get; private set; }

        public static bool operator ==(LayerKey left, LayerKey right)
        {
            return left.Equals(right);
        }

        public static bool operator !=(LayerKey left, LayerKey right)
        {
            return !left.Equals(right);
        }

        public override bool Equals(object obj)
        {
            if (ReferenceEquals(null, obj)) return false;
            // Only a boxed LayerKey can be equal; any other type gives false.
            return obj is LayerKey && Equals((LayerKey) obj);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                // A null LayerName hashes as 0, which is what default(LayerKey) has. That key is
                // not equal to Empty, because string.Equals treats null and "" as different.
                return (CatalogId.GetHashCode()*397) ^ (LayerName != null ? LayerName.GetHashCode() : 0);
            }
        }

        public bool Equals(LayerKey other)
        {
            // Names are compared ordinally and case-sensitively, so "Roads" and "roads" give
            // different keys.
            return CatalogId.Equals(other.CatalogId) && string.Equals(LayerName, other.LayerName);
        }
    }
}
