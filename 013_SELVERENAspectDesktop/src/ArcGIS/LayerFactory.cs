/*
 * Builds map layers and their display symbols for the desktop map. Basemap layers are chosen by
 * enum, either as an online tiled service or a Bing tile layer. A feature layer first resolves its
 * symbol settings from the project storage, the part catalog or random defaults. Those settings
 * are then turned into a renderable symbol with label offsets, and a loaded SpatialFeatureLayer is
 * wrapped in a MultiLayer. The settings lookups write back: when a type has no stored settings,
 * random ones are stored and the owning type is pointed at them, so later lookups return the same
 * look. Several methods resolve the project manager, catalog manager and icon reader from
 * App.Kernel, so the kernel and a current project must exist before they are called.
 */
using System;
using System.Drawing;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using ESRI.ArcGIS.Client;
using ESRI.ArcGIS.Client.Bing;
using ESRI.ArcGIS.Client.Symbols;
using ESRI.ArcGIS.Mobile.Geometries;
using SELVEREN.Aspect.CAD;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.Symbology;
using SELVEREN.Aspect.ArcGIS;
using Ninject;

namespace SELVEREN.Aspect.Desktop.ArcGIS
{
    public static class LayerFactory
	{
        /// <summary>
        /// Extra pixels added to the leftward label shift for simple markers, on top of half the
        /// marker size.
        /// </summary>
        private const int LabelPadding = 2;

        /// <summary>
        /// Maps a basemap choice to a tiled service layer; the ID string becomes the layer's
        /// identity on the map.
        /// </summary>
        public static TiledMapServiceLayer GetArcGISOnlineLayer(BasemapImagery basemapImagery)
        {
            switch (basemapImagery)
            {
                case BasemapImagery.Street:
                    return new ArcGISTiledMapServiceLayer { Url = BasemapUrl.WorldStreetmap, ID = "World Streetmap (ArcGIS Online)" };
                case BasemapImagery.Topography:
                    return new ArcGISTiledMapServiceLayer { Url = BasemapUrl.WorldTopography, ID = "World Topography (ArcGIS Online)" };
                case BasemapImagery.WorldImagery:
                    return new ArcGISTiledMapServiceLayer { Url = BasemapUrl.WorldImagery, ID = "World Imagery (ArcGIS Online)" };
                // Any enum value not listed yields null, so callers must check the result before
                // adding it to a map.
                default:
                    return null;
            }
        }

        /// <summary>
        /// The key is passed as the tile layer's token; the ID is set from the switch below.
        /// </summary>
        public static TiledMapServiceLayer GetBingMapLayer(TileLayer.LayerType layerType, string key)
        {
            string layerName = string.Empty;

            // A layer type not listed leaves layerName empty, and the layer is still created with
            // an empty ID.
            switch (layerType)
            {
                case ESRI.ArcGIS.Client.Bing.TileLayer.LayerType.Road:
                    layerName = "Bing Road";
                    break;
                case ESRI.ArcGIS.Client.Bing.TileLayer.LayerType.Aerial:
                    layerName = "Bing Aerial";
                    break;
                case ESRI.ArcGIS.Client.Bing.TileLayer.LayerType.AerialWithLabels:
                    layerName = "Bing Hybrid";
                    break;
            }

            var bingLayer = new TileLayer
                                {
                                    ID = layerName,
                                    Token = key,
                                    LayerStyle = layerType,
                                    Culture = CultureInfo.CurrentUICulture
                                };

            return bingLayer;
        }

    	/// <summary>
    	/// Convenience overload that takes the storage from the current project through the kernel.
    	/// </summary>
    	public static MultiLayer GetFeaturesLayer(LayerKey layerKey, GeometryType geometryType, bool isTempLayer)
        {
            IProjectStorage storage = App.Kernel.Get<ProjectManager>().CurrentProject.Storage;
            return GetFeaturesLayer(layerKey, geometryType, isTempLayer, storage);
        }

