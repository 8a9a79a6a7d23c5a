using System;
using System.Collections.Generic;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Symbology;

namespace SELVEREN.Aspect.Projects
{
    /// <summary>
    /// Decorator over another project storage: every call is passed to the inner store, and the
    /// mutating calls that have an event raise it only after the inner call returns.
    /// </summary>
    public class ProjectStorage: IProjectStorage
    {
        /// <summary>
        /// Never null, checked in the constructor.
        /// </summary>
        private readonly IProjectStorage _internalStorage;

        public ProjectStorage( IProjectStorage internalStorage )
        {
            if (internalStorage == null)
            {
                throw new ArgumentNullException("internalStorage");
            }

            _internalStorage = internalStorage;
        }

        /// <summary>
        /// Occurs after a data tag changes.
        /// </summary>
        public event EventHandler<DataTagChangedEventArgs> DataTagChanged;

        /// <summary>
        /// Occurs after a part changes.
        /// </summary>
        public event EventHandler<ProjectPartChangedEventArgs> PartChanged;

        /// <summary>
        /// Occurs after a part's label changes.
        /// </summary>
        public event EventHandler<FeatureLabelChangedEventArgs> PartLabelChanged;

        /// <summary>
        /// Occurs after a part type changes.
        /// </summary>
        public event EventHandler<FeatureTypeChangedEventArgs> PartTypeChanged;

        /// <summary>
        /// Occurs after the project info changes.
        /// </summary>
        /// <remarks>
        ///   There is no way to tell what the project info was before or after the change; one always needs to ask the project.
        /// </remarks>
        public event EventHandler<ProjectInfoChangedEventArgs> ProjectInfoChanged;

        /// <summary>
        /// Adds the feature type.
        /// </summary>
        /// <param name="partLayer">The part layer.</param>
        public void Add( SpatialFeatureType partLayer )
        {
            // The event is raised only after the inner store accepts the add; if the inner store
            // throws, no event is raised.
            _internalStorage.Add( partLayer );
            // The old name is null because an added type has no previous name.
            RaisePartTypeChanged( new FeatureTypeChangedEventArgs( partLayer.Name, null, partLayer.CatalogId, partLayer.GeometryType,  DataChangeType.Add ) );
        }

        /// <summary>
        /// Adds the part.
        /// </summary>
        public Key Add( SpatialFeature feature )
        {
            // The key comes from the inner store, so the event is raised before the caller sees
            // the key.
            var featureKey = _internalStorage.Add( feature );
            RaisePartChanged( new ProjectPartChangedEventArgs(feature, DataChangeType.Add ));

            return featureKey;
        }

        /// <summary>
        /// Adds the data tag.
        /// </summary>
        public void Add( SpatialFeature feature, FeatureAttribute attribute )
        {
            _internalStorage.Add(feature, attribute);
            // The layer key is taken from the feature's type, so the feature must have a
            // FeatureType or this throws after the attribute is already stored.
            RaiseDataTagChanged( new DataTagChangedEventArgs( feature.FeatureType.LayerKey, attribute, DataChangeType.Add ) );
        }
        /// <summary>
        /// Adds the symbol.
        /// </summary>
        public void Add(SymbolSettings symbolSettings)
        {
            // Symbol changes raise no event, unlike the other mutations.
            _internalStorage.Add( symbolSettings );
        }

        /// <summary>
        /// Adds the part label.
        /// </summary>
        public void Add(SpatialFeature feature, FeatureLabel featureLabel )
        {
            _internalStorage.Add(feature, featureLabel);
            RaisePartLabelChanged( new FeatureLabelChangedEventArgs( featureLabel, DataChangeType.Add ) );
        }

        /// <summary>
        /// Gets the first available data tag with a specific name.
        /// </summary>
        /// <param name="featureKey">The feature key.</param>
        /// <param name="name">The name.</param>
        public FeatureAttribute GetAttributeByName( Key featureKey, string name )
        {
            return _internalStorage.GetAttributeByName( featureKey, name );
        }

        /// <summary>
        /// Gets the first available data tag with a specific name of a certain data tag type.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="featureKey">The feature key.</param>
        /// <param name="name">The name.</param>
        public T GetAttributeByName<T>( Key featureKey, string name ) where T : FeatureAttribute
        {
            return _internalStorage.GetAttributeByName<T>(featureKey, name);
        }

