using System;
using System.Collections.Generic;
using System.Windows.Forms;
using ESRI.ArcGIS.Mobile.FeatureCaching;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.Properties;

namespace ESRI.ArcGIS.Mobile.WinForms
{
    using QueryFilter = ESRI.ArcGIS.Mobile.FeatureCaching.QueryFilter;
    using Symbol = ESRI.ArcGIS.Mobile.FeatureCaching.Symbol;
  /// <summary>
  /// Provides a mechanism for selection actions, such as interactions with a cartography. 
  /// </summary>
  public class SelectionMapAction : MapAction
  {
    /// <summary>
    /// Represents the status of the an action when it is in the process of capturing a selection. This field is constant.
    /// </summary>
    public const int CapturingSelection = 1200;

    /// <summary>
    /// Alpha passed to Symbol.CreateColorWithTransparency for both the fill and the outline of the
    /// selection feedback symbol.
    /// </summary>
    private const int DefaultBrushTransparency = 50;
    private const int DefaultPenTransparency = 0;
    private const int DefaultPenWidth = 1;

    private IGeometry _filteringGeometry;
    private Envelope _feedbackEnvelope;
    private bool _isMouseDown;
    /// <summary>
    /// Side in pixels of the square searched around a clicked point; converted to map units only
    /// when the query runs.
    /// </summary>
    private int _pointSize = 6;
    private System.Drawing.Point _anchor = new System.Drawing.Point();
    private System.Drawing.Point _last = new System.Drawing.Point();
    private CoordinateCollection _filteringCoordinateCollection;
    private CompositeSymbol _feedbackSymbol;

    /// <summary>
    /// Initializes a new instance of the <see cref="SelectionMapAction"/> class.
    /// </summary>
    public SelectionMapAction() : base(true)
    {
      SelectionFeatureSources = new List<FeatureSource>();
      SelectionType = SelectionType.Envelope;
      GeometricRelationship = GeometricRelationshipType.Intersect;
      InitializeFeedbackSymbol();
    }
    
    /// <summary>
    /// Gets or sets the selection graphic layer.
    /// </summary>
    /// <value>The selection graphic layer.</value>
    public MapGraphicLayer SelectionGraphicLayer { get; set; }

    /// <summary>
    /// Gets or sets the square bounding box used for point selection tolerance (6 pixels by default).
    /// </summary>
    /// <value>The square bounding box used for point selection tolerance (6 pixels by default).</value>
    /// <exception cref="ArgumentOutOfRangeException">Thrown for values of <i>value</i> 
    /// less than 1.</exception>
    /// <remarks>
    /// <para>
    /// The <see cref="PointSelectionTolerance"/> property specifies the square of pixels used around
    /// the point upon which the user clicked to determine whether or not a feature
    /// is selected. If several features exist within this pixel tolerance, 
    /// they will all be selected. Therefore, utilizing a smaller selection tolerance
    /// will allow grouped point features to be selected more easily.
    /// </para>
    /// </remarks>
    public int PointSelectionTolerance
    {
      get { return _pointSize; }
      set
      {
        if (value < 1)
        {
          throw new ArgumentOutOfRangeException("value");
        }
        _pointSize = value;
      }
    }

    /// <summary>
    /// Gets the selected features.
    /// </summary>
    /// <value>The selected features.</value>
    public IList<FeatureDataTable> SelectedFeatures
    {
      get;
      private set;
    }

    /// <summary>
    /// Gets or sets the type of the selection.
    /// </summary>
    /// <value>The type of the selection.</value>
    public SelectionType SelectionType
    {
      get;
      set;
    }

    /// <summary>
    /// Reset and ShouldSerialize pairs are found by name by the Windows Forms designer, so Envelope
    /// is treated as the default and is not written out.
    /// </summary>
    private void ResetSelectionType()
    {
      SelectionType = SelectionType.Envelope;
    }
    
    private bool ShouldSerializeSelectionType()
    {
      return SelectionType != SelectionType.Envelope;
    }

    /// <summary>
    /// Gets or sets the geometric relationship.
    /// </summary>
    /// <value>The geometric relationship.</value>
    public GeometricRelationshipType GeometricRelationship
    {
      get; 
      set;
    }

    private void ResetGeometricRelationship()
    {
      GeometricRelationship = GeometricRelationshipType.Intersect;
    }
    /// <summary>
    /// Intersect is the default relationship, matching the constructor; the designer serializes
    /// only other values.
    /// </summary>
    private bool ShouldSerializeGeometricRelationship()
    {
      return GeometricRelationship != GeometricRelationshipType.Intersect;
    }