		/// <summary>
		/// Settings are resolved in a fixed order. Temporary layers look only at the catalog, and
		/// other layers look at the project first. When that gives null, the catalog is tried, and
		/// then random settings are used, which are not stored. The catalog lookup returns null
		/// only when the kernel is missing or the catalog lacks the part type. Without a usable
		/// catalog it already returns random point settings, so the random branch here is rarely
		/// reached.
		/// </summary>
		public static MultiLayer GetFeaturesLayer(LayerKey layerKey, GeometryType geometryType, bool isTempLayer, IProjectStorage storage)
		{
            SymbolSettings symbolSettings = isTempLayer ?
                GetSymbolSettingsForCatalog(layerKey) :
				GetSymbolSettingsForProject(layerKey, storage);
            if (symbolSettings == null)
            {
                symbolSettings = GetSymbolSettingsForCatalog(layerKey);
            }

            if (symbolSettings == null)
            {
                symbolSettings = GetRandomSymbolSettings(geometryType);
            }

            // Get the symbol for the layer
            Symbol symbol = GetSymbolFromSymbolSettings(symbolSettings, geometryType);

            // Translates the application's geometry enum to the client library's enum; any other
            // value stays Point.
            var layerType = ESRI.ArcGIS.Client.Tasks.GeometryType.Point;
            switch (geometryType)
            {
                case GeometryType.Point:
                    layerType = ESRI.ArcGIS.Client.Tasks.GeometryType.Point;
                    break;
                case GeometryType.Polyline:
                    layerType = ESRI.ArcGIS.Client.Tasks.GeometryType.Polyline;
                    break;
                case GeometryType.Polygon:
                    layerType = ESRI.ArcGIS.Client.Tasks.GeometryType.Polygon;
                    break;
            }

            // Label offsets come from the built symbol so labels sit beside its glyph; Load runs
            // before the layer is wrapped.
            var layer = new SpatialFeatureLayer(layerKey, layerType, storage, symbol, GetLabelXOffset(symbol), GetLabelYOffset(symbol));
            layer.Load();
            var featureLayer = new MultiLayer(layer);
            return featureLayer;
		}

	    /// <summary>
	    /// Shifts labels left by the symbol's visual half-width. A picture marker always gives -10,
	    /// and a line gives minus its width truncated (Width 2.0 gives -2). A simple marker gives
	    /// minus half its size plus padding: Size 16 gives -(8+2) = -10, and Size 15 gives 7.5,
	    /// truncated to 7, so -9. Fill and other symbols give 0.
	    /// </summary>
	    private static int GetLabelXOffset(Symbol symbol)
	    {
            // Picture markers are tested before simple markers, so each symbol matches exactly one
            // branch.
            if (symbol is PictureMarkerSymbol)
            {
                return -10;
            }
            if (symbol is SimpleLineSymbol)
            {
	            var lineSymbol = ((SimpleLineSymbol)symbol);
                return -(int)lineSymbol.Width;
            }
            if (symbol is SimpleMarkerSymbol)
            {
				SimpleMarkerSymbol markerSymbol = ((SimpleMarkerSymbol)symbol);
	            return -((int)(markerSymbol.Size / 2) + LabelPadding);
            }
	        return 0;
	    }

        /// <summary>
        /// Shifts labels down by half the marker height. A picture marker gives 10, and a simple
        /// marker casts its size to int before the integer division, so Size 16 gives 8 and Size 15
        /// gives 7. Lines, fills and other symbols give 0.
        /// </summary>
        private static int GetLabelYOffset(Symbol symbol)
        {
            if (symbol is PictureMarkerSymbol)
            {
                return 10;
            }
            if (symbol is SimpleMarkerSymbol)
            {
                var markerSymbol = ((SimpleMarkerSymbol)symbol);
                return (int)markerSymbol.Size / 2;
            }
            return 0;
        }

        /// <summary>
        /// Returns a random symbol when the key is empty or the project holds no settings for it.
        /// Nothing is stored, so each such call can produce a different colour.
        /// </summary>
        public static Symbol GetPartLayerSymbol(Key symbolSettingsKey, GeometryType geometryType)
        {
            if (symbolSettingsKey == Key.Empty)
            {
                return GetRandomSymbol(geometryType);
            }
        	IProjectStorage projectStorage = App.Kernel.Get<ProjectManager>().CurrentProject.Storage;
        	SymbolSettings symbolSettings = projectStorage.GetSymbolSettings(symbolSettingsKey);
        	if (symbolSettings == null)
        	{
        		return GetRandomSymbol(geometryType);
        	}
        	return GetSymbolFromSymbolSettings(symbolSettings, geometryType);
        }

        /// <summary>
        /// Reverse conversion that keeps only the fill colour, border colour and border thickness.
        /// Both brushes are cast to SolidColorBrush, so any other brush type throws
        /// InvalidCastException. The thickness is truncated, so 1.7 becomes 1.
        /// </summary>
        public static SymbolSettings GetPolygonSymbolSettingsFromSymbol(SimpleFillSymbol symbol)
        {
            if (symbol == null)
            {
                return null;
            }

            return new SymbolSettings
                       {
                           Fill = ((SolidColorBrush) symbol.Fill).Color.ToHexColorString(),
                           BorderColor = ((SolidColorBrush) symbol.BorderBrush).Color.ToHexColorString(),
                           BorderThickness = (int) symbol.BorderThickness
                       };
        }

