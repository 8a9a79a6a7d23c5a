using System;
using System.ComponentModel;
using ESRI.ArcGIS.Mobile.SpatialReferences;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile
{
  /// <summary>
  /// Hidden from the designer toolbox and bound to its designer type by name string.
  /// </summary>
  [DesignTimeVisible(false)]
  [DesignerAttribute(("ESRI.ArcGIS.Mobile.Designer.MapGraphicLayerDesigner, ESRI.ArcGIS.Mobile.Designer, "
    + "Culture=neutral"))]
  [Microsoft.CompactFramework.Design.DesktopCompatible(true)]
  public abstract class MapGraphicLayer : Component
  {
    /// <summary>
    /// Each layer must draw itself onto the given Display.
    /// </summary>
    protected internal abstract void Draw(Display display);
    /// <summary>
    /// Designer metadata only; it has no effect at run time.
    /// </summary>
    [Category("MapGraphicLayer")]
    [Description("Gets or sets the MapGraphicLayer name.")]
    public string LayerName { set { } }
    /// <summary>
    /// Hidden from the property grid and not serialized, because the owning Map assigns it.
    /// </summary>
    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public Map Map { get; internal set; }
    [Category("MapGraphicLayer")]
    [Description("Indicates if the graphic layer should be rendered.")]
    public virtual bool Visible { set { } }
    /// <summary>
    /// Raises DataChanged for subclasses.
    /// </summary>
    protected void OnDataChanged(DataChangedEventArgs e) { }
    public event EventHandler<DataChangedEventArgs> DataChanged { add { } remove { } }
    /// <summary>
    /// Raises PropertyChanged with the property name given as a string.
    /// </summary>
    protected void OnPropertyChanged(string propertyName) { }
    public event PropertyChangedEventHandler PropertyChanged { add { } remove { } }
    /// <summary>
    /// Called before the Map changes and receives the new map.
    /// </summary>
    protected virtual void OnMapChanging(Map map) { }
  } 
}