        /// <summary>
        /// Gets the list of all of the data tags of a specific type.
        /// </summary>
        /// <param name="featureKey">The feature key.</param>
        /// <param name="attributeType">Type of the attribute.</param>
        public IList<FeatureAttribute> GetAttributeListByType( Key featureKey, AttributeType attributeType )
        {
            return _internalStorage.GetAttributeListByType( featureKey, attributeType );
        }

        /// <summary>
        /// Gets the list of all of the data tags of a specific type.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="featureKey">The feature key.</param>
        /// <param name="attributeType">Type of the attribute.</param>
        public IList<T> GetAttributeListByType<T>( Key featureKey, AttributeType attributeType ) where T : FeatureAttribute
        {
            return _internalStorage.GetAttributeListByType<T>(featureKey, attributeType);
        }

        /// <summary>
        /// Gets all the data tags that exist for a part.
        /// </summary>
        /// <param name="featureKey">The feature key.</param>
        /// <returns>The list of all available data tags.</returns>
        public IList<FeatureAttribute> GetAttributeListForFeature( Key featureKey )
        {
            return _internalStorage.GetAttributeListForFeature( featureKey );
        }

        /// <summary>
        /// Gets the list of actual implementation types of the attributes for a part.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="featureKey">The feature key.</param>
        public IList<T> GetAttributeListForFeature<T>( Key featureKey ) where T : FeatureAttribute
        {
            return _internalStorage.GetAttributeListForFeature<T>(featureKey);
        }

        /// <summary>
        /// Gets the equality filter for an attribute
        /// </summary>
        /// <param name="attributeName">Name of the attribute.</param>
        /// <param name="attributeValue">The attribute value.</param>
        /// <param name="comparison">The comparison.</param>
        public AttributeEqualityFilter GetEqualityFilter( string attributeName, int attributeValue, EqualityFilterComparison comparison )
        {
            return _internalStorage.GetEqualityFilter(attributeName, attributeValue, comparison);
        }

        /// <summary>
        /// Gets the equality filter for an attribute
        /// </summary>
        /// <param name="attributeName">Name of the attribute.</param>
        /// <param name="attributeValue">The attribute value.</param>
        /// <param name="comparison">The comparison.</param>
        public AttributeEqualityFilter GetEqualityFilter( string attributeName, double attributeValue, EqualityFilterComparison comparison )
        {
            return _internalStorage.GetEqualityFilter(attributeName, attributeValue, comparison);
        }

        /// <summary>
        /// Gets the equality filter for an attribute
        /// </summary>
        /// <param name="attributeName">Name of the attribute.</param>
        /// <param name="attributeValue">The attribute value.</param>
        /// <param name="comparison">The comparison.</param>
        public AttributeEqualityFilter GetEqualityFilter(string attributeName, DateTime attributeValue, EqualityFilterComparison comparison)
        {
            return _internalStorage.GetEqualityFilter(attributeName, attributeValue, comparison);
        }
        
        /// <summary>
        /// Gets the part based on the unique part id.
        /// </summary>
        /// <param name="featureKey">The feature key.</param>
        public SpatialFeature GetFeature(Key featureKey)
        {
            return _internalStorage.GetFeature(featureKey);
        }

        /// <summary>
        /// Gets the number of features within a part layer.
        /// </summary>
        /// <param name="layerKey">The featurelayer key</param>
        /// <returns>The total number of features.</returns>
        public int GetFeatureCount(LayerKey layerKey)
        {
            return _internalStorage.GetFeatureCount( layerKey );
        }

        /// <summary>
        /// Gets the label for a part.
        /// </summary>
        /// <param name="featureKey"></param>
        public FeatureLabel GetFeatureLabel( Key featureKey )
        {
            return _internalStorage.GetFeatureLabel(featureKey);
        }

        /// <summary>
        /// Gets the feature layer by it's layerkey.
        /// </summary>
        /// <param name="layerKey">The featurelayer key</param>
        public SpatialFeatureType GetFeatureLayer(LayerKey layerKey)
        {
            return _internalStorage.GetFeatureLayer(layerKey);
        }

        /// <summary>
        /// Gets the list of all of the part layers.
        /// </summary>
        public IList<SpatialFeatureType> GetFeatureLayerList()
        {
            return _internalStorage.GetFeatureLayerList();
        }

        /// <summary>
        /// Gets the list of the available parts.
        /// </summary>
        public IList<SpatialFeature> GetFeatureList()
        {
            return _internalStorage.GetFeatureList();
        }

