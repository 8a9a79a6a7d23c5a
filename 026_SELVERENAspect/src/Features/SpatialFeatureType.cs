/*
 * A feature type tied to a catalog, with a layer key built from its name and catalog id, value
 * equality, and saving to project storage.
 */
using System;
using ESRI.ArcGIS.Mobile.Geometries;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Projects;

namespace SELVEREN.Aspect.Features
{
    public class SpatialFeatureType : FeatureType
    {
        public SpatialFeatureType(string name, GeometryType geometryType, Guid catalogId)
            : base(name, geometryType)
        {
            CatalogId = catalogId;
            // LayerKey is built once here and is not recomputed afterwards.
            LayerKey = new LayerKey(name, CatalogId);
        }

        public Guid CatalogId { get; private set; }

        public int IconIndex { get; set; }

        public bool IsBasemap { get; set; }

        public bool IsNew { get; set; }

        public LayerKey LayerKey { get; private set; }

        public int SpatialReferenceWkid { get; set; }

        public static bool operator ==(SpatialFeatureType left, SpatialFeatureType right)
        {
            return Equals(left, right);
        }

        public static bool operator !=(SpatialFeatureType left, SpatialFeatureType right)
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

            // The exact type check makes subclass instances unequal to this type even with
            // matching values.
            if (obj.GetType() != typeof (SpatialFeatureType))
            {
                return false;
            }

            return Equals((SpatialFeatureType) obj);
        }

        public override int GetHashCode()
        {
            // Uses only wkid and icon index, both also compared in Equals, so equal objects share
            // a hash; wkid 10 and icon 3 give 3970 XOR 3 = 3969.
            return SpatialReferenceWkid*397 ^ IconIndex;
        }

        public bool Equals(SpatialFeatureType other)
        {
            if (ReferenceEquals(null, other))
            {
                return false;
            }

            if (ReferenceEquals(this, other))
            {
                return true;
            }

            // The name is compared along with wkid, icon index and catalog.
            return other.SpatialReferenceWkid == SpatialReferenceWkid && other.IconIndex == IconIndex &&
                   other.CatalogId == CatalogId && Equals(other.Name, Name);
        }

        public void Save(SELVEREN.Aspect.Projects.IProjectStorage storage)
        {
            if (storage == null)
            {
                throw new ArgumentNullException("storage");
            }

            if (IsNew)
            {
                try
                {
                    // A record that already exists makes Add throw DuplicateRecordException, and
                    // the catch falls back to Modify so the save still lands.
                    storage.Add(this);
                }
                catch (global::SELVEREN.Common.Data.SqlCe.Exceptions.DuplicateRecordException)
                {
                    storage.Modify(this);
                }
                // IsNew is cleared only after Add or Modify succeeds; if Modify also throws, the
                // flag stays true and the next Save tries Add again.
                IsNew = false;
            }
            else
            {
                storage.Modify(this);
            }
        }
    }
}
