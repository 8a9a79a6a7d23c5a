using ESRI.ArcGIS.Mobile.Geometries;
using System.Drawing;
using System.Windows.Forms;

namespace ESRI.ArcGIS.Mobile.Sketch
{
  /// <summary>
  /// Map action that sketches geometry; subclasses supply the two anchor coordinates.
  /// </summary>
  public abstract class SketchTool : MapActions.MapAction
  {
    public string SketchToolName { get; private set; }
    /// <summary>
    /// The two anchors are the coordinates used when drawing feedback.
    /// </summary>
    protected abstract Coordinate GetFirstAnchorCoordinate();
    protected abstract Coordinate GetSecondAnchorCoordinate();
    protected override void Dispose(bool disposing) { }
    /// <summary>
    /// Write-only, so only subclasses decide whether snapping is used.
    /// </summary>
    protected bool UseSnappingEnvironment { set { } }
    protected virtual bool CanDrawFeedback { set { } }
    protected void ResetFeedbackCoordinate() { }
    protected override void OnActiveChanged(bool isActive) { }
    protected override void OnSetMap(Map map) { }
    /// <summary>
    /// The fid and vertexIndex arguments are passed by ref and act as both input and output.
    /// </summary>
    protected void SnapToNearestVertex(Coordinate location, ref int fid, ref int vertexIndex) { }
    protected Coordinate FeedbackCoordinate { set { } }
    protected virtual void OnSketchSet(SketchGraphicLayer sketchGraphicLayer) { }
    /// <summary>
    /// Vertex and text feedback are switched separately by the two flags.
    /// </summary>
    protected void DrawFeedback(Display display, bool drawVertex, bool drawTextElement) { }
    public Symbol FeedbackLineSymbol { get; }
    public Symbol FeedbackPointSymbol { get; }
    public Font Font { set { } }
    public Color FeedbackTextColor { set { } }
    public Color FeedbackHaloColor { set { } }
    /// <summary>
    /// The private setter means only the tool assigns its sketch layer.
    /// </summary>
    public SketchGraphicLayer SketchGraphicLayer { get; private set; }
    protected void InvalidateMap() { }
    /// <summary>
    /// Overrides key handling, so map key presses reach the tool while it is active.
    /// </summary>
    protected override void OnMapKeyDown(KeyEventArgs args) { }
  }
}
