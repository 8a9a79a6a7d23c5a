/*
 * Keeps a bounded, usage-counted cache of catalog feature types and the features used under each,
 * along with each feature's category values and each type's additional info fields. AddPartUsage
 * is the only way in: it records the type first and then the feature under it, raising counts on
 * repeats. When a list is full, its least-used entry is evicted before the new one is added, and
 * evicting a type also drops the data of all its features. UpdatePartType adds a type to all four
 * type collections and removes it from all four.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace SELVEREN.Aspect.Features.Catalog
{
    public class CatalogFeatureUsageCache
    {
        private readonly Dictionary<CatalogFeature, IList<CatalogAttributeValue>> _partCategoryValues =
            new Dictionary<CatalogFeature, IList<CatalogAttributeValue>>();

        private readonly Dictionary<CatalogFeatureType, IList<InFieldAttribute>> _partTypeAdditionalInfoFields =
            new Dictionary<CatalogFeatureType, IList<InFieldAttribute>>();

        private readonly Dictionary<CatalogFeatureType, List<CatalogFeature>> _partTypeParts = new Dictionary<CatalogFeatureType, List<CatalogFeature>>();

        private readonly Dictionary<CatalogFeatureType, int> _partTypeUsageCounts = new Dictionary<CatalogFeatureType, int>();

        private readonly List<CatalogFeatureType> _partTypes = new List<CatalogFeatureType>();

        private readonly Dictionary<CatalogFeature, int> _partUsageCounts = new Dictionary<CatalogFeature, int>();

        /// <summary>
        /// Any value of 1 or more is accepted for either limit.
        /// </summary>
        public CatalogFeatureUsageCache(int maxPartTypes, int maxPartsPerPartType)
        {
            if (maxPartTypes < 1)
            {
                throw new ArgumentException("The maximum number of part types must be more than 1.", "maxPartTypes");
            }
            if (maxPartsPerPartType < 1)
            {
                throw new ArgumentException("The maximum number of parts per part type must be more than 1.", "maxPartsPerPartType");
            }

            MaxPartTypes = maxPartTypes;
            MaxPartsPerPartType = maxPartsPerPartType;
        }

        public int MaxPartTypes { get; private set; }

        public int MaxPartsPerPartType { get; private set; }

        /// <summary>
        /// The wrapper is a view over the live list, so it shows later adds and evictions rather
        /// than a snapshot.
        /// </summary>
        public ReadOnlyCollection<CatalogFeatureType> FeatureTypes
        {
            get { return new ReadOnlyCollection<CatalogFeatureType>(_partTypes); }
        }

        /// <summary>
        /// Category values and additional info fields are stored only when the type or feature is
        /// first seen; repeat calls only raise counts. UpdatePartType must run first, because
        /// UpdatePart looks up the type's feature list, which UpdatePartType creates.
        /// </summary>
        public void AddPartUsage(CatalogFeatureType featureType, CatalogFeature featureKey, IList<CatalogAttributeValue> categoryValues,
                                 IList<InFieldAttribute> additionalInfoFields)
        {
            if (featureType == null)
            {
                throw new ArgumentNullException("featureType");
            }

            if (featureKey == null)
            {
                throw new ArgumentNullException("featureKey");
            }

            UpdatePartType(featureType, additionalInfoFields);
            UpdatePart(featureType, featureKey, categoryValues);
        }

        /// <summary>
        /// Scans every type's list for the feature and returns that type's stored fields, which are
        /// null if null was passed when the type was added.
        /// </summary>
        public IList<InFieldAttribute> GetAdditionalInfoFields(CatalogFeature part)
        {
            foreach (var pair in _partTypeParts)
            {
                var key = pair.Key;
                var parts = pair.Value;

                if (parts.Find(p => p == part) != null)
                {
                    return _partTypeAdditionalInfoFields[key];
                }
            }

            return new List<InFieldAttribute>();
        }

        public IList<CatalogAttributeValue> GetCategoryValues(CatalogFeature part)
        {
            return !_partCategoryValues.ContainsKey(part) 
                       ? new List<CatalogAttributeValue>() 
                       : _partCategoryValues[part];
        }

        /// <summary>
        /// A known type returns the cache's own list, so the caller sees later changes; an unknown
        /// type gets a fresh empty list.
        /// </summary>
        public IList<CatalogFeature> GetParts(CatalogFeatureType featureType)
        {
            return !_partTypeParts.ContainsKey(featureType) 
                       ? new List<CatalogFeature>() 
                       : _partTypeParts[featureType];
        }

        /// <summary>
        /// Picks the least-used feature; the strict comparison sends ties to the earliest in the
        /// list, so counts 3, 1, 1 pick the second.
        /// </summary>
        private CatalogFeature GetVictimPart(List<CatalogFeature> parts)
        {
            if (parts == null || parts.Count == 0)
            {
                return null;
            }

            var minimumUses = _partUsageCounts[parts[0]];
            var victim = parts[0];

            for (var i = 1; i < parts.Count; i++)
            {
                if (_partUsageCounts[parts[i]] < minimumUses)
                {
                    victim = parts[i];
                    minimumUses = _partUsageCounts[victim];
                }
            }

            return victim;
        }

        private CatalogFeatureType GetVictimPartType()
        {
            if (_partTypes == null || _partTypes.Count == 0)
            {
                return null;
            }

            var victim = _partTypes[0];
            var minimumUses = _partTypeUsageCounts[victim];

            for (var i = 1; i < _partTypes.Count; i++)
            {
                if (_partTypeUsageCounts[_partTypes[i]] < minimumUses)
                {
                    victim = _partTypes[i];
                    minimumUses = _partTypeUsageCounts[victim];
                }
            }

            return victim;
        }

        /// <summary>
        /// Clears counts and category values for the type's features; the caller then removes the
        /// type's own entries.
        /// </summary>
        private void RemovePartsByPartType(CatalogFeatureType featureType)
        {
            var parts = _partTypeParts[featureType];
            foreach (var part in parts)
            {
                _partUsageCounts.Remove(part);
                _partCategoryValues.Remove(part);
            }
        }

        private void UpdatePart(CatalogFeatureType ownedFeatureType, CatalogFeature part, IList<CatalogAttributeValue> categoryValues)
        {
            var parts = _partTypeParts[ownedFeatureType];
            var hasPart = parts.Find(p => part == p) != null;
            if (hasPart)
            {
                _partUsageCounts[part] += 1;
                return;
            }

            // Eviction happens only when the list is exactly at the limit, making room for the one
            // feature about to be added.
            if (parts.Count == MaxPartsPerPartType)
            {
                var victim = GetVictimPart(parts);
                if (victim != null)
                {
                    parts.Remove(victim);
                    _partUsageCounts.Remove(victim);
                    _partCategoryValues.Remove(victim);
                }
            }

            parts.Add(part);
            if (categoryValues == null)
            {
                categoryValues = new List<CatalogAttributeValue>();
            }

            // Dictionary.Add throws if the feature is already cached under another type, since
            // only this type's list was checked above.
            _partCategoryValues.Add(part, categoryValues);
            _partUsageCounts.Add(part, 1);
        }

        private void UpdatePartType(CatalogFeatureType featureType, IList<InFieldAttribute> additionalInfoFields)
        {
            var hasPartType = _partTypes.Find(pt => pt == featureType) != null;
            if (hasPartType)
            {
                _partTypeUsageCounts[featureType] += 1;
                return;
            }

            // Uses the same least-used rule as for features; the victim's features are cleared
            // before its list entry is removed, because RemovePartsByPartType reads that list.
            if (_partTypes.Count == MaxPartTypes)
            {
                var victim = GetVictimPartType();
                RemovePartsByPartType(victim);
                _partTypeParts.Remove(victim);
                _partTypeUsageCounts.Remove(victim);
                _partTypes.Remove(victim);
                _partTypeAdditionalInfoFields.Remove(victim);
            }

            _partTypes.Add(featureType);
            _partTypeUsageCounts.Add(featureType, 1);
            _partTypeParts.Add(featureType, new List<CatalogFeature>());
            _partTypeAdditionalInfoFields.Add(featureType, additionalInfoFields);
        }
    }
}
