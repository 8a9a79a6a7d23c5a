using System;
using System.Collections.Generic;
using SELVEREN.Common.Data;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Symbology;

namespace SELVEREN.Aspect.Projects
{
	/// <summary>
	/// Represents the storage interface for data project
	/// </summary>
	public interface IProjectStorage
	{
		#region Save
		/// <summary>
		/// Adds a new spatial feature type.
		/// </summary>
		/// <param name="featureLayer">the new spatial feature type</param>
		/// <exception cref="ArgumentNullException">if featureLayer is null</exception>
		/// <exception cref="ArgumentException">if the specified feature type already exists as a key</exception>
		void Add(SpatialFeatureType featureLayer);

		/// <summary>
		/// Adds a new spatial feature.
		/// </summary>
		/// <param name="feature">the new spatial feature</param>
		/// <returns>the feature's key</returns>
		/// <exception cref="ArgumentNullException">if feature is null</exception>
		Key Add(SpatialFeature feature);

		/// <summary>
		/// Adds a new featue attribute
		/// </summary>
		/// <param name="feature">the spatial feature to add the attribute to</param>
		/// <param name="attribute">the new attribute</param>
		/// <exception cref="ArgumentNullException">if feature or attribute are null</exception>
		void Add(SpatialFeature feature, FeatureAttribute attribute);

		/// <summary>
		/// Adds a new feature label to the database
		/// </summary>
		/// <param name="feature">the feature to use as a key</param>
		/// <param name="featureLabel">the label to add</param>
		void Add(SpatialFeature feature, FeatureLabel featureLabel);

		/// <summary>
		/// Adds a new symbol setting
		/// </summary>
		/// <param name="symbolSettings">symbol setting to add</param>
		void Add(SymbolSettings symbolSettings);

		/// <summary>
		/// Saves a setting by name, value, & converter provided.
		/// </summary>
		/// <typeparam name="T">the settings type</typeparam>
		/// <param name="name">the name of the setting to save</param>
		/// <param name="value">the string value of the setting</param>
		/// <param name="valueConverter">a converter to convert the settings back to the string value</param>
		void SaveSetting<T>(string name, T value, Func<T, string> valueConverter);
		#endregion Save

		#region Get
		/// <summary>
		/// Gets the number of spatial features in a feature layer.
		/// </summary>
		/// <param name="layerKey">the key of the feature layer</param>
		/// <returns>the number of spatial features in the layer</returns>
		int GetFeatureCount(LayerKey layerKey);

		/// <summary>
		/// Gets the spatial feature with the specified key.
		/// </summary>
		/// <param name="featureKey">the key of the spatial feature</param>
		/// <returns>the spatial feature</returns>
		SpatialFeature GetFeature(Key featureKey);

		/// <summary>
		/// Gets the spatial feature type with the specified layer key.
		/// </summary>
		/// <param name="layerKey">the layer key</param>
		/// <returns>the spatial feature type</returns>
		SpatialFeatureType GetFeatureLayer(LayerKey layerKey);

		/// <summary>
		/// Gets a list of all the spatial feature types which exist in the project.
		/// </summary>
		/// <returns>a list of all the spatial feature types in the project</returns>
		IList<SpatialFeatureType> GetFeatureLayerList();

		/// <summary>
		/// Gets a list of all the spatial features in an entire project.
		/// </summary>
		/// <returns>a list of all spatial features in the project</returns>
		IList<SpatialFeature> GetFeatureList();

		/// <summary>
		/// Gets a list of all the spatial features in a layer.
		/// </summary>
		/// <param name="layerKey">the spatial feature layer</param>
		/// <returns>a list of all spatial features in the spatial feature layer</returns>
		IList<SpatialFeature> GetFeatureListByType(LayerKey layerKey);

		/// <summary>
		/// Gets the attribute with the specified name for the specified feature key
		/// </summary>
		/// <param name="featureKey">the feature</param>
		/// <param name="name">name of attribute to get</param>
		/// <returns>the attribute</returns>
		FeatureAttribute GetAttributeByName(Key featureKey, string name);