    /// <summary>
    /// Gets the selection feature sources.
    /// </summary>
    /// <value>The selection feature sources.</value>
    public IList<FeatureSource> SelectionFeatureSources
    {
      get; 
      private set;
    }

    private void InitializeFeedbackSymbol()
    {
      _feedbackSymbol = new CompositeSymbol(
        new FillSymbol(Symbol.CreateColorWithTransparency(System.Drawing.Color.Cyan, DefaultBrushTransparency)),
        new LineSymbol(Symbol.CreateColorWithTransparency(System.Drawing.Color.Cyan, DefaultBrushTransparency), DefaultPenWidth)
        );
    }

    #region Overrides
    /// <summary>
    /// Returns a <see cref="T:System.String"/> that represents the current <see cref="T:System.Object"/>.
    /// </summary>
    /// <returns>
    /// A <see cref="T:System.String"/> that represents the current <see cref="T:System.Object"/>.
    /// </returns>
    public override string ToString()
    {
      return "SelectionMapAction";
    }

    /// <summary>
    /// Releases unmanaged and - optionally - managed resources.
    /// </summary>
    /// <param name="disposing"><c>true</c> to release both managed and unmanaged resources; <c>false</c> to release only unmanaged resources.</param>
    protected override void Dispose(bool disposing)
    {
      try
      {
        if (disposing)
        {
          if (_feedbackSymbol != null)
          {
            _feedbackSymbol.Dispose();
          }
          _feedbackSymbol = null;
        }
      }
      finally
      {
        base.Dispose(disposing);
      }
    }

    /// <summary>
    /// Raises the <see cref="E:MapDoubleClick"/> event.
    /// </summary>
    /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
    protected override void OnMapDoubleClick(EventArgs e)
    {
      ProcessDoubleClick();
    }

    private void ProcessDoubleClick()
    {
      // A polygon is closed only by a double click during capture, and only once it has at least
      // three vertices; fewer leaves the sketch open.
      if (!Map.IsInitialized || !ActionInProgress)
      {
        return;
      }
      if (SelectionType != SelectionType.Polygon)
      {
        return;
      }
      if (_filteringCoordinateCollection == null)
      {
        return;
      }
      if (_filteringCoordinateCollection.Count == 0)
      {
        return;
      }
      if (_filteringCoordinateCollection.Count <= 2)
      {
        return;
      }
      // MakeShell runs before the Polygon is built so the ring handed to the query is closed.
      _filteringCoordinateCollection.MakeShell();
      _filteringGeometry = new Polygon(_filteringCoordinateCollection);
      SelectFeatures();
      Map.Invalidate();
      // Cleared after SelectFeatures so later moves and clicks do not extend a sketch that has
      // just been used.
      _isMouseDown = false;
    }

    /// <summary>
    /// Raises the <see cref="E:MapMouseDown"/> event.
    /// </summary>
    /// <param name="e">The <see cref="ESRI.ArcGIS.Mobile.WinForms.MapMouseEventArgs"/> instance containing the event data.</param>
    protected override void OnMapMouseDown(MapMouseEventArgs e)
    {
      if (!Map.IsInitialized)
      {
        return;
      }
      if (e.Button != MouseButtons.Left)
      {
        return;
      }
      // Any left press starts a capture; earlier geometry and feedback are dropped so the paint
      // handler never shows a stale box.
      ActionInProgress = true;

      _isMouseDown = true;
      _anchor.X = e.X;
      _anchor.Y = e.Y;
      _feedbackEnvelope = null;
      _filteringGeometry = null;
      OnStatusChanged(CapturingSelection);
    }

    /// <summary>
    /// Raises the <see cref="E:MapMouseMove"/> event.
    /// </summary>
    /// <param name="e">The <see cref="ESRI.ArcGIS.Mobile.WinForms.MapMouseEventArgs"/> instance containing the event data.</param>
    protected override void OnMapMouseMove(MapMouseEventArgs e)
    {
      if (!Map.IsInitialized)
      {
        return;
      }
      if (!ActionInProgress)
      {
        return;
      }
      if (!_isMouseDown)
      {
        return;
      }
      // In polygon mode the anchor follows the pointer, so the rubber-band line in
      // DrawSelectionPolygonFeedback runs from the anchor to the pointer instead of being pinned
      // to the press point.
      if (SelectionType == SelectionType.Polygon)
      {
        if (e.Button == MouseButtons.Left)
        {
          _anchor.X = e.X;
          _anchor.Y = e.Y;
        }
      }

      _last.X = e.X;
      _last.Y = e.Y;
      Map.Invalidate();
    }

