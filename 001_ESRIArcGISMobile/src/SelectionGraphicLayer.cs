using System;
using System.Collections.ObjectModel;
using System.ComponentModel;

using System.Drawing;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.Properties;

namespace ESRI.ArcGIS.Mobile
{
  /// <summary>
  /// <para>Represents a sample MapGraphicLayer.</para>
  /// <para>Feel free to use or adapt it for your problem as it is shipped with full sourcecode.</para>
  /// </summary>
  public class SelectionGraphicLayer : MapGraphicLayer
  {
    #region Constructors

    /// <summary>
    /// Initializes a new instance of the <see cref="SelectionGraphicLayer"/> class.
    /// </summary>
    public SelectionGraphicLayer()
      : base(Resources.SelectionMapGraphicLayer)
    {
      // Any add, remove or change in the list raises a DataChanged event for the whole map extent.
      selectedGeometries = new BindingList<Geometry>();
      selectedGeometries.ListChanged += GeometryListChanged;
      selectionSymbol = new PointPaintOperation();
      ResetSelectionSymbol();
    }

    #endregion

    #region Properties

    /// <summary>
    /// Gets the geometries that are drawn as selected.
    /// </summary>
    public Collection<Geometry> SelectedGeometries
    {
      get
      {
        return selectedGeometries;
      }
    }

    /// <summary>
    /// Gets or sets the symbol used to draw the selected geometries.
    /// </summary>
    public PointPaintOperation SelectionSymbol
    {
      get
      {
        return selectionSymbol;
      }
      set
      {
        // Setting the same instance again does nothing. The replaced symbol is not disposed here.
        if (object.ReferenceEquals(selectionSymbol, value))
        {
          return;
        }
        selectionSymbol = value;
      }
    }

    #endregion

    #region Methods

    private const int DefaultBrushTransparency = 50;
    private const int DefaultPenTransparency = 0;
    private const int DefaultPenWidth = 1;
    private const int DefaultPointSize = 6;

    /// <summary>
    /// The defaults here must match the comparisons in ShouldSerializeSelectionSymbol, or the
    /// designer will treat default symbols as changed.
    /// </summary>
    private void ResetSelectionSymbol()
    {
      selectionSymbol.FillColor = Color.Cyan;
      selectionSymbol.LineColor = Color.Cyan;
      selectionSymbol.LineWidth = DefaultPenWidth;
      selectionSymbol.FillTransparency = DefaultBrushTransparency;
      selectionSymbol.LineTransparency = DefaultPenTransparency;
      selectionSymbol.PointSize = DefaultPointSize;
    }

    /// <summary>
    /// Found by name through the designer's ShouldSerialize convention. It returns true only when
    /// some value differs from ResetSelectionSymbol.
    /// </summary>
    private bool ShouldSerializeSelectionSymbol()
    {
      return selectionSymbol.FillColor != Color.Cyan
        || selectionSymbol.LineColor != Color.Cyan
        || selectionSymbol.LineWidth != DefaultPenWidth
        || selectionSymbol.FillTransparency != DefaultBrushTransparency
        || selectionSymbol.LineTransparency != DefaultPenTransparency
        || selectionSymbol.PointSize != DefaultPointSize;
    }

    #endregion

    #region Events

    private void GeometryListChanged(object sender, ListChangedEventArgs e)
    {
      // The whole current map extent is reported, not the bounds of the geometry that changed.
      // Nothing is reported if the layer has no map yet.
      if (Map == null)
      {
        return;
      }
      OnDataChanged(new DataChangedEventArgs(Map.GetExtent()));
    }
    #endregion

    #region Draw operation

    /// <summary>
    /// Draws the specified Display.
    /// </summary>
    /// <param name="display">The display.</param>
    protected internal override void Draw(Display display)
    {
      if (selectedGeometries.Count == 0)
      {
        return;
      }

      // This could be optimized, if you use multipoints instead of separate geometries and one point symbol instance.
      foreach (Geometry geometry in selectedGeometries)
      {
        // Checked for each geometry, so cancelling stops after the geometry currently being drawn.
        if (display.DrawingCanceled)
        {
          break;
        }
        // If SelectionSymbol was set to null, this throws.
        selectionSymbol.Draw(display, geometry);
      }
    }

    #endregion

    /// <summary>
    /// Releases unmanaged and - optionally - managed resources
    /// </summary>
    /// <param name="disposing"><c>true</c> to release both managed and unmanaged resources; <c>false</c> to release only unmanaged resources.</param>
    /// <remarks>
    /// This method is called by the public <see cref="Dispose()"/> method and the <see cref="Object.Finalize">Finalize</see> method.
    /// <see cref="Dispose(bool)"/> invokes the protected <c>Dispose(bool)</c> method with the <paramref>disposing</paramref> parameter set to <c>true</c>.
    /// <see cref="Object.Finalize"/> invokes <c>Dispose</c> with <paramref>disposing</paramref> set to <c>false</c>.
    /// <para>When the <paramref>disposing</paramref> parameter is <c>true</c>, this method releases all resources held by any managed objects that 
    /// this method references.</para>
    /// <para>This method invokes the <c>Dispose()</c> method of each referenced object.</para>
    /// <para>
    /// <b>NOTE to Inheritors: </b>  
    /// When overriding <see cref="Dispose(bool)"/>, be sure not to reallocate 
    /// any resources that might have been released when <paramref>disposing</paramref> is <c>false</c>.
    /// </para>
    /// </remarks>
    /// <seealso cref="Dispose()"/>
    protected override void Dispose(bool disposing)
    {
      try
      {
        if (disposing)
        {
          // free managed resources
          if (selectionSymbol != null)
          {
            selectionSymbol.Dispose();
          }
          // The symbol is set to null so a later Draw cannot use a disposed symbol.
          selectionSymbol = null;
        }
      }
      finally
      {
        // If it is available, make the call to the base class's Dispose(Boolean) method
        base.Dispose(disposing);
      }
    }

    private PointPaintOperation selectionSymbol;
    private BindingList<Geometry> selectedGeometries;
  }
}