		/// <summary>
		/// Gets the attribute list of a specific attribute type for a feature.
		/// </summary>
		/// <param name="featureKey">the key of the spatial feature</param>
		/// <param name="attributeType">the type of attributes to retrieve</param>
		/// <returns>the list of attributes with attribute type type</returns>
		/// <exception cref="ArgumentNullException">if featureKey is null</exception>
		IList<FeatureAttribute> GetAttributeListByType(Key featureKey, AttributeType attributeType);

		/// <summary>
		/// Gets the attribute with the specified name and cast it to attribute type T.
		/// </summary>
		/// <typeparam name="T">the type of attribute to cast and return</typeparam>
		/// <param name="featureKey">the key of the feature</param>
		/// <param name="name">the name of the attribute</param>
		/// <returns>the attribute</returns>
		T GetAttributeByName<T>(Key featureKey, string name) where T : FeatureAttribute;

		/// <summary>
		/// Gets the attribute list of a specific attribute type for a feature and cast it to attribute type T.
		/// </summary>
		/// <typeparam name="T">the type of attribute to cast each attribute to and return</typeparam>
		/// <param name="featureKey">the key of the spatial feature</param>
		/// <param name="attributeType">the type of attributes to retrieve</param>
		/// <returns>the list of attributes of attribute type type</returns>
		/// <exception cref="ArgumentNullException">if featureKey is null</exception>
		IList<T> GetAttributeListByType<T>(Key featureKey, AttributeType attributeType) where T : FeatureAttribute;

		/// <summary>
		/// Gets a list of all the attribues for the specified feature.
		/// </summary>
		/// <param name="featureKey">the feature to get the attribtues for</param>
		/// <returns>the attributes of the feature</returns>
		IList<FeatureAttribute> GetAttributeListForFeature(Key featureKey);

		/// <summary>
		/// Gets a list of all the attribues for the specified feature cast to the specified feature type.
		/// </summary>
		/// <typeparam name="T">the type to cast to</typeparam>
		/// <param name="featureKey">the feature to get the attribtues for</param>
		/// <returns>the attributes of the feature</returns>
		IList<T> GetAttributeListForFeature<T>(Key featureKey) where T : FeatureAttribute;

		/// <summary>
		/// Gets the attributes of a part layer that can be used for filtering.
		/// </summary>
		/// <param name="layerKey">the layer key</param>
		/// <returns>the list of filterable attributes</returns>
		IList<FeatureAttribute> GetFilterableAttributesForPartLayer(LayerKey layerKey);

		/// <summary>
		/// Gets a string attribute filter object for the specified attribute using the 
		/// specified comparison matching to the specified comparison value.
		/// </summary>
		/// <param name="attributeName">name of the attribute the filter applies to</param>
		/// <param name="attributeValue">the comparison value</param>
		/// <param name="comparison">the string comparison type</param>
		/// <returns>an attribute filter object</returns>
		AttributeStringFilter GetStringFilter(string attributeName, string attributeValue, StringFilterComparison comparison);

		/// <summary>
		/// Gets an equality filter object for the specified attribute using the specified
		/// comparison for the comparison int.
		/// </summary>
		/// <param name="attributeName">name of the attribute the filter applies to</param>
		/// <param name="attributeValue">the comparison value</param>
		/// <param name="comparison">the equality type</param>
		/// <returns>an attribute filter object</returns>
		AttributeEqualityFilter GetEqualityFilter(string attributeName, int attributeValue, EqualityFilterComparison comparison);

		/// <summary>
		/// Gets an equality filter object for the specified attribute using the specified
		/// comparison for the comparison double.
		/// </summary>
		/// <param name="attributeName">name of the attribute the filter applies to</param>
		/// <param name="attributeValue">the comparison value</param>
		/// <param name="comparison">the equality type</param>
		/// <returns>an attribute filter object</returns>
		AttributeEqualityFilter GetEqualityFilter(string attributeName, double attributeValue, EqualityFilterComparison comparison);

		/// <summary>
		/// Gets an equality filter object for the specified attribute using the specified
		/// comparison for the comparison DateTime.
		/// </summary>
		/// <param name="attributeName">name of the attribute the filter applies to</param>
		/// <param name="attributeValue">the comparison value</param>
		/// <param name="comparison">the equality type</param>
		/// <returns>an attribute filter object</returns>
		AttributeEqualityFilter GetEqualityFilter(string attributeName, DateTime attributeValue, EqualityFilterComparison comparison);