        /// <summary>
        /// Builds a throwaway symbol with a random colour. A polygon gets a black 1-pixel border, a
        /// line is solid at width 2, and a point is a 16-pixel square with no control template. Any
        /// other geometry type throws.
        /// </summary>
        public static Symbol GetRandomSymbol(GeometryType geometryType)
        {
            switch (geometryType)
            {
                case GeometryType.Polygon:
                    var fillSymbol = new FillSymbol
                                         {
                                             Fill = new SolidColorBrush(ColorHelper.GetRandomColor()),
                                             BorderBrush = System.Windows.Media.Brushes.Black,
                                             BorderThickness = 1.0,
                                             ControlTemplate = Application.Current.Resources["PolygonMarkerTemplate"] as ControlTemplate
                                         };
                    return fillSymbol;
                case GeometryType.Polyline:
                    var lineSymbol = new SimpleLineSymbol
                                         {
                                             Color = new SolidColorBrush(ColorHelper.GetRandomColor()),
                                             Style = SimpleLineSymbol.LineStyle.Solid,
                                             Width = 2.0,							 
                                             ControlTemplate = Application.Current.Resources["PolylineMarkerTemplate"] as ControlTemplate
                                         };
                    return lineSymbol;
                case GeometryType.Point:
                    var markerSymbol = new SimpleMarkerSymbol
                                           {
                                               Color = new SolidColorBrush(ColorHelper.GetRandomColor()),
                                               Size = 16,
                                               Style = SimpleMarkerSymbol.SimpleMarkerStyle.Square
                                           };
                    return markerSymbol;
                default:
                    throw new InvalidOperationException("The specified geometry type is unsupported.");
            }
        }

        /// <summary>
        /// Starts from SymbolSettings.New() defaults. Only polylines get a thickness of 2 and a
        /// random border colour, because line symbols are drawn from BorderThickness and
        /// BorderColor rather than Fill.
        /// </summary>
        public static SymbolSettings GetRandomSymbolSettings(GeometryType geometryType)
        {
            SymbolSettings symbolSettings = SymbolSettings.New();
            switch (geometryType)
            {
                case GeometryType.Polyline:
                    symbolSettings.BorderThickness = 2;
                    symbolSettings.BorderColor = ColorHelper.GetRandomColorAsHexString();
            		break;
            }
            return symbolSettings;
        }

