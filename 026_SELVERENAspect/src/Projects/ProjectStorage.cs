/*
 * Wraps another IProjectStorage and forwards every call to it unchanged, adding change
 * notification on top. Each Add, Modify, Remove or Update of features, feature types, attributes,
 * labels and project info first calls the wrapped storage and then raises the matching event.
 * Handlers therefore see a change that is already stored, and nothing is raised if the inner call
 * throws. Reads, settings and symbol settings pass straight through with no event. Events fire
 * synchronously on the caller's thread, with this wrapper as sender.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Symbology;
using SELVEREN.Common.Logging;

namespace SELVEREN.Aspect.Projects
{
    public class ProjectStorage : IProjectStorage
    {
        /// <summary>
        /// The wrapped storage does all the actual reading and writing. It is set once in the
        /// constructor and is never null.
        /// </summary>
        private readonly IProjectStorage _internalStorage;

        public ProjectStorage(IProjectStorage internalStorage)
        {
            // Rejects a null inner storage up front, so no later forwarding call needs its own
            // null check.
            if (internalStorage == null) throw new ArgumentNullException("internalStorage");
            _internalStorage = internalStorage;
        }

        #region Events

        /// <summary>
        /// These five events are the only notifications; symbol settings changes and setting writes
        /// raise none.
        /// </summary>
        public event EventHandler<DataTagChangedEventArgs> DataTagChanged; 
        public event EventHandler<ProjectPartChangedEventArgs> PartChanged;
        public event EventHandler<FeatureLabelChangedEventArgs> PartLabelChanged;
        public event EventHandler<FeatureTypeChangedEventArgs> PartTypeChanged;

        public event EventHandler<ProjectInfoChangedEventArgs> ProjectInfoChanged; 

        #endregion

        #region IProjectStorage Members

        public void Add(SpatialFeatureType partLayer)
        {
            _internalStorage.Add(partLayer);
            // Passes the layer name followed by null, whereas Modify and Remove pass the name in
            // both positions.
            RaisePartTypeChanged(new FeatureTypeChangedEventArgs(partLayer.Name, null, 
                partLayer.CatalogId, partLayer.GeometryType, DataChangeType.Add));
        }

        public Key Add(SpatialFeature feature)
        {
            // The key comes from the inner storage, and the event is raised before the key is
            // returned, so handlers run before the caller sees it.
            var result = _internalStorage.Add(feature);

            RaisePartChanged(new ProjectPartChangedEventArgs(feature, DataChangeType.Add));

            return result;
        }

        public void Add(SpatialFeature feature, FeatureAttribute attribute)
        {
            _internalStorage.Add(feature, attribute);
            // The event's LayerKey is read straight from the feature's type here, while Modify and
            // Remove of an attribute have to look the feature up.
            RaiseDataTagChanged(new DataTagChangedEventArgs(feature.FeatureType.LayerKey, attribute, DataChangeType.Add));
        }

        public void Add(SymbolSettings symbolSettings)
        {
            // Symbol settings changes are forwarded with no event; the same holds for Modify and
            // Remove below.
            _internalStorage.Add(symbolSettings);
        }

        public void Add(SpatialFeature feature, FeatureLabel featureLabel)
        {
            _internalStorage.Add(feature, featureLabel);
            // Label events carry only the label and the change kind, not the feature passed
            // alongside it.
            RaisePartLabelChanged(new FeatureLabelChangedEventArgs(featureLabel, DataChangeType.Add));
        }

        /// <summary>
        /// The read methods from here to GetSymbolSettings are plain pass-throughs with no events.
        /// </summary>
        public FeatureAttribute GetAttributeByName(Key featureKey, string name)
        {
            return _internalStorage.GetAttributeByName(featureKey, name);
        }

        public T GetAttributeByName<T>(Key featureKey, string name) where T : FeatureAttribute
        {
            return _internalStorage.GetAttributeByName<T>(featureKey, name);
        }

        public IList<FeatureAttribute> GetAttributeListByType(Key featureKey, AttributeType attributeType)
        {
            return _internalStorage.GetAttributeListByType(featureKey, attributeType);
        }

        public IList<T> GetAttributeListByType<T>(Key featureKey, AttributeType attributeType) where T : FeatureAttribute
        {
            return _internalStorage.GetAttributeListByType<T>(featureKey, attributeType);
        }

        public IList<FeatureAttribute> GetAttributeListForFeature(Key featureKey)
        {
            return _internalStorage.GetAttributeListForFeature(featureKey);
        }

        public IList<T> GetAttributeListForFeature<T>(Key featureKey) where T : FeatureAttribute
        {
            return _internalStorage.GetAttributeListForFeature<T>(featureKey);
        }

        /// <summary>
        /// SerializableEqualityFilter.GetAttributeFilter chooses among these three overloads by the
        /// runtime type of its stored value.
        /// </summary>
        public AttributeEqualityFilter GetEqualityFilter(string attributeName, int attributeValue,
                                                         EqualityFilterComparison comparison)
        {
            return _internalStorage.GetEqualityFilter(attributeName, attributeValue, comparison);
        }

        public AttributeEqualityFilter GetEqualityFilter(string attributeName, double attributeValue,
                                                         EqualityFilterComparison comparison)
        {
            return _internalStorage.GetEqualityFilter(attributeName, attributeValue, comparison);
        }

        public AttributeEqualityFilter GetEqualityFilter(string attributeName, DateTime attributeValue,
                                                         EqualityFilterComparison comparison)
        {
            return _internalStorage.GetEqualityFilter(attributeName, attributeValue, comparison);
        }

        public SpatialFeature GetFeature(Key featureKey)
        {
            return _internalStorage.GetFeature(featureKey);
        }

        public int GetFeatureCount(LayerKey layerKey)
        {
            return _internalStorage.GetFeatureCount(layerKey);
        }

        public FeatureLabel GetFeatureLabel(Key featureKey)
        {
            return _internalStorage.GetFeatureLabel(featureKey);
        }

        public SpatialFeatureType GetFeatureLayer(LayerKey layerKey)
        {
            return _internalStorage.GetFeatureLayer(layerKey);
        }

        public IList<SpatialFeatureType> GetFeatureLayerList()
        {
            return _internalStorage.GetFeatureLayerList();
        }

        public IList<SpatialFeature> GetFeatureList()
        {
            return _internalStorage.GetFeatureList();
        }

        public IList<SpatialFeature> GetFeatureListByType(LayerKey layerKey)
        {
            return _internalStorage.GetFeatureListByType(layerKey);
        }

        public IList<FeatureAttribute> GetFilterableAttributesForPartLayer(LayerKey layerKey)
        {
            return _internalStorage.GetFilterableAttributesForPartLayer(layerKey);
        }

        public ProjectInfo GetProjectInfo()
        {
            return _internalStorage.GetProjectInfo();
        }

        public AttributeStringFilter GetStringFilter(string attributeName, string attributeValue,
                                                     StringFilterComparison comparison)
        {
            return _internalStorage.GetStringFilter(attributeName, attributeValue, comparison);
        }

        public SymbolSettings GetSymbolSettings(Key symbolSettingsKey)
        {
            return _internalStorage.GetSymbolSettings(symbolSettingsKey);
        }

        public void Modify(SpatialFeature feature)
        {
            _internalStorage.Modify(feature);

            // Feature changes raise PartChanged with the feature object itself, for Add, Modify
            // and Remove alike.
            RaisePartChanged(new ProjectPartChangedEventArgs(feature, DataChangeType.Modify));
        }

        public void Modify(FeatureAttribute attribute)
        {
            _internalStorage.Modify(attribute);

            // These defaults apply when the attribute's feature cannot be found. The event still
            // fires, with a LayerKey built from an empty name and Guid.Empty.
            string partTypeName = string.Empty;
            Guid partTypeCatalogId = Guid.Empty;
            // Looks the owning feature up through PartKey after the inner Modify has run, to fill
            // the LayerKey for the event.
            var part = GetFeature(attribute.PartKey);
            if (part != null)
            {
                partTypeName = part.FeatureType.Name;
                partTypeCatalogId = part.FeatureType.CatalogId;
            }

            RaiseDataTagChanged(new DataTagChangedEventArgs(new LayerKey(partTypeName, partTypeCatalogId), 
                attribute, DataChangeType.Modify));
        }

        public void Modify(SymbolSettings symbolSettings)
        {
            _internalStorage.Modify(symbolSettings);
        }

        public void Modify(FeatureLabel featureLabel)
        {
            _internalStorage.Modify(featureLabel);
            RaisePartLabelChanged(new FeatureLabelChangedEventArgs(featureLabel, DataChangeType.Modify));
        }

        public void Modify(SpatialFeatureType catalogFeature)
        {
            _internalStorage.Modify(catalogFeature);
            // The name is passed twice, so this event carries the current name in both positions,
            // not a previous name.
            RaisePartTypeChanged(new FeatureTypeChangedEventArgs(catalogFeature.Name, catalogFeature.Name,
                catalogFeature.CatalogId, catalogFeature.GeometryType, DataChangeType.Modify));
        }

        public void Remove(SpatialFeatureType partLayer)
        {
            _internalStorage.Remove(partLayer);
            // Delete events also pass the name twice, the same shape as Modify.
            RaisePartTypeChanged(new FeatureTypeChangedEventArgs(partLayer.Name, partLayer.Name,
                partLayer.CatalogId, partLayer.GeometryType, DataChangeType.Delete));
        }

        public void Remove(SpatialFeature feature)
        {
            _internalStorage.Remove(feature);

            RaisePartChanged(new ProjectPartChangedEventArgs(feature, DataChangeType.Delete));
        }

        public void Remove(FeatureAttribute attribute)
        {
            _internalStorage.Remove(attribute);

            string partTypeName = string.Empty;
            Guid partTypeCatalogId = Guid.Empty;
            // The lookup runs after the inner Remove. If it finds no feature, the event uses the
            // same empty-name, Guid.Empty LayerKey as Modify.
            var part = GetFeature(attribute.PartKey);
            if (part != null)
            {
                partTypeName = part.FeatureType.Name;
                partTypeCatalogId = part.FeatureType.CatalogId;
            }

            RaiseDataTagChanged(new DataTagChangedEventArgs(new LayerKey(partTypeName, partTypeCatalogId), 
                attribute, DataChangeType.Delete));
        }

        public void Remove(SymbolSettings symbolSettings)
        {
            _internalStorage.Remove(symbolSettings);
        }

        public void Remove(FeatureLabel featureLabel)
        {
            _internalStorage.Remove(featureLabel);
            RaisePartLabelChanged(new FeatureLabelChangedEventArgs(featureLabel, DataChangeType.Delete));
        }

        public void Update(ProjectInfo projectInfo)
        {
            _internalStorage.Update(projectInfo);

            // ProjectInfoChanged carries the same ProjectInfo object the caller passed in.
            RaiseProjectInfoChanged(new ProjectInfoChangedEventArgs(projectInfo));
        }

        public void SaveSetting<T>(string name, T value, Func<T, string> valueConverter)
        {
            // Both setting methods forward the caller's converters unchanged. SaveSetting takes a
            // value-to-string converter and GetSetting a string-to-value one, so the two must be
            // inverses for a value to round-trip.
            _internalStorage.SaveSetting(name, value, valueConverter);
        }

        public T GetSetting<T>(string name, Func<string, T> converter)
        {
            return _internalStorage.GetSetting(name, converter);
        }

        #endregion

        #region Raise Events

        protected void RaiseDataTagChanged(DataTagChangedEventArgs args)
        {
            // Copying the delegate to a local means an unsubscribe on another thread, between the
            // null check and the call, cannot cause a NullReferenceException.
            var handler = DataTagChanged;
            // A handler that throws propagates out of the Add, Modify or Remove that raised it,
            // after the inner storage has already been changed.
            if (handler != null) handler(this, args);
        }

        protected void RaisePartChanged(ProjectPartChangedEventArgs args)
        {
            var handler = PartChanged;
            if (handler != null) handler(this, args);
        }

        protected void RaisePartLabelChanged(FeatureLabelChangedEventArgs args)
        {
            var handler = PartLabelChanged;
            if (handler != null) handler(this, args);
        }

        protected void RaisePartTypeChanged(FeatureTypeChangedEventArgs args)
        {
            var handler = PartTypeChanged;
            if (handler != null) handler(this, args);
        }

        protected void RaiseProjectInfoChanged(ProjectInfoChangedEventArgs args)
        {
            var handler = ProjectInfoChanged;
            if (handler != null) handler(this, args);
        }
        #endregion
    }

    /// <summary>
    /// Event data for ProjectInfoChanged, holding the updated ProjectInfo, which is set once in the
    /// constructor.
    /// </summary>
    public class ProjectInfoChangedEventArgs : EventArgs
    {
        public ProjectInfoChangedEventArgs(ProjectInfo projectInfo)
        {
            ProjectInfo = projectInfo;
        }

        public ProjectInfo ProjectInfo { get; private set; }
    }
}
