namespace SELVEREN.Aspect.Desktop.ArcGIS
{
  using System;
  using System.Windows.Media;

  using ESRI.ArcGIS.Client;
  using ESRI.ArcGIS.Client.Geometry;
  using ESRI.ArcGIS.Client.Symbols;

  using SELVEREN.Aspect.DataStorage;
  using SELVEREN.Aspect.Features;

  using Geometry = ESRI.ArcGIS.Client.Geometry.Geometry;

  /// <summary>
  /// This graphic represents a <see cref="FeatureLabel"/> in the form of a ESRI.ArcGIS.Client.Graphic
  /// </summary>
  public class LabelGraphic : FeatureOwnedGraphic
  {
    #region Constructors
    public LabelGraphic(LabelsLayer parentLayer, SpatialFeature spatialFeature, FeatureLabel featureLabel) : base(spatialFeature)
    {
      if (featureLabel == null)
        throw new ArgumentNullException("featureLabel");

      PartKey = featureLabel.FeatureKey;
      FeatureLabel = featureLabel;
      ParentLayer = parentLayer;
    }
    #endregion ctors

    #region Public Properties
    /// <summary>
    /// Gets or sets the <see cref="FeatureLabel"/> this graphic represents.
    /// </summary>
    public FeatureLabel FeatureLabel { get; set; }

    /// <summary>
    /// Gets or sets the original <see cref="Color"/> of this Label.
    /// </summary>
    public Color OriginalColor { get; set; }

    /// <summary>
    /// Gets or sets the original <see cref="Geometry"/> of this Label.
    /// </summary>
    public Geometry OriginalGeometry { get; set; }

    /// <summary>
    /// Gets or sets the original text of this Label.
    /// </summary>
    public string OriginalLabelText { get; set; }

    /// <summary>
    /// Gets the <see cref="LabelsLayer"/> this Label belongs to.
    /// </summary>
    public LabelsLayer ParentLayer { get; private set; }

    /// <summary>
    /// Gets the <see cref="Key"/> of the Part this label is identifying.
    /// </summary>
    public Key PartKey { get; private set; }

    /// <summary>
    /// Gets or sets the ESRI <see cref="TextSymbol"/> used to establish this <see cref="Graphic"/>'s display style.
    /// </summary>
    public new TextSymbol Symbol
    {
      get
      {
        // Yields null if the base symbol has been set to a symbol that is not a TextSymbol.
        return base.Symbol as TextSymbol;
      }
      set
      {
        base.Symbol = value;
      }
    }
    #endregion Public Properties

    #region Public Methods
    /// <summary>
    /// Gets the insert point of the label text for the specified Geometry.
    /// </summary>
    /// <param name="partGeometry"></param>
    /// <returns>The insert point of the label text.</returns>
    public static MapPoint GetLabelPosition(Geometry partGeometry)
    {
      // Label anchor for each geometry: the first vertex of a polyline, a copy of a point, or the
      // centre of a polygon's extent. Any other type, or an empty polyline, gives null.
      if (partGeometry is Polyline)
      {
        Polyline line = (Polyline)partGeometry;

        if (line.Paths.Count <= 0 || line.Paths[0].Count <= 0)
          return null;

        return new MapPoint(line.Paths[0][0].X, line.Paths[0][0].Y);
      }
      else if (partGeometry is MapPoint)
      {
        return new MapPoint(((MapPoint)partGeometry).X, ((MapPoint)partGeometry).Y);
      }
      else if (partGeometry is Polygon)
      {
        return partGeometry.Extent.GetCenter();
      }

      return null;
    }

    /// <summary>
    /// Accept Temporary Changes
    /// </summary>
    public void AcceptCurrentLabel()
    {
      OriginalLabelText = Symbol.Text;
    }

    /// <summary>
    /// Undos temporary label edits (edits not saved to the parts)
    /// </summary>
    public void ResetLabel()
    {
      Symbol.Text = OriginalLabelText;
    }

    public void SetTempLabel(string label)
    {
      Symbol.Text = label;
    }

    /// <summary>
    /// Returns this <see cref="LabelGraphic"/> to it's original color.
    /// </summary>
    public void UndoColorChange()
    {
      var _temp = new SolidColorBrush(((SolidColorBrush)Symbol.Foreground).Color).Color;
      Symbol.Foreground = new SolidColorBrush(OriginalColor);
      OriginalColor = _temp;
    }
    #endregion
  }
}
