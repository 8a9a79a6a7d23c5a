/*
 * Immutable value key for a layer that pairs its name with a catalog id, with equality on both.
 */
using System;

namespace SELVEREN.Aspect.Projects {
    public struct LayerKey {
        /// <summary>
        /// Empty uses an empty name, while default(LayerKey) has a null name, so the two are not
        /// equal.
        /// </summary>
        public static readonly LayerKey Empty = new LayerKey(String.Empty, Guid.Empty);

        public LayerKey(string layerName, Guid catalogId)
            : this() {
            LayerName = layerName;
            CatalogId = catalogId;
        }

        public Guid CatalogId {
            get; private set;
        }

        public String LayerName {
            get; private set;
        }

        public static bool operator ==(LayerKey left, LayerKey right) {
            return left.Equals(right);
        }

        public static bool operator !=(LayerKey left, LayerKey right) {
            return !left.Equals(right);
        }

        public override bool Equals(object obj) {
            if(ReferenceEquals(null, obj)) {
                return false;
            }
            return obj is LayerKey && Equals((LayerKey) obj);
        }

        public override int GetHashCode() {
            // A null name contributes 0 instead of throwing.
            return (CatalogId.GetHashCode() * 397) ^ (LayerName != null ? LayerName.GetHashCode() : 0);
        }

        public bool Equals(LayerKey other) {
            // String.Equals compares ordinally, so "Pipes" and "pipes" are different keys.
            return CatalogId.Equals(other.CatalogId) && String.Equals(LayerName, other.LayerName);
        }
    }
}
