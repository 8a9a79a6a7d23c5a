using System;
using ESRI.ArcGIS.Mobile.Geometries;

namespace SELVEREN.Aspect.Features.Catalog
{
    /// <summary>
    /// A Catalog part representation in Aspect.
    /// </summary>
    public class CatalogFeatureType : FeatureType, IComparable
    {
        #region Constructors and Destructors

        /// <summary>
        /// Initializes a new instance of the <see cref="CatalogFeatureType"/> class.
        /// </summary>
        /// <param name="name">The name of this Catalog part type.</param>
        /// <param name="geometryType">Type of the geometry.</param>
        /// <param name="catalogId">The Catalog Id.</param>
        public CatalogFeatureType(string name, GeometryType geometryType, Guid catalogId)
            : base(name, geometryType)
        {
            CatalogId = catalogId;
        }

        #endregion Constructors and Destructors

        #region Public Properties

        /// <summary>
        /// Gets or sets the browser category1.
        /// </summary>
        /// <value>
        /// The name of the browser category1.
        /// </value>
        public string BrowserCategory1 { get; set; }

        /// <summary>
        /// Gets or sets the browser category2.
        /// </summary>
        /// <value>
        /// The name of the browser category2.
        /// </value>
        public string BrowserCategory2 { get; set; }

        /// <summary>
        /// Gets or sets the name of browser category3.
        /// </summary>
        /// <value>
        /// The name of the browser category3.
        /// </value>
        public string BrowserCategory3 { get; set; }

        /// <summary>
        /// Gets or sets the Catalog ID.
        /// </summary>
        /// <value>
        /// The Catalog ID.
        /// </value>
        public Guid CatalogId { get; set; }

        /// <summary>
        /// Gets or sets the index of the icon within the CatalogIcon symbols.
        /// </summary>
        /// <value>
        /// Index of the icon.
        /// </value>
        public int IconIndex { get; set; }

        #endregion Public Properties

        /// <summary>
        /// Both operators go through the static Equals, which is null-safe and ends in the virtual
        /// Equals override.
        /// </summary>
        public static bool operator ==(CatalogFeatureType left, CatalogFeatureType right)
        {
            return Equals(left, right);
        }

        public static bool operator !=(CatalogFeatureType left, CatalogFeatureType right)
        {
            return !Equals(left, right);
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

            // Both the base FeatureType fields and the catalog fields must match. An obj of
            // another type turns into null through "as", which makes the result false.
            return base.Equals(obj as FeatureType) && Equals(obj as CatalogFeatureType);
        }

        /// <summary>
        /// Hashes the same fields that Equals compares. IconIndex is left out of both.
        /// </summary>
        public override int GetHashCode()
        {
            unchecked
            {
                var hashCode = base.GetHashCode();
                hashCode = (hashCode * 397) ^ (BrowserCategory1 != null ? BrowserCategory1.GetHashCode() : 0);
                hashCode = (hashCode * 397) ^ (BrowserCategory2 != null ? BrowserCategory2.GetHashCode() : 0);
                hashCode = (hashCode * 397) ^ (BrowserCategory3 != null ? BrowserCategory3.GetHashCode() : 0);
                hashCode = (hashCode * 397) ^ CatalogId.GetHashCode();
                return hashCode;
            }
        }

        #region IComparable

        public int CompareTo(object obj)
        {
            // An obj of another type is compared through its ToString text. A null obj reaches
            // obj.ToString() and throws.
            if (!(obj is CatalogFeatureType))
            {
                return ToString().CompareTo(obj.ToString());
            }

            var fType = (CatalogFeatureType)obj;

            // Ordering looks at Name only. Two types with the same name from different catalogs
            // sort as equal even though Equals says they differ.
            return Name.CompareTo(fType.Name);
        }

        #endregion IComparable

        #region IEquatable<CatalogFeatureType> Members

        public bool Equals(CatalogFeatureType other)
        {
            if (ReferenceEquals(null, other))
            {
                return false;
            }

            if (ReferenceEquals(this, other))
            {
                return true;
            }
            // The static Equals on the strings gives ordinal comparison and treats two nulls as
            // equal.
            return base.Equals(other) && Equals(other.BrowserCategory1, BrowserCategory1) && Equals(other.BrowserCategory2, BrowserCategory2) && Equals(other.BrowserCategory3, BrowserCategory3) && other.CatalogId.Equals(CatalogId);
        }

        #endregion IEquatable<CatalogFeatureType> Members

        /// <summary>
        /// Acts as an upsert keyed by Name only. An existing part type with the same name is
        /// modified.
        /// </summary>
        public void Save(ICatalogStorage storage)
        {
            if (!storage.DoesPartTypeExist(Name))
            {
                storage.Add(this);
            }
            else
            {
                storage.Modify(this);
            }
        }
    }
}