        /// <summary>
        /// Point settings pick an image source in priority order. A custom image comes first, then
        /// a standard icon when IconIndex is above 0, then a simple point with a border, rendered
        /// to a bitmap. With no image, a plain marker is built instead. Control templates are
        /// looked up only when Application.Current exists, so outside a running application the
        /// symbols carry null templates.
        /// </summary>
        public static Symbol GetSymbolFromSymbolSettings(SymbolSettings symbolSettings, GeometryType geometryType)
		{
			if (symbolSettings == null)
			{
				throw new ArgumentNullException("symbolSettings");
			}
        	ControlTemplate controlTemplate = null;

			switch (geometryType)
			{
				case GeometryType.Point:
                    Bitmap resizedImage = null;

                    if (symbolSettings.SymbolType == SymbolType.PointCustom)
                    {
                        // Override whatever index might be there, the image should be used instead
                        resizedImage = LegendIconMaker.GetResizedCustomImage(symbolSettings.UserDefinedImage.Image, symbolSettings.SymbolSize);
                    }
                    else if (symbolSettings.SymbolType == SymbolType.PointStandard && symbolSettings.IconIndex > 0)
				    {
                        // Get the real icon
                        resizedImage = App.Kernel.Get<IconPackReader>().GetIcon(IconType.Regular, symbolSettings.SymbolSize, symbolSettings.IconIndex);
				    }
				    else if (symbolSettings.SymbolType == SymbolType.PointSimple && symbolSettings.BorderThickness > 0)
				    {
				        resizedImage = LegendIconMaker.GetBitmapIcon(symbolSettings);
				    }

				    // A null image covers standard symbols with index 0, simple points with no
				    // border and any other symbol type.
				    if (resizedImage == null)
                    {
                        // No icon, so it must be a simple point
                        switch (symbolSettings.SimpleSymbolType)
                        {
                            case SimpleSymbolType.Circle:
                                if (Application.Current != null)
                                {
                                    controlTemplate = Application.Current.Resources["CircleMarkerTemplate"] as ControlTemplate;
                                }
                                var circleSymbol = new SimpleMarkerSymbol
                                {
                                    Color = new SolidColorBrush(ColorHelper.GetColorFromHexString(symbolSettings.Fill)),
                                    Size = LegendIconMaker.ConvertIconSizeToInt(symbolSettings.SymbolSize),
                                    Style = SimpleMarkerSymbol.SimpleMarkerStyle.Circle,
                                    ControlTemplate = controlTemplate
                                };						
                                return circleSymbol;
                            // Every simple symbol type other than Circle is drawn as a square.
                            default:
                                if (Application.Current != null)
                                {
                                    controlTemplate = Application.Current.Resources["PointMarkerTemplate"] as ControlTemplate;
                                }
                                var pointSymbol = new SimpleMarkerSymbol
                                {
                                    Color = new SolidColorBrush(ColorHelper.GetColorFromHexString(symbolSettings.Fill)),
                                    Size = LegendIconMaker.ConvertIconSizeToInt(symbolSettings.SymbolSize),
                                    Style = SimpleMarkerSymbol.SimpleMarkerStyle.Square,
                                    ControlTemplate = controlTemplate
                                };
                                return pointSymbol;
                        }
                    }

					// The System.Drawing bitmap is disposed once converted; the symbol keeps only
					// the BitmapSource.
					BitmapSource source = resizedImage.ToBitmapSource();
					resizedImage.Dispose();

					if (Application.Current != null)
					{
						controlTemplate = Application.Current.Resources["IconMarkerTemplate"] as ControlTemplate;
					}
					// The offsets are half the source size so the image is centred on the point; a
					// 32x32 source gives offsets of 16 and 16.
					var pictureMarkerSymbol = new PictureMarkerSymbol
					{
                        Source = source,
					    OffsetX = source.Width / 2,
                        OffsetY = source.Height / 2,
					    ControlTemplate = controlTemplate
					};
					return pictureMarkerSymbol;

				// Fill and border share one opacity derived from Transparency.
				case GeometryType.Polygon:
				    if (Application.Current != null)
				    {
				        controlTemplate = Application.Current.Resources["PolygonMarkerTemplate"] as ControlTemplate;
				    }
                    var polygonSymbol = new SimpleFillSymbol
                    {
                        Fill = new SolidColorBrush(ColorHelper.GetColorFromHexString(symbolSettings.Fill)) { Opacity = SymbolSettings.GetOpacity(symbolSettings.Transparency) },
                        BorderBrush = new SolidColorBrush(ColorHelper.GetColorFromHexString(symbolSettings.BorderColor)) { Opacity = SymbolSettings.GetOpacity(symbolSettings.Transparency) },
                        BorderThickness = symbolSettings.BorderThickness,
                        ControlTemplate = controlTemplate
                    };
                    return polygonSymbol;

                // Lines use BorderThickness as their width and BorderColor as their colour; Fill
                // is not used.
                case GeometryType.Polyline:
				    if (Application.Current != null)
				    {
				        controlTemplate = Application.Current.Resources["PolylineMarkerTemplate"] as ControlTemplate;
				    }
        			var lineSymbol = new SimpleLineSymbol
        			                 	{
											Width = symbolSettings.BorderThickness,
                                            Style = SimpleLineSymbol.LineStyle.Solid,
                                            Color = new SolidColorBrush(ColorHelper.GetColorFromHexString(symbolSettings.BorderColor)) { Opacity = SymbolSettings.GetOpacity(symbolSettings.Transparency) },
                                            ControlTemplate = controlTemplate
                                        };
        			return lineSymbol;
			}
			// Geometry types not handled above yield null.
			return null;
		}

        /// <summary>
        /// Returns null when the kernel is not set up, which lets GetFeaturesLayer fall through to
        /// random settings.
        /// </summary>
        public static SymbolSettings GetSymbolSettingsForCatalog(LayerKey layerKey)
        {
            if (App.Kernel == null)
            {
                return null;
            }
        	var manager = App.Kernel.Get<CatalogManager>();
            return GetSymbolSettingsForCatalog(layerKey, manager);
        }

