/*
 * Draws one named extra geometry for each spatial feature, taking it from the feature's
 * GeometryAttribute called GeometryName, and keeps a link to the feature layer it belongs to. New
 * graphics get their symbol settings from storage. Label positions come from a reserved attribute
 * for each geometry name. When that attribute is missing, a position is computed from the
 * graphic's geometry and saved, so later calls reuse it. GeometryBridge converts between runtime
 * and mobile SDK geometries in both directions.
 */
using System;
using ESRI.ArcGIS.Client.Tasks;
using SELVEREN.Aspect.ArcGIS;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Desktop.ViewModels;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.Symbology;
using SELVEREN.Common.Logging;

namespace SELVEREN.Aspect.Desktop.ArcGIS {
  public class AttachedGeometryLayer : LabeledLayer {
    private readonly int _labelXOffset;
    private readonly int _labelYOffset;
    private readonly string _layerName;

    public AttachedGeometryLayer( SpatialFeatureLayer featureLayer, LayerKey layerKey, GeometryType geometryType,
      IProjectStorage storage, string geometryName, int labelXOffset, int labelYOffset )
      : base( layerKey, geometryType, storage ) {
      // An empty name is rejected too, because the name goes into the layer name, the layer ID and
      // the stored attribute names.
      if( string.IsNullOrEmpty( geometryName ) ) {
        throw new ArgumentNullException( "geometryName" );
      }

      this.GeometryName = geometryName;
      _labelXOffset = labelXOffset;
      _labelYOffset = labelYOffset;
      // The display name joins the owning layer's name and the geometry name with a space, so
      // "Hydrant" and "Area" give "Hydrant Area".
      _layerName = string.Format( "{0} {1}", layerKey.LayerName, geometryName );
      this.ID = LayerHelper.GetLayerId( this.LayerKey, geometryName );
      this.FeatureLayer = featureLayer;
    }

    public override string LayerName { get { return _layerName; } }

    public SpatialFeatureLayer FeatureLayer { get; private set; }

    public string GeometryName { get; private set; }

    /// <summary>
    /// Uses the stored label point when there is one; otherwise it derives a point from the graphic
    /// and saves it. The label's Location is set as a side effect, and the method returns null when
    /// neither source gives a point.
    /// </summary>
    public override ESRI.ArcGIS.Client.Geometry.MapPoint GetLabelPosition( SpatialFeature spatialFeature, FeatureLabel label ) {
      ESRI.ArcGIS.Client.Geometry.MapPoint labelPosition = null;

      GeometryAttribute positionAttribute = null;
      string labelPositionName = ReservedAttributes.GetAttachedLabelPositionName( this.GeometryName );

      if( this.LayerKey.LayerName.Contains( "Valve" ) ) {
        // We were storing the a Label Position for the valve.  We will no longer do that.
        // Look for the Label Position and remove it.
        if( !this.LayerKey.LayerName.Contains( "Box" ) ) {
          positionAttribute = Storage.GetAttributeByName<GeometryAttribute>( spatialFeature.Key, "Label Position" );
          if( positionAttribute != null ) {
            Storage.Remove( positionAttribute );
          }
        }
      }

      positionAttribute = Storage.GetAttributeByName<GeometryAttribute>( spatialFeature.Key, labelPositionName );

      if( (positionAttribute != null) && (positionAttribute.Value != null) ) {
        ESRI.ArcGIS.Client.Geometry.MapPoint arcGeom =
          GeometryBridge.ToArcGISRuntime( positionAttribute.Value ) as ESRI.ArcGIS.Client.Geometry.MapPoint;
        // A stored geometry that isn't a point is ignored, which leaves labelPosition null so the
        // label is not moved.
        if( arcGeom != null ) {
          labelPosition = arcGeom;
        }
      } else {
        FeatureOwnedGraphic attachedGraphic = this.FindOrCreateGraphic( spatialFeature );
        if( (attachedGraphic != null) && (attachedGraphic.Geometry != null) ) {
          labelPosition = LabelGraphic.GetLabelPosition( attachedGraphic.Geometry );
          // save the position in the Storage
          if( positionAttribute == null ) {
            ESRI.ArcGIS.Mobile.Geometries.Geometry labelGeom = GeometryBridge.ToMobileSdk( labelPosition );
            positionAttribute = new GeometryAttribute( labelPositionName, labelGeom );
            Storage.Add( spatialFeature, positionAttribute );
          } else {
            positionAttribute.Value = GeometryBridge.ToMobileSdk( labelPosition );
            Storage.Modify( positionAttribute );
          }
        }
      }

      if( labelPosition != null ) {
        label.Location = GeometryBridge.ToMobileSdk( labelPosition );
      }

      return labelPosition;
    }

    /// <summary>
    /// Returns null when no graphic is registered under the key, and also when the registered
    /// graphic isn't an AttachedGeometryGraphic.
    /// </summary>
    public AttachedGeometryGraphic FindGraphic( Key key ) {
      if( this.AllGraphics.ContainsKey( key ) ) {
        return this.AllGraphics[key] as AttachedGeometryGraphic;
      }

      return null;
    }

    protected override LabelsLayer GetLabelsLayer() {
      return new LabelsLayer( this, Storage, _labelXOffset, _labelYOffset );
    }

    /// <summary>
    /// Returns null when the feature has no attribute named GeometryName or that attribute's value
    /// is null. Otherwise it builds the graphic and applies its symbol settings, passing null
    /// settings when the attribute has no settings key.
    /// </summary>
    protected override FeatureOwnedGraphic GetNewGraphic( SpatialFeature spatialFeature ) {
      AttachedGeometryGraphic attachedGraphic = null;

      GeometryAttribute geomAttr =
        Storage.GetAttributeByName<GeometryAttribute>( spatialFeature.Key, GeometryName );
      if( (geomAttr != null) && (geomAttr.Value != null) ) {

        attachedGraphic = new AttachedGeometryGraphic( spatialFeature, GeometryBridge.ToArcGISRuntime( geomAttr.Value ), geomAttr.GeometryType, this.GeometryName, base.ID );
        SymbolSettings settings = null;
        if( geomAttr.SymbolSettingsKey != Key.Empty ) {
          settings = Storage.GetSymbolSettings( geomAttr.SymbolSettingsKey );
        }
        attachedGraphic.LoadSymbolSettings( settings );
      }

      return attachedGraphic;
    }
  }
}