        /// <summary>
        /// Gets the list of parts contained in a part layer.
        /// </summary>
        /// <param name="layerKey">The featurelayer key</param>
        public IList<SpatialFeature> GetFeatureListByType(LayerKey layerKey)
        {
            return _internalStorage.GetFeatureListByType(layerKey);
        }

        /// <summary>
        /// Retrieves a list of all filterable attributes for the given type.
        /// </summary>
        /// <param name="layerKey">The featurelayer key</param>
        /// <returns>Attributes that can be used directly in filters.</returns>
        public IList<FeatureAttribute> GetFilterableAttributesForPartLayer(LayerKey layerKey)
        {
            return _internalStorage.GetFilterableAttributesForPartLayer( layerKey );
        }

        /// <summary>
        /// Retrieves the project info.
        /// </summary>
        /// <returns></returns>
        public ProjectInfo GetProjectInfo()
        {
            return _internalStorage.GetProjectInfo();
        }

        /// <summary>
        /// Gets the string filter.
        /// </summary>
        /// <param name="attributeName">Name of the attribute.</param>
        /// <param name="attributeValue">The attribute value.</param>
        /// <param name="comparison">The comparison.</param>
        public AttributeStringFilter GetStringFilter( string attributeName, string attributeValue, StringFilterComparison comparison )
        {
            return _internalStorage.GetStringFilter(attributeName, attributeValue, comparison);
        }

        /// <summary>
        /// Gets the symbol settings for a particular symbol.
        /// </summary>
        /// <param name="symbolSettingsKey">The symbol settings key.</param>
        public SymbolSettings GetSymbolSettings(Key symbolSettingsKey)
        {
            return _internalStorage.GetSymbolSettings( symbolSettingsKey );
        }

        /// <summary>
        /// Modifies the part.
        /// </summary>
        public void Modify(SpatialFeature feature)
        {
            _internalStorage.Modify(feature);
            RaisePartChanged( new ProjectPartChangedEventArgs(feature, DataChangeType.Modify ));
        }

        /// <summary>
        /// Modifies the data tag.
        /// </summary>
        public void Modify( FeatureAttribute attribute )
        {
            _internalStorage.Modify( attribute );

            var layerName = string.Empty;
            var catalogId = Guid.Empty;

            // The feature is looked up after the inner modify, so the event reflects the stored
            // state.
            var feature = GetFeature( attribute.PartKey );
            // If the part cannot be found, the event still fires with an empty layer name and an
            // empty catalog id, so handlers must cope with that layer key.
            if ( feature != null )
            {
                layerName = feature.FeatureType.Name;
                catalogId = feature.FeatureType.CatalogId;
            }

            RaiseDataTagChanged( new DataTagChangedEventArgs( new LayerKey( layerName, catalogId ), attribute, DataChangeType.Modify ) );
        }
        /// <summary>
        /// Modifies the symbol.
        /// </summary>
        public void Modify(SymbolSettings symbolSettings)
        {
            _internalStorage.Modify( symbolSettings );
        }

        /// <summary>
        /// Modifies the part label.
        /// </summary>
        public void Modify(FeatureLabel featureLabel )
        {
            _internalStorage.Modify( featureLabel );
            RaisePartLabelChanged( new FeatureLabelChangedEventArgs( featureLabel, DataChangeType.Modify ) );
        }

        /// <summary>
        /// Modifies the feature type.
        /// </summary>
        /// <param name="catalogFeature">The catalog feature.</param>
        public void Modify(SpatialFeatureType catalogFeature)
        {
            _internalStorage.Modify( catalogFeature );
            // Old and new names are the same, so handlers cannot tell from this event that a type
            // was renamed.
            RaisePartTypeChanged( new FeatureTypeChangedEventArgs( catalogFeature.Name, catalogFeature.Name, catalogFeature.CatalogId, catalogFeature.GeometryType, DataChangeType.Modify ) );
        }

        /// <summary>
        /// Removes the feature type.
        /// </summary>
        /// <param name="partLayer">The part layer.</param>
        public void Remove(SpatialFeatureType partLayer)
        {
            // The type is removed before the event, so handlers cannot read it back from the
            // store.
            _internalStorage.Remove(partLayer);
            RaisePartTypeChanged( new FeatureTypeChangedEventArgs( partLayer.Name, partLayer.Name, partLayer.CatalogId, partLayer.GeometryType,  DataChangeType.Delete ) );
        }