        /// <summary>
        /// The default of Point is used only when no usable catalog exists. In that case random
        /// point settings are returned and not stored, whatever the layer's real geometry.
        /// </summary>
        public static SymbolSettings GetSymbolSettingsForCatalog(LayerKey layerKey, CatalogManager catalogManager)
        {
            var geometryType = GeometryType.Point;

            if (catalogManager.HasUsableCatalog(layerKey.CatalogId))
            {
                // Loading switches the manager's CurrentCatalog to this layer's catalog, which is
                // shared state seen by other callers of the manager.
                catalogManager.LoadPartCatalog(layerKey.CatalogId);
                ICatalogStorage catalogStorage = catalogManager.CurrentCatalog.Storage;

                CatalogFeatureType catalogFeatureType = catalogStorage.GetPartType(layerKey.LayerName);
                // A part type unknown to the catalog gives null, so the caller decides the
                // fallback.
                if (catalogFeatureType == null)
                {
                    return null;
                }

                SymbolSettings symbolSettings = null;
                if (catalogFeatureType.SymbolSettingsKey != Key.Empty)
                {
                    symbolSettings = catalogStorage.GetSymbolSettings(catalogFeatureType.SymbolSettingsKey);
                }

                // A missing key or a dangling key both end here. Random settings for the part's
                // geometry are added to the catalog. The settings' Key is read after Add, and the
                // part type is modified to reference it, so later calls reuse them.
                if (symbolSettings == null)
                {
                    symbolSettings = GetRandomSymbolSettings(catalogFeatureType.GeometryType);

                    catalogStorage.Add(symbolSettings);
                    catalogFeatureType.SymbolSettingsKey = symbolSettings.Key;
                    catalogStorage.Modify(catalogFeatureType);
                }

                return symbolSettings;
            }
        	return GetRandomSymbolSettings(geometryType);
        }

        /// <summary>
        /// Convenience overload that takes the storage from the current project through the kernel.
        /// </summary>
        public static SymbolSettings GetSymbolSettingsForProject(LayerKey layerKey)
        {
           IProjectStorage projectStorage = App.Kernel.Get<ProjectManager>().CurrentProject.Storage;
           return GetSymbolSettingsForProject(layerKey, projectStorage);
        }

        /// <summary>
        /// Returns null when the project has no feature type for the layer. When the catalog holds
        /// settings for the part, those win and are copied into the project on every call.
        /// Otherwise the project's own settings are used, or random ones are created and stored.
        /// </summary>
        public static SymbolSettings GetSymbolSettingsForProject(LayerKey layerKey, IProjectStorage projectStorage)
        {
            SpatialFeatureType spatialFeatureType = projectStorage.GetFeatureLayer(layerKey);
            if(spatialFeatureType==null)
            {
                return null;
            }
        	var catalogManager = App.Kernel.Get<CatalogManager>();

    		if (catalogManager.HasUsableCatalog(layerKey.CatalogId))
    		{
    			catalogManager.LoadPartCatalog(layerKey.CatalogId);
    			ICatalogStorage catalogStorage = catalogManager.CurrentCatalog.Storage;
    			var partType = catalogStorage.GetPartType(layerKey.LayerName);
    			if (partType != null)
    			{
    				if (partType.SymbolSettingsKey != Key.Empty)
    				{
    					SymbolSettings partSymbolSettings = catalogStorage.GetSymbolSettings(partType.SymbolSettingsKey);
    					if (partSymbolSettings != null)
    					{
    						// The project already references a settings record, so the catalog
    						// settings object takes that key and overwrites it. The object fetched
    						// from the catalog storage has its Key changed in place.
    						if (spatialFeatureType.SymbolSettingsKey != Key.Empty)
    						{
    							partSymbolSettings.Key = spatialFeatureType.SymbolSettingsKey;
    							projectStorage.Modify(partSymbolSettings);
    						}
    						else
    						{
    							// The catalog's key is cleared before Add, and the feature type
    							// then takes whatever key the settings carry after Add and is
    							// saved with it.
    							partSymbolSettings.Key = Key.Empty;
    							projectStorage.Add(partSymbolSettings);
    							spatialFeatureType.SymbolSettingsKey = partSymbolSettings.Key;
    							spatialFeatureType.Save(projectStorage);
    						}
    						return partSymbolSettings;
    					}
    				}
    			}
    		}
	
			// Reached when no catalog settings apply: there is no usable catalog, no part type, an
			// empty key or a missing record.
			SymbolSettings symbolSettings = null;
            if (spatialFeatureType.SymbolSettingsKey != Key.Empty)
            {
                symbolSettings = projectStorage.GetSymbolSettings(spatialFeatureType.SymbolSettingsKey);
            }

            // As in the catalog path, random settings are stored and linked so the layer keeps the
            // same look on later loads.
            if (symbolSettings == null)
            {
                symbolSettings = GetRandomSymbolSettings(spatialFeatureType.GeometryType);

                projectStorage.Add(symbolSettings);
                spatialFeatureType.SymbolSettingsKey = symbolSettings.Key;
                spatialFeatureType.Save(projectStorage);
            }

            return symbolSettings;
        }
	}
}