		/// <summary>
		/// Gets the label for the specified spatial feature if one is available, null if there is none.
		/// </summary>
		/// <param name="featureKey">the spatial feature key</param>
		/// <returns>the spatial feature label</returns>
		/// <exception cref="ArgumentNullException">if featureKey is null</exception>
		FeatureLabel GetFeatureLabel(Key featureKey);

		/// <summary>
		/// Gets the symbol settings from the database
		/// </summary>
		/// <param name="symbolSettingsKey">the icon key of desired icon</param>
		/// <returns>the symbol settings</returns>
		SymbolSettings GetSymbolSettings(Key symbolSettingsKey);

		/// <summary>
		/// Gets the project metadata
		/// </summary>
		/// <returns>the project metadata</returns>
		ProjectInfo GetProjectInfo();

		/// <summary>
		/// Gets a setting by name, converting its string value with the converter provided.
		/// </summary>
		/// <typeparam name="T">the settings type</typeparam>
		/// <param name="name">the name of the setting to get</param>
		/// <param name="converter">a converter to convert the string value to the settings type</param>
		/// <returns>the setting value</returns>
		T GetSetting<T>(string name, Func<string, T> converter);
		#endregion Get

		#region Modify

		/// <summary>
		/// Modifies a spatial feature -- its geometry must be the same feature type as the feature.
		/// </summary>
		/// <param name="feature">the modified spatial feature</param>
		/// <exception cref="ArgumentNullException">if feature is null</exception>
		/// <exception cref="DataContainerException">if the schema associated with the feature's key
		/// is not part of the project or if the feature's layer is not part of the schema's
		/// feature layers</exception>
		void Modify(SpatialFeature feature);

		/// <summary>
		/// Modifies a feature attribute.
		/// </summary>
		/// <param name="attribute">the attribute to modify</param>
		/// <exception cref="ArgumentNullException">if attribute is null</exception>
		/// <exception cref="ArgumentException">if attribute has no key</exception>
		/// <exception cref="DataContainerException">if attribute does not exist in the project</exception>
		void Modify(FeatureAttribute attribute);

		/// <summary>
		/// Modifies the feature label on the database
		/// </summary>
		/// <param name="featureLabel">the changed part label</param>
		void Modify(FeatureLabel featureLabel);

		/// <summary>
		/// Modifies symbol settings
		/// </summary>
		/// <param name="symbolSettings">the symbol settings to modify</param>
		void Modify(SymbolSettings symbolSettings);

		/// <summary>
		/// Modifies a spatial feature type.
		/// </summary>
		/// <param name="featureType">the modified spatial feature type</param>
		void Modify(SpatialFeatureType featureType);

		/// <summary>
		/// Updates the project metadata
		/// </summary>
		/// <param name="projectInfo">the project metadata</param>
		void Update(ProjectInfo projectInfo);
		#endregion Modify

		#region Remove
		/// <summary>
		/// Removes a spatial feature type.
		/// </summary>
		/// <param name="featureLayer">the spatial feature type to remove</param>
		void Remove(SpatialFeatureType featureLayer);

		/// <summary>
		/// Removes a spatial feature.
		/// </summary>
		/// <param name="feature">the spatial feature to remove</param>
		/// <exception cref="ArgumentNullException">if feature is null</exception>
		void Remove(SpatialFeature feature);

		/// <summary>
		/// Removes a feature attribute from the feature it is associated with.
		/// </summary>
		/// <param name="attribute">the attribute to remove</param>
		/// <exception cref="ArgumentNullException">if attribute is null</exception>
		void Remove(FeatureAttribute attribute);

		/// <summary>
		/// Removes a feature label from a spatial feature.
		/// </summary>
		/// <param name="featureLabel">the feature label to remove</param>
		void Remove(FeatureLabel featureLabel);

		/// <summary>
		/// Removes symbol settings
		/// </summary>
		/// <param name="symbolSettings">symbol settings to remove</param>
		void Remove(SymbolSettings symbolSettings);
		#endregion Remove
	}
}