        /// <summary>
        /// Removes the part.
        /// </summary>
        public void Remove(SpatialFeature feature)
        {
            // Handlers receive the removed feature object, but the store no longer holds it.
            _internalStorage.Remove(feature);
            RaisePartChanged( new ProjectPartChangedEventArgs(feature, DataChangeType.Delete ));
        }

        /// <summary>
        /// Removes the data tag
        /// </summary>
        public void Remove( FeatureAttribute attribute )
        {
            _internalStorage.Remove( attribute );

            var layerName = string.Empty;
            var catalogId = Guid.Empty;

            // The lookup happens after removing the attribute, and the feature itself may be gone;
            // an empty layer key is then sent.
            var feature = GetFeature( attribute.PartKey );
            if ( feature != null )
            {
                layerName = feature.FeatureType.Name;
                catalogId = feature.FeatureType.CatalogId;
            }

            RaiseDataTagChanged( new DataTagChangedEventArgs( new LayerKey(layerName, catalogId ), attribute, DataChangeType.Delete ) );
        }
        /// <summary>
        /// Removes the symbol.
        /// </summary>
        public void Remove(SymbolSettings symbolSettings)
        {
            _internalStorage.Remove( symbolSettings );
        }

        /// <summary>
        /// Removes the part label.
        /// </summary>
        public void Remove(FeatureLabel featureLabel )
        {
            _internalStorage.Remove( featureLabel );
            RaisePartLabelChanged( new FeatureLabelChangedEventArgs( featureLabel, DataChangeType.Delete ) );
        }

        /// <summary>
        /// Updates the project info.
        /// </summary>
        public void Update(ProjectInfo projectInfo)
        {
            // Handlers must ask the storage for the current info; the event carries only the
            // object passed in.
            _internalStorage.Update( projectInfo );
            RaiseProjectInfoChanged( new ProjectInfoChangedEventArgs( projectInfo ) );
        }

        /// <summary>
        /// Saves the setting, using the given value converter.
        /// </summary>
        public void SaveSetting<T>( string name, T value, Func<T, string> valueConverter )
        {
            _internalStorage.SaveSetting( name, value, valueConverter );
        }

        /// <summary>
        /// Gets the setting, using the given converter.
        /// </summary>
        public T GetSetting<T>( string name, Func<string, T> converter )
        {
            return _internalStorage.GetSetting( name, converter );
        }

        /// <summary>
        /// Raises the data tag changed.
        /// </summary>
        /// <param name="args">The <see cref="SELVEREN.Aspect.DataStorage.DataTagChangedEventArgs"/> instance containing the event data.</param>
        protected void RaiseDataTagChanged( DataTagChangedEventArgs args )
        {
            // A local copy of the delegate keeps a handler removed on another thread from causing
            // a null call between the check and the call. The same pattern is used by the other
            // Raise methods.
            var handler = DataTagChanged;
            if ( handler != null ) handler( this, args );
        }

        /// <summary>
        /// Raises the part changed event.
        /// </summary>
        /// <param name="args">The <see cref="ProjectPartChangedEventArgs"/> instance containing the event data.</param>
        protected void RaisePartChanged( ProjectPartChangedEventArgs args )
        {
            var handler = PartChanged;
            if ( handler != null ) handler( this, args );
        }

        /// <summary>
        /// Raises the part label changed event
        /// </summary>
        /// <param name="args">The <see cref="SELVEREN.Aspect.Features.FeatureLabelChangedEventArgs"/> instance containing the event data.</param>
        protected void RaisePartLabelChanged( FeatureLabelChangedEventArgs args )
        {
            var handler = PartLabelChanged;
            if ( handler != null ) handler( this, args );
        }

        /// <summary>
        /// Raises the PartTypeChanged event
        /// </summary>
        /// <param name="args">The <see cref="SELVEREN.Aspect.Features.FeatureTypeChangedEventArgs"/> instance containing the event data.</param>
        protected void RaisePartTypeChanged( FeatureTypeChangedEventArgs args )
        {
            var handler = PartTypeChanged;
            if ( handler != null ) handler(this, args);
        }

        /// <summary>
        /// Raises the project info changed.
        /// </summary>
        /// <param name="args">The <see cref="ProjectInfoChangedEventArgs"/> instance containing the event data.</param>
        protected void RaiseProjectInfoChanged( ProjectInfoChangedEventArgs args )
        {
            var handler = ProjectInfoChanged;
            if ( handler != null ) handler( this, args );
        }
    }
}
