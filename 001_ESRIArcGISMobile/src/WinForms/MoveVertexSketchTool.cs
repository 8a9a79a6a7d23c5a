using System;
using System.Windows.Forms;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.Properties;

namespace ESRI.ArcGIS.Mobile.WinForms
{
  /// <summary>
  /// Specifies the move vertex sketch action.
  /// </summary>
  public class MoveVertexSketchTool : SketchTool
  {
    /// <summary>
    /// Represents the status of the an sketch action when it has <see cref="SketchTool.SketchGraphicLayer">captured a Vertex</see> as part of its sketch.
    /// </summary>
    public const int VertexCaptured = 1400;

    private bool _dragging;
    private bool _isMouseDown;

    /// <summary>
    /// -1 means no vertex is captured; both indices are set and reset together.
    /// </summary>
    private int _partIndex = -1;
    private int _vertexIndex = -1;

    /// <summary>
    /// Initializes a new instance of the <see cref="MoveVertexSketchTool"/> class.
    /// </summary>
    public MoveVertexSketchTool()
      : base(Resources.MoveVertexSketchTool)
    {
    }

    /// <summary>
    /// Moves the current coordinate of the sketch geometry, chosen in OnEnterOrClick, to the
    /// feedback position.
    /// </summary>
    private void MoveVertex()
    {
      if (!_dragging)
      {
        return;
      }
      if (SketchGraphicLayer.Geometry == null)
      {
        return;
      }
      SketchGraphicLayer.Geometry.MoveCurrentCoordinate(FeedbackCoordinate);
      OnStatusChanged(Completed);
    }

    /// <summary>
    /// Ends a drag and turns snapping off. Current part and vertex on the geometry are set back to
    /// -1 only when the tool is valid and has geometry; otherwise only the local flag changes.
    /// </summary>
    private void ResetDragging()
    {
      _dragging = false;
      UseSnappingEnvironment = false;
      if (!IsValid)
      {
        return;
      }
      if (SketchGraphicLayer.Geometry == null)
      {
        return;
      }
      SketchGraphicLayer.Geometry.CurrentPartIndex = _partIndex = -1;
      SketchGraphicLayer.Geometry.CurrentCoordinateIndex = _vertexIndex = -1;
    }

    #region Overrides

    /// <summary>
    /// Gets or sets a value indicating whether the <see cref="SketchTool" /> can draw feedback when in <see cref="SketchTool.Sketching">SketchMode.Sketching</see> mode.
    /// </summary>
    /// <value>
    /// <c>true</c> if the Sketch can draw feedback; otherwise, <c>false</c>.
    /// </value>
    protected override bool CanDrawFeedback
    {
      get
      {
        return base.CanDrawFeedback;
      }
      set
      {
        // Any change to feedback drawing drops an ongoing drag first so no vertex stays captured.
        ResetDragging();
        base.CanDrawFeedback = value;
      }
    }

    /// <summary>
    /// Raises the <see cref="E:MapMouseDown"/> event.
    /// </summary>
    /// <param name="e">The <see cref="ESRI.ArcGIS.Mobile.WinForms.MapMouseEventArgs"/> instance containing the event data.</param>
    protected override void OnMapMouseDown(MapMouseEventArgs e)
    {
      if (!IsValid)
      {
        return;
      }
      if (SketchGraphicLayer.Geometry == null)
      {
        return;
      }
      if (e.Button != MouseButtons.Left)
      {
        return;
      }
      _isMouseDown = true;
      FeedbackCoordinate = e.MapCoordinate;
      InvalidateMap();
    }

    /// <summary>
    /// Raises the <see cref="E:MapMouseMove"/> event.
    /// </summary>
    /// <param name="e">The <see cref="ESRI.ArcGIS.Mobile.WinForms.MapMouseEventArgs"/> instance containing the event data.</param>
    protected override void OnMapMouseMove(MapMouseEventArgs e)
    {
      if (!IsValid)
      {
        return;
      }
      FeedbackCoordinate = e.MapCoordinate;
      if (!_dragging)
      {
        // Throwaway indices: hovering only snaps the feedback position and must not change the
        // captured vertex.
        int pi = -1;
        int vi = -1;
        SnapToNearestVertex(FeedbackCoordinate, ref pi, ref vi);
      }
      InvalidateMap();
    }

    /// <summary>
    /// Raises the <see cref="E:MapMouseUp"/> event.
    /// </summary>
    /// <param name="e">The <see cref="ESRI.ArcGIS.Mobile.WinForms.MapMouseEventArgs"/> instance containing the event data.</param>
    protected override void OnMapMouseUp(MapMouseEventArgs e)
    {
      if (!IsValid)
      {
        return;
      }
      if (SketchGraphicLayer.Geometry == null)
      {
        return;
      }
      if (!_isMouseDown)
      {
        return;
      }
      if (e.Button != MouseButtons.Left)
      {
        return;
      }
      // One click or Enter toggles the state: the first captures the nearest vertex, the second
      // drops it at the feedback position.
      OnEnterOrClick();
      _isMouseDown = false;
    }

