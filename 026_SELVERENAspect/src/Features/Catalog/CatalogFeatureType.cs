/*
 * Feature type that belongs to a catalog. It adds three browser categories, an icon index and the
 * catalog id, with equality, hashing, ordering by name and an add-or-modify save.
 */
namespace SELVEREN.Aspect.Features.Catalog {
    using System;
    using ESRI.ArcGIS.Mobile.Geometries;

    public class CatalogFeatureType : FeatureType, IComparable {
        public CatalogFeatureType(string name, GeometryType geometryType, Guid catalogId)
            : base(name, geometryType) {
            CatalogId = catalogId;
        }

        public string BrowserCategory1 { get; set; }

        public string BrowserCategory2 { get; set; }

        public string BrowserCategory3 { get; set; }

        public Guid CatalogId { get; set; }

        public int IconIndex { get; set; }

        public static bool operator ==(CatalogFeatureType left, CatalogFeatureType right) {
            return Equals(left, right);
        }

        public static bool operator !=(CatalogFeatureType left, CatalogFeatureType right) {
            return !Equals(left, right);
        }

        public override bool Equals(object obj) {
            if(ReferenceEquals(null, obj)) {
                return false;
            }
            if(ReferenceEquals(this, obj)) {
                return true;
            }
            // Combines the base check with the catalog fields. IconIndex takes no part, so two
            // types that differ only in icon are equal.
            return base.Equals(obj as CatalogFeatureType) && Equals(obj as CatalogFeatureType);
        }

        /// <summary>
        /// Folds the same fields that Equals compares into the hash with the factor 397, using 0
        /// for a null category, so equal objects hash alike.
        /// </summary>
        public override int GetHashCode() {
            int result = base.GetHashCode();
            result = (result * 397) ^ (BrowserCategory1 != null ? BrowserCategory1.GetHashCode() : 0);
            result = (result * 397) ^ (BrowserCategory2 != null ? BrowserCategory2.GetHashCode() : 0);
            result = (result * 397) ^ (BrowserCategory3 != null ? BrowserCategory3.GetHashCode() : 0);
            result = (result * 397) ^ (CatalogId.GetHashCode());
            return result;
        }

        /// <summary>
        /// Orders by Name alone, so two types with the same name from different catalogs compare as
        /// 0 while Equals reports them as different. Other objects are compared by their ToString
        /// text.
        /// </summary>
        public int CompareTo(object obj) {
            if (!(obj is CatalogFeatureType)) {
                return ToString().CompareTo(obj.ToString());
            }

            CatalogFeatureType featureType = (CatalogFeatureType)obj;
            return Name.CompareTo(featureType.Name);
        }

        public bool Equals(CatalogFeatureType other) {
            if(ReferenceEquals(null, other)) {
                return false;
            }
            if(ReferenceEquals(this, other)) {
                return true;
            }
            return base.Equals(other) && Equals(other.BrowserCategory1, BrowserCategory1) && Equals(other.BrowserCategory2, BrowserCategory2) && Equals(other.BrowserCategory3, BrowserCategory3) && other.CatalogId.Equals(CatalogId);
        }

        /// <summary>
        /// Existence is looked up by Name only, so a type whose name already exists modifies that
        /// entry instead of adding a second one.
        /// </summary>
        public void Save(ICatalogStorage storage) {
            if(!storage.DoesPartTypeExist(Name)) {
                storage.Add(this);
            } else {
                storage.Modify(this);
            }
        }
    }
}
