using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace SELVEREN.Aspect.Features.Catalog
{
    /// <summary>
    /// Keeps track of parts.  Has a queue for managing the clearing of parts when too many exist.
    /// </summary>
    public class CatalogFeatureUsageCache
    {
        /// <summary>
        /// Each cached part maps to its category values; an entry is removed whenever the part is
        /// evicted, directly or with its type.
        /// </summary>
        private readonly Dictionary<CatalogFeature, IList<CatalogAttributeValue>> _partCategoryValues =
            new Dictionary<CatalogFeature, IList<CatalogAttributeValue>>();

        private readonly Dictionary<CatalogFeatureType, IList<InFieldAttribute>> _partTypeAdditionalInfoFields
            = new Dictionary<CatalogFeatureType, IList<InFieldAttribute>>();
        /// <summary>
        /// Every type in _partTypes has an entry here, added in UpdatePartType before UpdatePart
        /// reads it.
        /// </summary>
        private readonly Dictionary<CatalogFeatureType, List<CatalogFeature>> _partTypeParts =
            new Dictionary<CatalogFeatureType, List<CatalogFeature>>();
        private readonly Dictionary<CatalogFeatureType, int> _partTypeUsageCounts =
            new Dictionary<CatalogFeatureType, int>();
        /// <summary>
        /// Lists the cached types. Eviction compares usage counts, and on a tie the earliest entry
        /// in this list loses.
        /// </summary>
        private readonly List<CatalogFeatureType> _partTypes = new List<CatalogFeatureType>();
        private readonly Dictionary<CatalogFeature, int> _partUsageCounts = new Dictionary<CatalogFeature, int>();

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="maxPartTypes">The greatest number of part types allowed.</param>
        /// <param name="maxPartsPerPartType">The greatest number of parts per part type allowed.</param>
        public CatalogFeatureUsageCache(int maxPartTypes, int maxPartsPerPartType)
        {
            // The message says "more than 1", but the check allows 1 and rejects only values below
            // 1.
            if (maxPartTypes < 1)
            {
                throw new ArgumentException("The maximum number of part types must be more than 1.", "maxPartTypes");
            }

            if (maxPartsPerPartType < 1)
            {
                throw new ArgumentException(
                    "The maximum number of parts per part type must be more than 1.", "maxPartsPerPartType");
            }

            MaxPartTypes = maxPartTypes;
            MaxPartsPerPartType = maxPartsPerPartType;
        }

        /// <summary>
        /// Gets the part types within this usage cache.
        /// </summary>
        public ReadOnlyCollection<CatalogFeatureType> FeatureTypes
        {
            get { return new ReadOnlyCollection<CatalogFeatureType>(_partTypes); }
        }

        /// <summary>
        /// Gets the max number of part types that can be within this cache.
        /// </summary>
        public int MaxPartTypes { get; private set; }

        /// <summary>
        /// Gets the max number of parts that can be in a part type.
        /// </summary>
        public int MaxPartsPerPartType { get; private set; }

        /// <summary>
        /// Adds a usage of a feature to the cache.
        /// </summary>
        /// <param name="featureType">The feature type of the feature that is being used.</param>
        /// <param name="featureKey">The part key of the part that is being used.</param>
        /// <param name="categoryValues">
        /// The list of category values the feature had at the time it was used.
        /// </param>
        /// <param name="additionalInfoFields">
        /// The list of InField Attributes on the PartType when the part was last saved into the cache
        /// </param>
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

            // The type must be registered first, because UpdatePart reads
            // _partTypeParts[featureType] and would throw if the entry were missing.
            UpdatePartType(featureType, additionalInfoFields);
            UpdatePart(featureType, featureKey, categoryValues);
        }

        /// <summary>
        /// Gets the inField attributes for the part type of a given part
        /// </summary>
        /// <param name="part">The part to grab the part type InField atrributes from</param>
        /// <returns>The part type InField Attributes</returns>
        public IList<InFieldAttribute> GetAdditionalInfoFields(CatalogFeature part)
        {
            foreach (var ptkp in _partTypeParts)
            {
                var parts = ptkp.Value;
                // Parts are matched by reference or overloaded ==, so an equal part that is a
                // different object may not be found.
                if (parts.Find(p => p == part) != null)
                {
                    // This can return null if null was passed as additionalInfoFields when the
                    // type was added.
                    return _partTypeAdditionalInfoFields[ptkp.Key];
                }
            }

            return new List<InFieldAttribute>();
        }

        /// <summary>
        /// Gets the category values for the specified part.
        /// </summary>
        /// <param name="part">The part whose category values should be retrieved.</param>
        public IList<CatalogAttributeValue> GetCategoryValues(CatalogFeature part)
        {
            if (!_partCategoryValues.ContainsKey(part))
            {
                return new List<CatalogAttributeValue>();
            }

            // The stored list itself is returned, so changes made by the caller change the cache.
            return _partCategoryValues[part];
        }

        /// <summary>
        /// Gets a list of parts for a given part type.
        /// </summary>
        /// <param name="featureType">The part type whose parts to retrieve.</param>
        /// <returns>The list of parts.</returns>
        public IList<CatalogFeature> GetParts(CatalogFeatureType featureType)
        {
            if (!_partTypeParts.ContainsKey(featureType))
            {
                return new List<CatalogFeature>();
            }

            // The live internal list is returned; changing it bypasses the size limit and the
            // usage counts.
            return _partTypeParts[featureType];
        }

        /// <summary>
        /// Gets the victim part (in other words, which part to get rid of) 
        /// from the specified part type.
        /// </summary>
        /// <returns>
        /// The victim.  Null if the parts parameter is null or has 0 items.
        /// </returns>
        /// <remarks>
        /// Uses a queue-like mechanism that only keeps track of least recently used parts.  The item at
        /// the front of the queue (the oldest) is the victim.
        /// </remarks>
        private CatalogFeature GetVictimPart(List<CatalogFeature> parts)
        {
            if (parts == null || parts.Count == 0)
            {
                return null;
            }

            // Despite the remarks, the victim is the part with the fewest uses, not the oldest.
            // With counts {3,1,1} the first 1 is chosen, because the comparison is strict.
            var minimum = _partUsageCounts[parts[0]];
            var toReturn = parts[0];
            for (var i = 1; i < parts.Count; i++)
            {
                if (_partUsageCounts[parts[i]] < minimum)
                {
                    toReturn = parts[i];
                    minimum = _partUsageCounts[toReturn];
                }
            }

            return toReturn;
        }

        /// <summary>
        /// Gets the victim part type (in other words, which one to get rid of) from
        /// the part types.
        /// </summary>
        /// <returns>
        /// Null if there are no part types in the collection.
        /// </returns>
        /// <remarks>
        /// Uses a queue-like mechanism that only keeps track of least recently used part types.  The item at
        /// the front of the queue (the oldest) is the victim.
        /// </remarks>
        private CatalogFeatureType GetVictimPartType()
        {
            if (_partTypes == null || _partTypes.Count == 0)
            {
                return null;
            }

            // This picks the type with the lowest usage count; ties go to the earliest type in
            // _partTypes.
            var minimum = _partTypes[0];
            var minUsage = _partTypeUsageCounts[minimum];
            for (var i = 1; i < _partTypes.Count; i++)
            {
                if (_partTypeUsageCounts[_partTypes[i]] < minUsage)
                {
                    minimum = _partTypes[i];
                    minUsage = _partTypeUsageCounts[minimum];
                }
            }

            return minimum;
        }

        /// <summary>
        /// Removes a group of parts by part type.
        /// </summary>
        /// <param name="featureType">The part type for which to remove a group of parts.</param>
        private void RemovePartsByPartType(CatalogFeatureType featureType)
        {
            // Only the per-part dictionaries are cleared here; the caller must also remove the
            // type's own entries.
            var parts = _partTypeParts[featureType];
            foreach (var part in parts)
            {
                _partUsageCounts.Remove(part);
                _partCategoryValues.Remove(part);
            }
        }

        /// <summary>
        /// Updates a part in the cache.
        /// </summary>
        /// <param name="ownedFeatureType">The part type that holds the part.</param>
        /// <param name="part">The part to update.</param>
        /// <param name="categoryValues">The category values of the specified part.</param>
        private void UpdatePart(CatalogFeatureType ownedFeatureType, CatalogFeature part, IList<CatalogAttributeValue> categoryValues)
        {
            var parts = _partTypeParts[ownedFeatureType];

            // If it's there already, just update count.  Otherwise add and remove one if necessary.
            var foundPart = parts.Find(p => part == p);
            if (foundPart != null)
            {
                _partUsageCounts[part]++;
            }
            else
            {
                // Eviction happens only when the list is exactly full, so with the limit of at
                // least 1 the list grows to MaxPartsPerPartType and no further.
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

                // Null is replaced with an empty list, so GetCategoryValues never returns null for
                // a cached part.
                if (categoryValues == null)
                {
                    categoryValues = new List<CatalogAttributeValue>();
                }
                // Add throws if the part is already a key; the Find above makes sure the part is
                // new to this type's list.
                _partCategoryValues.Add(part, categoryValues);
                _partUsageCounts.Add(part, 1);
            }
        }

        /// <summary>
        /// Updates the cache for the specified part type and the inField attributes of it.
        /// </summary>
        /// <param name="featureType">The part type to update.</param>
        /// <param name="additionalInfoFields">The InField Attributes from the part type</param>
        private void UpdatePartType(CatalogFeatureType featureType, IList<InFieldAttribute> additionalInfoFields)
        {
            var foundType = _partTypes.Find(pt => pt == featureType);
            if (foundType != null)
            {
                // A repeat use only raises the count; the info fields stored on first use are kept
                // and the new argument is ignored.
                _partTypeUsageCounts[featureType]++;
            }
            else
            {
                if (_partTypes.Count == MaxPartTypes)
                {
                    // The list is full and MaxPartTypes is at least 1, so the victim is never null
                    // here.
                    var victim = GetVictimPartType();

                    // Get rid of all parts belonging to this part type too.
                    RemovePartsByPartType(victim);
                    // The parts' per-part data must be removed before this entry is dropped,
                    // because RemovePartsByPartType reads it.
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
}