    /// <summary>
    /// Raises the <see cref="E:MapMouseUp"/> event.
    /// </summary>
    /// <param name="e">The <see cref="ESRI.ArcGIS.Mobile.WinForms.MapMouseEventArgs"/> instance containing the event data.</param>
    protected override void OnMapMouseUp(MapMouseEventArgs e)
    {
      if (!Map.IsInitialized)
      {
        return;
      }
      if (!ActionInProgress)
      {
        return;
      }
      if (!_isMouseDown)
      {
        return;
      }

      switch (SelectionType)
      {
        case SelectionType.Point:
          {
            // Point selection keeps the bare map point here; SelectFeatures widens it into a
            // tolerance box.
            _filteringGeometry = new Point(e.MapCoordinate);
            break;
          }
        case SelectionType.Envelope:
          {
            _filteringCoordinateCollection = new CoordinateCollection();
            // With no rotation, screen axes match map axes, so two opposite corners give an
            // axis-aligned Envelope.
            if (Map.RotationAngle == 0)
            {
              _filteringCoordinateCollection.Add(Map.ToMap(_anchor));
              _filteringCoordinateCollection.Add(e.MapCoordinate);
              _filteringGeometry = new Envelope(_filteringCoordinateCollection);
            }
            else
            {
              // With rotation, the screen rectangle becomes a rotated shape in map space, so all
              // four screen corners are converted one by one and a Polygon is queried. For
              // example, anchor (10,40) and release (50,20) give corners (10,40), (10,20),
              // (50,20), (50,40).
              var minX = Math.Min(_anchor.X, e.X);
              var minY = Math.Min(_anchor.Y, e.Y);
              var maxX = Math.Max(_anchor.X, e.X);
              var maxY = Math.Max(_anchor.Y, e.Y);
              _filteringCoordinateCollection.Add(Map.ToMap(minX, maxY));
              _filteringCoordinateCollection.Add(Map.ToMap(minX, minY));
              _filteringCoordinateCollection.Add(Map.ToMap(maxX, minY));
              _filteringCoordinateCollection.Add(Map.ToMap(maxX, maxY));
              _filteringGeometry = new Polygon(_filteringCoordinateCollection);
            }
            break;
          }
        // Each release in polygon mode adds one vertex and returns early; the query waits for the
        // double click.
        case SelectionType.Polygon:
          {
            if (_filteringCoordinateCollection == null)
            {
              _filteringCoordinateCollection = new CoordinateCollection(e.MapCoordinate);
            }
            else
            {
              _filteringCoordinateCollection.Add(e.MapCoordinate);
            }
            return;
          }
      }
      SelectFeatures();
      Map.Invalidate();
      _isMouseDown = false;
    }

    /// <summary>
    /// Raises the <see cref="E:MapPaint"/> event.
    /// </summary>
    /// <param name="e">The <see cref="ESRI.ArcGIS.Mobile.WinForms.MapPaintEventArgs"/> instance containing the event data.</param>
    protected override void OnMapPaint(MapPaintEventArgs e)
    {
      if (!ActionInProgress)
      {
        return;
      }
      try
      {
        // Point mode has no drag feedback, so only Envelope and Polygon are drawn.
        switch (SelectionType)
        {
          case SelectionType.Envelope:
            {
              DrawSelectionEnvelopeFeedback(e.MapSurface);
              break;
            }
          case SelectionType.Polygon:
            {
              DrawSelectionPolygonFeedback(e.MapSurface);
              break;
            }
        }
      }
      finally
      {
        // Called in finally so the base paint still runs if the feedback drawing throws.
        base.OnMapPaint(e);
      }
    }

    #endregion 

