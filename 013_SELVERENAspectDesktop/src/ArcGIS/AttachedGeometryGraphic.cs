using System;
using ESRI.ArcGIS.Client.Geometry;
using ESRI.ArcGIS.Client.Symbols;
using ESRI.ArcGIS.Mobile.Geometries;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Symbology;
using Geometry = ESRI.ArcGIS.Client.Geometry.Geometry;

namespace SELVEREN.Aspect.Desktop.ArcGIS
{
	/// <summary>
	/// Graphic that represents an attached geometry of a feature.
	/// </summary>
	public class AttachedGeometryGraphic : FeatureOwnedGraphic
	{
		private SymbolSettings _symbolSettings;

		/// <summary>
		/// Initializes a new instance.
		/// </summary>
		/// <param name="spatialFeature">Spatial feature this graphic represents.</param>
		/// <param name="geometry">ESRI geometry used for layer view.</param>
		/// <param name="geometryType">The type of geometry this graphic represents.</param>
		/// <param name="geometryName">Name of the geometry.</param>
		/// <param name="layerId">ID of the layer this graphic belongs to.</param>
		/// <exception cref="System.ArgumentNullException">Thrown if <paramref name="spatialFeature"/> is null.</exception>
		/// <exception cref="System.ArgumentNullException">Thrown if <paramref name="geometryName"/> is null or empty.</exception>
		public AttachedGeometryGraphic(SpatialFeature spatialFeature, Geometry geometry, GeometryType geometryType, string geometryName, string layerId)
			: base(spatialFeature)
		{
			// The base constructor has already run with spatialFeature by this point, so this
			// check only guards the rest of this constructor.
			if (spatialFeature == null)
			{
				throw new ArgumentNullException("spatialFeature");
			}

			if (string.IsNullOrEmpty(geometryName))
			{
				throw new ArgumentNullException("geometryName");
			}

			// Geometry keeps the value as passed, while CurrentGeometry below starts as a clone of
			// it, so edits to the current shape leave the original untouched.
			Geometry = geometry;
			GeometryType = geometryType;
			GeometryName = geometryName;
			LayerId = layerId;
			CurrentGeometry = Geometry.Clone(geometry);
		}

		/// <summary>
		/// The current geometry of the feature.
		/// </summary>
		public Geometry CurrentGeometry
		{
			get;
			set;
		}

		/// <summary>
		/// Name of the geometry this graphic represents.
		/// </summary>
		public string GeometryName { get; private set; }

		/// <summary>
		/// Type of geometry being represented.
		/// </summary>
		public GeometryType GeometryType { get; private set; }

		/// <summary>
		/// Layer ID that this graphic belongs to.
		/// </summary>
		public string LayerId { get; private set; }

		#region Public methods

		/// <summary>
		/// Gets this attached geometry's symbol settings.
		/// </summary>
		/// <returns>Symbol settings.</returns>
		public SymbolSettings GetSymbolSettings()
		{
			// A fill symbol is read back from the symbol; a point or line symbol cannot be, so the
			// settings it was last loaded from are returned.
			var fillSymbol = Symbol as SimpleFillSymbol;
			return fillSymbol != null ? LayerFactory.GetPolygonSymbolSettingsFromSymbol(fillSymbol) : _symbolSettings;
		}

		/// <summary>
		/// Loads the symbol information into this attached geometry.
		/// </summary>
		/// <param name="symbolSettings">Symbol settings.</param>
		public void LoadSymbolSettings(SymbolSettings symbolSettings)
		{
			// A null settings object is not an error; the graphic gets random settings suited to
			// its geometry type instead.
			if (symbolSettings == null)
			{
				symbolSettings = LayerFactory.GetRandomSymbolSettings(GeometryType);
			}

			_symbolSettings = symbolSettings;
			Symbol = LayerFactory.GetSymbolFromSymbolSettings(symbolSettings, GeometryType);
		}

		#endregion
	}
}