    /// <summary>
    /// Called when enter or mouse click.
    /// </summary>
    private void OnEnterOrClick()
    {
      if (!_dragging)
      {
        SnapToNearestVertex(FeedbackCoordinate, ref _partIndex, ref _vertexIndex);
        if (SketchGraphicLayer.Geometry != null)
        {
          // The snap result is written to the geometry even when it misses (-1), which clears any
          // current vertex.
          SketchGraphicLayer.Geometry.CurrentPartIndex = _partIndex;
          SketchGraphicLayer.Geometry.CurrentCoordinateIndex = _vertexIndex;
        }
        if (_partIndex < 0 || _vertexIndex < 0)
        {
          return;
        }
        _dragging = true;
        // Snapping is turned on only while a vertex is being dragged.
        UseSnappingEnvironment = true;
        OnStatusChanged(VertexCaptured);
      }
      else
      {
        MoveVertex();
        ResetDragging();
      }
    }

    /// <summary>
    /// Raises the <see cref="E:MapKeyDown"/> event.
    /// </summary>
    /// <param name="e">The <see cref="System.Windows.Forms.KeyEventArgs"/> instance containing the event data.</param>
    protected override void OnMapKeyDown(KeyEventArgs e)
    {
      if (!IsValid)
      {
        return;
      }
      if (SketchGraphicLayer.Geometry == null)
      {
        return;
      }
      // Only Enter is handled here; other keys go to the base handler.
      if (e.KeyCode != Keys.Enter)
      {
        base.OnMapKeyDown(e);
        return;
      }
      OnEnterOrClick();
    }

    /// <summary>
    /// Raises the <see cref="E:MapPaint" /> event.
    /// </summary>
    /// <param name="e">The <see cref="ESRI.ArcGIS.Mobile.WinForms.MapPaintEventArgs"/> instance containing the event data.</param>
    protected override void OnMapPaint(MapPaintEventArgs e)
    {
      if (!Map.IsInitialized)
      {
        return;
      }
      if (!Active)
      {
        return;
      }
      DrawFeedback(e, _dragging);
    }

    /// <summary>
    /// Gets the first anchor coordinate ignoring geometry type.
    /// </summary>
    /// <returns>The first anchor coordiate.</returns>
    protected override Coordinate GetFirstAnchorCoordinate()
    {
      if (Geometry.CurrentPart == null || Geometry.CurrentPart.Count == 0)
      {
        return null;
      }
      if (Geometry.CurrentCoordinateIndex < 0)
      {
        // With no current vertex, the last coordinate of the part becomes current; this changes
        // the geometry's state as a side effect.
        Geometry.CurrentCoordinateIndex = Geometry.CurrentPart.Count - 1;
      }
      switch (Geometry.GeometryType)
      {
        case GeometryType.Point:
        case GeometryType.Multipoint:
          return Geometry.CurrentPart[Geometry.CurrentCoordinateIndex];
        case GeometryType.Polyline:
          if (Geometry.CurrentPart.Count < 2)
          {
            return null;
          }
          // The first vertex of a polyline has no previous neighbour.
          if (Geometry.CurrentCoordinateIndex == 0)
          {
            return null;
          }
          return Geometry.CurrentPart[Geometry.CurrentCoordinateIndex - 1];
        case GeometryType.Polygon:
          if (Geometry.CurrentPart.Count < 3)
          {
            return null;
          }
          if (Geometry.CurrentCoordinateIndex == 0)
          {
            // At index 0 of a polygon part, the previous vertex is Count - 2, skipping the last
            // coordinate. For a part of 5 coordinates that is index 3.
            return Geometry.CurrentPart[Geometry.CurrentPart.Count - 2];
          }
          return Geometry.CurrentPart[Geometry.CurrentCoordinateIndex - 1];
        default:
          return null;
      }
    }

    /// <summary>
    /// Gets the second anchor coordinate ignoring geometry type.
    /// </summary>
    /// <returns>The second anchor coordiate.</returns>
    protected override Coordinate GetSecondAnchorCoordinate()
    {
      if (Geometry.GeometryType == GeometryType.Multipoint || Geometry.GeometryType == GeometryType.Point)
      {
        return null;
      }
      if (Geometry.CurrentPart == null || Geometry.CurrentPart.Count == 0)
      {
        return null;
      }
      if (Geometry.CurrentCoordinateIndex < 0)
      {
        Geometry.CurrentCoordinateIndex = Geometry.CurrentPart.Count - 1;
      }
      switch (Geometry.GeometryType)
      {
        case GeometryType.Polyline:
          if (Geometry.CurrentPart.Count < 2)
          {
            return null;
          }
          // The last vertex of a polyline has no next neighbour.
          if (Geometry.CurrentCoordinateIndex == Geometry.CurrentPart.Count - 1)
          {
            return null;
          }
          return Geometry.CurrentPart[Geometry.CurrentCoordinateIndex + 1];
        case GeometryType.Polygon:
           if (Geometry.CurrentPart.Count < 3)
          {
            return null;
          }
           // At the last coordinate of a polygon part, the next vertex is index 1, skipping the
           // first coordinate, mirroring the previous-vertex rule of the first anchor.
           if (Geometry.CurrentCoordinateIndex >= Geometry.CurrentPart.Count - 1)
           {
             return Geometry.CurrentPart[1];
           }
           return Geometry.CurrentPart[Geometry.CurrentCoordinateIndex + 1];
        default:
          return null;
      }
    }
    #endregion
  }
}