    /// <summary>
    /// Replaces the previous results. The action always ends here: the coordinates are cleared,
    /// ActionInProgress goes false and Completed is raised, even when there is no geometry or no
    /// source.
    /// </summary>
    private void SelectFeatures()
    {
      if (SelectedFeatures == null)
      {
        SelectedFeatures = new List<FeatureDataTable>();
      }
      // Cleared before the early returns, so an empty geometry or source list leaves
      // SelectedFeatures empty, not stale.
      SelectedFeatures.Clear();

      if (_filteringGeometry == null)
      {
        return;
      }
      if (SelectionFeatureSources.Count == 0)
      {
        return;
      }
    
      Point pointGeometry = _filteringGeometry as Point;
      
      try
      {
        try
        {
          if (pointGeometry != null)
          {
            // The pixel tolerance becomes a map distance and the point turns into an envelope of
            // that size centred on it, so point selection queries an area.
            double tolerance = Map.ToMap(_pointSize);
            _filteringGeometry = new Envelope(pointGeometry.Coordinate, tolerance, tolerance);
          }

          // Null sources, and sources with a null or empty table, are skipped; only non-empty
          // tables go into SelectedFeatures.
          foreach (FeatureSource featureSource in SelectionFeatureSources)
          {
            if (featureSource == null)
            {
              continue;
            }
            QueryFilter queryFilter = new QueryFilter(_filteringGeometry, GeometricRelationship, null);
            FeatureDataTable dataTable = featureSource.GetDataTable(queryFilter);
            if (dataTable == null)
            {
              continue;
            }

            if (dataTable.Rows.Count == 0)
            {
              continue;
            }

            SelectedFeatures.Add(dataTable);
            // Graphics are only added, never cleared here, so earlier selection graphics stay in
            // the layer.
            if (SelectionGraphicLayer != null)
            {
              foreach (FeatureDataRow dataRow in dataTable.Rows)
              {
                MapGraphic graphic = new MapGraphic();
                graphic.Geometry = dataRow.Geometry;
                SelectionGraphicLayer.Graphics.Add(graphic);
              }
            }
          }
        }
        catch
        {
          // Any query failure shows a message instead of propagating; tables added before the
          // failure stay in SelectedFeatures.
          MessageBox.Show(Resources.SelectionMapAction_CannotPerformSection);
        }
      }
      finally
      {
        _filteringCoordinateCollection = null;
        Map.Invalidate();

        ActionInProgress = false;
        OnStatusChanged(Completed); 
      }
    }

    /// <summary>
    /// Min and max normalize a drag in any direction; c0 and c1 are the lower-left and upper-right
    /// screen corners after conversion.
    /// </summary>
    private void DrawSelectionEnvelopeFeedback(MapSurface mapSurface)
    {
      var minX = Math.Min(_anchor.X, _last.X);
      var minY = Math.Min(_anchor.Y, _last.Y);
      var maxX = Math.Max(_anchor.X, _last.X);
      var maxY = Math.Max(_anchor.Y, _last.Y);
      Coordinate c0 = Map.ToMap(minX, maxY);
      Coordinate c1 = Map.ToMap(maxX, minY);
      // The feedback envelope is reused across repaints and reset to null on mouse down.
      if (_feedbackEnvelope == null)
      {
        _feedbackEnvelope = new Envelope(c0, c1);
      }
      else
      {
        _feedbackEnvelope.Initialize(c0, c1);
      }
      _feedbackSymbol.Draw(mapSurface, _feedbackEnvelope);
     }

    private void DrawSelectionPolygonFeedback(MapSurface mapSurface)
    {
      if (_filteringCoordinateCollection == null)
      {
        return;
      }
      if (_filteringCoordinateCollection.Count == 0)
      {
        return;
      }

      _feedbackSymbol.DrawLine(mapSurface, Map.ToMap(_anchor), Map.ToMap(_last));
      // The pointer position is appended for this paint only so the preview includes the pending
      // vertex, and it is removed at the end. Without the removal, every repaint would add a
      // vertex.
      _filteringCoordinateCollection.Add(Map.ToMap(_last));
      int count = _filteringCoordinateCollection.Count;
      // Two points are drawn as a line; three or more as a filled area.
      if (count <= 2)
      {
        _feedbackSymbol.DrawLine(mapSurface, _filteringCoordinateCollection);
      }
      else
      {
        _feedbackSymbol.DrawArea(mapSurface, _filteringCoordinateCollection);
      }
      _filteringCoordinateCollection.RemoveAt(_filteringCoordinateCollection.LastIndex);
    }

    /// <summary>
    /// Cancels the action as it is progress, giving a user the ability to cancel it at will.
    /// </summary>
    public override void Cancel()
    {
      try
      {
        ActionInProgress = false;
        if (Map == null)
        {
          return;
        }
        // Setting SelectedFeatures to null, unlike the clear in SelectFeatures, makes
        // SelectFeatures allocate a new list next time.
        _filteringCoordinateCollection = null;
        SelectedFeatures = null;
        Map.Invalidate();
      }
      finally
      {
        base.Cancel();
      } 
    }
  }
}
