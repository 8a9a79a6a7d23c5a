namespace SELVEREN.Aspect.Mobile.ArcGIS
{
	using System;
	using System.Collections.Generic;
	using System.Drawing;
	using System.IO;
	using ESRI.ArcGIS.Mobile.DataProducts.RasterData;
	using ESRI.ArcGIS.Mobile.FeatureCaching;
	using ESRI.ArcGIS.Mobile.Geometries;

	using Ninject;

	using SELVEREN.Aspect.ArcGIS;
	using SELVEREN.Aspect.DataStorage;
	using SELVEREN.Aspect.Features;
	using SELVEREN.Aspect.Features.Attributes;
	using SELVEREN.Aspect.Features.Catalog;
	using SELVEREN.Aspect.Mobile.UI.Views;
	using SELVEREN.Aspect.Projects;
	using SELVEREN.Aspect.Symbology;

	/// <summary>
	/// Creates layers from the Aspect project, catalog, and preference data.
	/// </summary>
	public static class LayerFactory
	{
		private const float QvgaFontSize = 7f;
		private const float VgaFontSize = 6f;

		/// <summary>
		/// Creates the symbol for the specified attached geometry of a feature.
		/// </summary>
		/// <param name="feature">The feature that owns the geometry.</param>
		/// <param name="geometryName">The name of the geometry attribute.</param>
		/// <returns>Returns a symbol for line and polygon geometries, otherwise null.</returns>
		public static Symbol GetAttachedGeometrySymbol(SpatialFeature feature, string geometryName)
		{
			// Symbol settings and geometry are always read from the current project, so a project
			// must be open before this is called.
			ProjectStorage projectStorage = Runner.NinjectKernel.Get<ProjectManager>().CurrentProject.Storage;

			GeometryAttribute geometry = projectStorage.GetAttributeByName<GeometryAttribute>(feature.Key, geometryName);
			if (geometry == null)
			{
				throw new InvalidOperationException("The geometry object could not be found.");
			}

			// A geometry with its own symbol settings key uses the stored colours; otherwise a
			// random colour is chosen, so colours can differ every time this is called.
			if (geometry.SymbolSettingsKey != Key.Empty)
			{
				SymbolSettings symbolSettings = projectStorage.GetSymbolSettings(geometry.SymbolSettingsKey);

				// Only line and polygon geometries get a symbol; every other geometry type returns
				// null, both here and in the fallback below.
				switch (geometry.GeometryType)
				{
					case GeometryType.Polyline:
						return GetLineSymbol(symbolSettings);
					case GeometryType.Polygon:
						return GetSimpleFillSymbol(symbolSettings);
					default:
						return null;
				}
			}

			switch (geometry.GeometryType)
			{
				case GeometryType.Polyline:
					return GetLineSymbol();
				case GeometryType.Polygon:
					return GetSimpleFillSymbol();
				default:
					return null;
			}
		}

		/// <summary>
		/// Creates a random line symbol.
		/// </summary>
		/// <returns>Returns a line symbol with a random color and a border thickness of 1.</returns>
		private static LineSymbol GetLineSymbol()
		{
			Color randomColor = ColorHelper.GetRandomColor();
			return new LineSymbol(randomColor, 1.0f);
		}

		/// <summary>
		/// Creates a line symbol based on the specified Symbol settings.
		/// </summary>
		/// <param name="symbolSettings">The symbol settings to use to create the symbol.</param>
		/// <returns>Returns a new LineSymbol instance.</returns>
		public static LineSymbol GetLineSymbol(SymbolSettings symbolSettings)
		{
			if (symbolSettings == null)
			{
				throw new ArgumentNullException("symbolSettings");
			}

			Color borderColor = ColorHelper.GetColorFromHexString(symbolSettings.BorderColor);
			return new LineSymbol(borderColor, symbolSettings.BorderThickness);
		}

		/// <summary>
		/// Creates a simple fill symbol based on the Symbol settings.
		/// </summary>
		/// <param name="symbolSettings">The symbol settings to use to create the symbol.</param>
		/// <returns>Returns a new SimpleFillSymbol instance.</returns>
		public static SimpleFillSymbol GetSimpleFillSymbol(SymbolSettings symbolSettings)
		{
			if (symbolSettings == null)
			{
				throw new ArgumentNullException("symbolSettings");
			}

			Color fillColor = ColorHelper.GetColorFromHexString(symbolSettings.Fill);
			Color borderColor = ColorHelper.GetColorFromHexString(symbolSettings.BorderColor);

			return new SimpleFillSymbol(fillColor, borderColor, symbolSettings.BorderThickness);
		}

		/// <summary>
		/// Creates a random simple fill symbol.
		/// </summary>
		/// <returns>Returns a simple fill symbol with a random fill color and a black border of thickness 1.</returns>
		private static SimpleFillSymbol GetSimpleFillSymbol()
		{
			Color randomColor = ColorHelper.GetRandomColor();
			Color black = Color.Black;

			return new SimpleFillSymbol(randomColor, black, 1f);
		}

		/// <summary>
		/// Creates a Font object to be used with layers.
		/// </summary>
		/// <param name="resolution">The screen resolution.</param>
		/// <returns>Returns a new font object.</returns>
		public static Font GetLabelFont(Resolution resolution)
		{
			// QVGA uses the larger point size of 7 and every other resolution uses 6, so a new
			// resolution value falls back to 6.
			if (resolution == Resolution.QVGA)
			{
				return new Font(FontFamily.GenericSansSerif, QvgaFontSize, FontStyle.Bold);
			}
			else
			{
				return new Font(FontFamily.GenericSansSerif, VgaFontSize, FontStyle.Bold);
			}
		}

		/// <summary>
		/// Determines which layer to create for the feature part.
		/// </summary>
		/// <param name="layerKey">The key of the part to create a layer for.</param>
		/// <param name="geometryType">The geometry type of the part.</param>
		/// <param name="projectStorage">The project storage.</param>
		/// <param name="resolution">The screen resolution.</param>
		/// <returns>Returns null when the geometry type is not supported, otherwise returns a new FeatureLayer.</returns>
		public static FeatureLayer GetPartLayer(LayerKey layerKey, GeometryType geometryType, ProjectStorage projectStorage, Resolution resolution)
		{
			// If the project lookup returns null, random settings are used here without being
			// stored in the project.
			SymbolSettings symbolSettings = GetSymbolSettingsForProject(layerKey) ?? GetRandomSymbolSettings();

			FeatureLayer layer = null;

			switch (geometryType)
			{
				case GeometryType.Point:

					Bitmap icon = null;

					// Computed before the branches because the simple marker layer and the point
					// layer fallback both need it.
					int iconSize = ParseIconSize(symbolSettings.SymbolSize);

					if (symbolSettings.SymbolType == SymbolType.Custom)
					{
						icon = GetResizedCustomImage(symbolSettings.UserDefinedImage.Image, symbolSettings.SymbolSize);
					}
					else if (symbolSettings.SymbolType == SymbolType.Icon && symbolSettings.IconIndex > 0)
					{
						IconPackReader reader = Runner.NinjectKernel.Get<IconPackReader>();
						icon = reader.GetIcon(IconType.MapIcon, symbolSettings.SymbolSize, symbolSettings.IconIndex);
					}
					else if (symbolSettings.SymbolType == SymbolType.Simple && symbolSettings.BorderThickness > 0)
					{
						Color color = ColorHelper.GetColorFromHexString(symbolSettings.Fill);
						layer = new SimpleSymbolFeatureLayer(layerKey, GetLabelFont(resolution), projectStorage, color, iconSize, symbolSettings.SimpleSymbolType, symbolSettings.BorderThickness) { Name = layerKey.LayerName };
					}

					// An icon, whether custom or from the icon pack, replaces any layer built
					// above.
					if (icon != null)
					{
						layer = new IconFeatureLayer(layerKey, icon, GetLabelFont(resolution), projectStorage) { Name = layerKey.LayerName };
					}

					// not a ImageFeatureLayer or a SimpleSymbolFeatureLayer.
					// this includes self-drawn circles
					if (layer == null)
					{
						// Any simple symbol type other than Square is drawn as a circle.
						if (symbolSettings.SimpleSymbolType == SimpleSymbolType.Square)
						{
							layer = new PointFeatureLayer(
								layerKey,
								projectStorage,
								ColorHelper.GetColorFromHexString(symbolSettings.Fill),
								iconSize,
								SimpleMarkerStyle.Square,
								GetLabelFont(resolution))
							{ Name = layerKey.LayerName };
						}
						else
						{
							layer = new PointFeatureLayer(
								layerKey,
								projectStorage,
								ColorHelper.GetColorFromHexString(symbolSettings.Fill),
								iconSize,
								SimpleMarkerStyle.Circle,
								GetLabelFont(resolution))
							{ Name = layerKey.LayerName };
						}
					}

					break;
				case GeometryType.Polyline:
					Color lineColor = ColorHelper.GetColorFromHexString(symbolSettings.BorderColor);
					int strokeWidth = symbolSettings.BorderThickness;

					layer = new LineFeatureLayer(
						layerKey,
						strokeWidth,
						lineColor,
						GetLabelFont(resolution),
						projectStorage)
					{ Name = layerKey.LayerName };

					break;
				case GeometryType.Polygon:
					int borderWidth = symbolSettings.BorderThickness;
					Color borderColor = ColorHelper.GetColorFromHexString(symbolSettings.BorderColor);
					Color fillColor = ColorHelper.GetColorFromHexString(symbolSettings.Fill);

					layer = new PolygonFeatureLayer(layerKey, projectStorage, borderWidth, borderColor, fillColor, GetLabelFont(resolution)) { Name = layerKey.LayerName };

					break;
				default:
					// Unsupported geometry types return null before the saved layer settings are
					// read.
					return null;
			}

			// Saved visibility for features and labels is applied on top of the new layer's
			// defaults (labels shown), but only when settings exist for this layer id.
			layer.ShowLabels = true;
			LayerSettings layerSettings = LayerSettings.GetSettings(projectStorage, layer.LayerId);
			if (layerSettings != null)
			{
				layer.Visible = layerSettings.FeaturesVisible;
				layer.ShowLabels = layerSettings.LabelsVisible;
			}

			return layer;
		}

		/// <summary>
		/// Creates an icon with the specified image scaled based on the specified size. 
		/// </summary>
		/// <param name="image">The image to scale.</param>
		/// <param name="iconSize">The size of the new icon.</param>
		/// <returns>Returns a sized bitmap based on the specified image.</returns>
		public static Bitmap GetResizedCustomImage(Image image, IconSize iconSize)
		{
			// The icon is always square, for example Large gives 24 by 24, and the whole source
			// image is stretched to fit regardless of its aspect ratio.
			Bitmap icon = new Bitmap(ParseIconSize(iconSize), ParseIconSize(iconSize));
			using (Graphics g = Graphics.FromImage(icon))
			{
				// The bitmap is cleared to transparent first so that any transparent parts of the
				// source image stay transparent.
				g.Clear(Color.Transparent);
				int width = ParseIconSize(iconSize);
				int height = ParseIconSize(iconSize);
				g.DrawImage(image, new Rectangle(0, 0, width, height), new Rectangle(0, 0, image.Width, image.Height), GraphicsUnit.Pixel);
			}

			return icon;
		}

		/// <summary>
		/// Converts the enumerated IconSize type into its corresponding integer.
		/// </summary>
		/// <param name="value">The icon size to convert.</param>
		/// <returns>Returns an int that represents the value of the icon size.</returns>
		public static int ParseIconSize(this IconSize value)
		{
			switch (value)
			{
				case IconSize.Size16X16: return 16;
				// Medium gives 10, which is smaller than Small at 16. Unknown values fall back to
				// 16.
				case IconSize.Size10X10: return 10;
				case IconSize.Size24X24: return 24;
				case IconSize.Size48X48: return 48;
				default: return 16;
			}
		}

		/// <summary>
		/// Retrieves the symbol settings from Aspect project data store.
		/// </summary>
		/// <param name="layerKey">The key of the layer.</param>
		/// <returns>Returns the symbol settings for the layer key.</returns>
		public static SymbolSettings GetSymbolSettingsForProject(LayerKey layerKey)
		{
			ProjectManager projectManager = Runner.NinjectKernel.Get<ProjectManager>();
			ProjectStorage projectStorage = projectManager.CurrentProject.Storage;

			// Throws when the layer key has no feature type in the project, because the settings
			// that are resolved are saved back onto that feature type.
			SpatialFeatureType featureType = projectStorage.GetFeatureLayer(layerKey);
			if (featureType == null)
			{
				throw new InvalidOperationException(string.Format("The specified {0} does not exist in the project database.", SELVEREN.Aspect.Properties.Resources.MapObjectClassDisplayIdentifierLower));
			}

			SymbolSettings symbolSettings = null;
			if (featureType.SymbolSettingsKey != Key.Empty)
			{
				symbolSettings = projectStorage.GetSymbolSettings(featureType.SymbolSettingsKey);
			}

			// The lookup order is project settings, then catalog settings, then random settings.
			// Settings taken from the catalog or generated randomly are saved into the project, so
			// later calls return the same symbols.
			if (symbolSettings == null)
			{
				CatalogManager catalogManager = Runner.NinjectKernel.Get<CatalogManager>();

				if (catalogManager.HasUsableCatalog(layerKey.CatalogId))
				{
					catalogManager.LoadPartCatalog(layerKey.CatalogId);
					CatalogStorage catalogStorage = catalogManager.CurrentCatalog.Storage;

					CatalogFeatureType catalogFeatureType = catalogStorage.GetPartType(layerKey.LayerName);
					if ((catalogFeatureType != null))
					{
						if (catalogFeatureType.SymbolSettingsKey != Key.Empty)
						{
							SymbolSettings catalogSymbolSettings = catalogStorage.GetSymbolSettings(catalogFeatureType.SymbolSettingsKey);
							if (catalogSymbolSettings != null)
							{
								// A feature type whose key points to settings that could not be
								// read keeps that key, and the catalog settings overwrite the
								// record stored under it.
								if (featureType.SymbolSettingsKey != Key.Empty)
								{
									catalogSymbolSettings.Key = featureType.SymbolSettingsKey;
									projectStorage.Modify(catalogSymbolSettings);
								}
								else
								{
									// The key is set to Empty before Add, and the feature type
									// then takes catalog settings' Key after Add, so Add must give
									// the settings their project key.
									catalogSymbolSettings.Key = Key.Empty;
									projectStorage.Add(catalogSymbolSettings);
									featureType.SymbolSettingsKey = catalogSymbolSettings.Key;
									featureType.Save(projectStorage);
								}

								return catalogSymbolSettings;
							}
						}
					}
				}

				// Reached when there is no usable catalog, no part type, or no catalog symbol
				// settings.
				symbolSettings = GetRandomSymbolSettings();
				projectStorage.Add(symbolSettings);
				featureType.SymbolSettingsKey = symbolSettings.Key;
				featureType.Save(projectStorage);
			}

			return symbolSettings;
		}

		/// <summary>
		/// Retrieves symbol settings from existing catalogs.
		/// </summary>
		/// <param name="partTypeName">The name of the part type.</param>
		/// <param name="partTypeCatalogId">The id of the catalog holding the part type.</param>
		/// <returns>Returns null if feature type is null, returns new symbol settings within the specified catalog, and if there is no usable catalog, new symbol settings with random values.</returns>
		public static SymbolSettings GetSymbolSettingsForCatalog(string partTypeName, Guid partTypeCatalogId)
		{
			CatalogManager catalogManager = Runner.NinjectKernel.Get<CatalogManager>();
			if (catalogManager.HasUsableCatalog(partTypeCatalogId))
			{
				catalogManager.LoadPartCatalog(partTypeCatalogId);
				CatalogStorage catalogStorage = catalogManager.CurrentCatalog.Storage;

				CatalogFeatureType catalogFeatureType = catalogStorage.GetPartType(partTypeName);
				// Returns null, not random settings, when the catalog is usable but has no part
				// type by this name.
				if (catalogFeatureType == null)
				{
					return null;
				}

				SymbolSettings symbolSettings = null;
				if (catalogFeatureType.SymbolSettingsKey != Key.Empty)
				{
					symbolSettings = catalogStorage.GetSymbolSettings(catalogFeatureType.SymbolSettingsKey);
				}

				// Random settings are stored in the catalog and linked to the part type, so later
				// calls return the same settings.
				if (symbolSettings == null)
				{
					symbolSettings = GetRandomSymbolSettings();
					catalogStorage.Add(symbolSettings);
					catalogFeatureType.SymbolSettingsKey = symbolSettings.Key;
					catalogStorage.Modify(catalogFeatureType);
				}

				return symbolSettings;
			}
			else
			{
				// Settings created when no catalog is usable are never saved, so every call
				// returns new random values.
				return GetRandomSymbolSettings();
			}
		}

		/// <summary>
		/// Retrieves the cached basemap.
		/// </summary>
		/// <param name="projectId">The id of the project.</param>
		/// <param name="layerName">The name to give the layer.</param>
		/// <returns>Returns null if the basemap folder or its cache files do not exist, otherwise a new TileCacheMapLayer of the basemap.</returns>
		public static TileCacheMapLayer GetCachedBasemap(Guid projectId, string layerName)
		{
			SynchableItemLocatorService<ProjectInfo> itemLocator = new SynchableItemLocatorService<ProjectInfo>();
			string projectDirectoryPath = itemLocator.GetItemDirectoryPath(Locations.ActiveProjectDirectory, projectId);
			string basemapDirectoryPath = Path.Combine(projectDirectoryPath, Locations.BasemapFolderName);

			if (Directory.Exists(basemapDirectoryPath))
			{
				string confXmlPath = Path.Combine(basemapDirectoryPath, "conf.xml");
				string confCdiPath = Path.Combine(basemapDirectoryPath, "conf.cdi");
				string allLayerPath = Path.Combine(basemapDirectoryPath, "_alllayers");
				// All three items must exist in the basemap folder, the two conf files and the
				// _alllayers folder; if any is missing, null is returned and no layer is created.
				if (File.Exists(confXmlPath) && File.Exists(confCdiPath) && Directory.Exists(allLayerPath))
				{
					return new TileCacheMapLayer(basemapDirectoryPath) { Name = layerName };
				}
			}

			return null;
		}

		/// <summary>
		/// Provides attached geometry to the layer.
		/// </summary>
		/// <param name="featureLayer">The feature layer the geometry is attached to.</param>
		/// <param name="projectStorage">The project storage.</param>
		/// <param name="resolution">The screen resolution.</param>
		/// <returns>Returns a list of attached geometry layers, which may be empty.</returns>
		public static IList<AttachedGeometryLayer> GetAttachedGeometryLayers(FeatureLayer featureLayer, ProjectStorage projectStorage, Resolution resolution)
		{
			List<AttachedGeometryLayer> attachedGeometryLayers = new List<AttachedGeometryLayer>();

			string layerName = featureLayer.Name;
			// The layer name test is case-sensitive and looks for a substring: any name containing
			// Valve gets a Coverage polygon layer, unless the name also contains Box.
			if (layerName.Contains("Valve") && !layerName.Contains("Box"))
			{
				AttachedGeometryLayer boxLayer = new AttachedGeometryLayer(projectStorage, featureLayer, GeometryType.Polygon, "Coverage", GetLabelFont(resolution));
				// The geometry is loaded before the layer is returned, so callers get a layer that
				// is already filled.
				boxLayer.LoadAttachedGeometry();
				attachedGeometryLayers.Add(boxLayer);
			}

			return attachedGeometryLayers;
		}

		/// <summary>
		/// Provides a new instance of random symbol settings.
		/// </summary>
		/// <returns>Returns new symbol settings.</returns>
		public static SymbolSettings GetRandomSymbolSettings()
		{
			return SymbolSettings.New();
		}
	}
}
