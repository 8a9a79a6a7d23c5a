namespace ESRI.ArcGIS.Mobile.WinForms
{
  /// <summary>
  /// Provides data for the <see cref="MapSurface.MapPaint"/> event.
  /// </summary>
  public class MapPaintEventArgs : System.Windows.Forms.PaintEventArgs
  {
    /// <summary>
    /// Initializes a new instance of the <see cref="MapPaintEventArgs"/> class.
    /// </summary>
    /// <param name="mapSurface">The map surface.</param>
    /// <param name="clipRectangle">The clip rectangle.</param>
    public MapPaintEventArgs(MapSurface mapSurface, System.Drawing.Rectangle clipRectangle)
      : base(mapSurface.Graphics, clipRectangle)
    {
      MapSurface = mapSurface;
    }
    /// <summary>
    /// Wraps a standard paint event so map tools get a MapSurface drawing on the same Graphics and
    /// clip rectangle.
    /// </summary>
    internal MapPaintEventArgs(IMap map, System.Windows.Forms.PaintEventArgs e)
    : this(new MapSurface(map, e.Graphics), e.ClipRectangle)
    {
    }

    /// <summary>
    /// Gets the map surface.
    /// </summary>
    /// <value>The map surface.</value>
    public MapSurface MapSurface
    {
      get;
      private set;
    } 
  }
}
