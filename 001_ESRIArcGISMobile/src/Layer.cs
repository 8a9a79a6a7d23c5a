using System;
using System.Collections.Generic;
using System.ComponentModel;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.MobileServices.Transactions;
using System.Collections.ObjectModel;

namespace ESRI.ArcGIS.Mobile
{
  /// <summary>
  /// Represents an abstract layer.
  /// </summary>
  public abstract class Layer: ILayer
  {
    /// <summary>
    /// Construct a layer from a data source.
    /// </summary>
    /// <param name="dataSource"></param>
    protected Layer(DataSource dataSource)
    {
      DataSource = dataSource;
    }

    event EventHandler<DataChangedEventArgs> dataChanged;
    /// <summary>
    /// Occurs when some of the feature data changes.
    /// </summary>
    public event EventHandler<DataChangedEventArgs> DataChanged
    {
      add { dataChanged += value; }
      remove { dataChanged -= value; }
    }

    event EventHandler closing;
    /// <summary>
    /// Occurs before the layer closes.
    /// </summary>
    public event EventHandler Closing
    {
      add { closing += value; }
      remove { closing -= value; }
    }

    /// <summary>
    /// Gets the rendition of the layer.
    /// </summary>
    /// <value>This layer's rendition as a <see cref="ESRI.ArcGIS.Mobile.Renderer"/>, or null if the layer has no rendition.</value>
    public abstract Renderer Renderer { get; }

    #region ILayer Members

    DataSource dataSource;
    /// <summary>
    /// Gets the data source of this layer.
    /// </summary>
    public DataSource DataSource
    {
      get { return dataSource; }
      private set { dataSource = value; }
    }

    ReadOnlyCollection<Renderer> _renderers;
    /// <summary>
    /// Gets the renditions of the layer.
    /// </summary>
    /// <value>This layer's rendition as a <see cref="ESRI.ArcGIS.Mobile.Renderer"/>, or null if the layer has no rendition.</value>
    [Obsolete("User Renderer")]
    public IList<Renderer> Renderers
    {
      get
      {
        if (_renderers != null)
        {
          return _renderers;
        }

        // Built once and cached, so later changes to Renderer are not reflected here.
        _renderers = new ReadOnlyCollection<Renderer>(new Renderer[] { Renderer });
        return _renderers;
      }
    }

    string name;
    /// <summary>
    /// Gets the name of this layer.
    /// </summary>
    public string Name
    {
      get { return name; }
      protected set { name = value; }
    }

    /// <summary>
    /// Determines if the specified scale is within the scale range of the rendition of this layer.
    /// </summary>
    /// <param name="scale"></param>
    /// <returns>true if the specified scale is in the range, false otherwise.</returns>
    public bool InScaleRange(double scale)
    {
      // A scale of 0 means no scale was given, so it is always in range.
      if (scale == 0)
      {
        return true;
      }

      double max = Renderer.MaxScale;
      double min = Renderer.MinScale;
      if (min == 0 && max == 0)
      { // layer with no scale constraints
        return true;
      }

      // MaxScale is the largest-scale limit, so a smaller scale number is more zoomed in than
      // allowed. A MinScale of 0 means no zoomed-out limit.
      if (scale < max)
      {
        return false;
      }

      if (scale > min && min != 0)
      {
        return false;
      }

      return true;
    }

    short transparency;
    /// <summary>
    /// Gets the transparency of this layer.
    /// </summary>
    public short Transparency
    {
      get { return transparency; }
      protected set { transparency = value; }
    }

    /// <summary>
    /// Gets the extent of the data in this layer.
    /// </summary>
    /// <returns>This layer's extent as an <see cref="ESRI.ArcGIS.Mobile.Geometries.Envelope"/>.</returns>
    public abstract Envelope GetExtent();

    /// <summary>
    /// Creates a <see cref="ESRI.ArcGIS.Mobile.MapLayer"/> that encapsulates this layer and all of 
    /// its renditions.
    /// </summary>
    /// <remarks>Used for serialization and map rendering.</remarks>
    /// <returns></returns>
    [EditorBrowsable(EditorBrowsableState.Never), Obsolete]
    public abstract MapLayer MakeMapLayer();

    #endregion

    /// <summary>
    /// Returns the description of the layer.
    /// </summary>
    /// <returns></returns>
    public override string ToString()
    {
      return Name;
    }

    #region Events
    /// <summary>
    /// Fires the <see cref="DataChanged"/> event.
    /// </summary>
    /// <param name="args">A <see cref="DataChangedEventArgs"/> that holds the extent of the data that was changed.</param>
    protected internal void OnDataChanged(DataChangedEventArgs args)
    {
      if (args == null)
      {
        throw new ArgumentNullException("args");
      }

      // Changes with a null or empty envelope are dropped without raising DataChanged.
      if (args.Extent == null || args.Extent.IsEmpty)
      {
        return;
      }
      if (dataChanged != null)
      {
        dataChanged(this, args);
      }
    }

    /// <summary>
    /// Fires the <see cref="Closing"/> event.
    /// </summary>
    protected void OnClosing()
    {
      if (closing != null)
      {
        closing(this, EventArgs.Empty);
      }
    }


    #endregion
  }
}
