using System;
using System.Collections.Generic;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Xml.Schema;

using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.SpatialReferences;

namespace ESRI.ArcGIS.Mobile
{
    #region Map

    /// <summary>
    /// Contract for a map view: extent, scale, rotation and conversions between map units and
    /// client pixels.
    /// </summary>
    public interface IMap
    {
        #region Properties

        Color BackColor {get; set;}
        double Scale { get; set; }
        Unit Unit { get;}
        SpatialReference SpatialReference { get;  }
        ESRI.ArcGIS.Mobile.Sketch.SnappingEnvironment SnappingEnvironment { get;  }
        double RotationAngle { set; get; }
        bool IsValid { get; }
        MapLayerCollection MapLayers { get; }
        bool DrawingEnabled { get; }
        bool InvokeRequired { get; }

        #endregion

        #region Methods

        /// <summary>
        /// Native handle, returned as IntPtr, that refers to the current drawing pass.
        /// </summary>
        IntPtr GetMapDrawingCancelReference();
        Envelope GetExtent();
        Envelope GetFullExtent();
        /// <summary>
        /// Separate from GetExtent because a rotated view covers a different area than the
        /// unrotated extent.
        /// </summary>
        Envelope GetRotatedExtent();
        void SetExtent(Envelope envelope);
        void SetFullExtent(Envelope envelope);

        /// <summary>
        /// Pixel to map conversions; the int overload converts a length, not a position.
        /// </summary>
        Coordinate ToMap(int x, int y);
        Coordinate ToMap(Point point);
        Envelope ToMap(Rectangle rectangle);
        double ToMap(int pixelLength);

        void CenterAt(Coordinate coordinate);
        /// <summary>
        /// Map to pixel conversions; the double overload converts a length, rounded to whole pixels
        /// by its int return.
        /// </summary>
        Point ToClient(Coordinate coordinate);
        Rectangle ToClient(Envelope envelope);
        int ToClient(double mapLength);

        /// <summary>
        /// InvokeRequired and Invoke follow the Windows Forms pattern: calls from other threads
        /// must be marshalled onto the control's UI thread.
        /// </summary>
        object Invoke(Delegate method, object[] args);
        /// <summary>
        /// Both return an int rather than a flag, so drawing switching is reported as a number.
        /// </summary>
        int EnableDrawing();
        int DisableDrawing();

        #endregion
    }

    /// <summary>
    /// Events raised by the map independent of the UI toolkit.
    /// </summary>
    public interface IMapEvents
    {
        #region Events

        // Fires when map data synchronization starts.
        event EventHandler DataSynchronizationStarted;

        // Fires when map data synchronization finishes.
        event EventHandler DataSynchronizationFinished;
        
        // Fires when IsValid property changes.
        event EventHandler IsValidChanged;
        
        // Fires whenever the map layer collection changes.
        event ListChangedEventHandler MapLayerCollectionChanged;

        // Fires whenever the bounding box for the map changes.
        event EventHandler ExtentChanged;

        // Fires when map layer drawing starts.
        event EventHandler LayersDrawingStarted;

        // Fires when map layer drawing completes.
        event EventHandler LayersDrawingCompleted;

        // Fires when the map rotation angle changes.
        event EventHandler RotationAngleChanged;

        #endregion
    }

    /// <summary>
    /// Events tied to Windows Forms input and painting, kept apart from IMapEvents.
    /// </summary>
    public interface IMapWinFormsEvents
    {
        #region Events

        // Fires when the map paint operation occurs.
        event EventHandler<MapPaintEventArgs> Paint;

        // Fires when the current map action is about to change.
        event EventHandler CurrentMapActionChanging;

        // Fires when the current map action is changed.
        event EventHandler CurrentMapActionChanged;

        // Fires when the user pushes the mouse button in the map.
        event EventHandler<MapMouseEventArgs> MouseDown;

        // Fires when the user releases the mouse button in the map.
        event EventHandler<MapMouseEventArgs> MouseUp;

        // Fires when the user moves the mouse in the map.
        event EventHandler<MapMouseEventArgs> MouseMove;

        #endregion
    }

    #endregion

    #region Data

    /// <summary>
    /// A data layer that can produce its own MapLayer for display.
    /// </summary>
    public interface ILayer
    {
        #region Properties

        // Reference to the data source used by the layer.
        DataSource DataSource { get; }

        // Renderers used by the layer.
        IList<Renderer> Renderers { get; }

        // Layer name.
        string Name { get; }

        // Transparency used by the layer.
        short Transparency { get; }

        #endregion

        #region Events

        // The handler is called when the data inside the layer changes.
        event EventHandler<DataChangedEventArgs> DataChanged;

        // The handler is called when the layer is closing.
        event EventHandler Closing;

        #endregion

        #region Methods

        // Make a map layer that uses this layer.
        MapLayer MakeMapLayer();

        // Return the data extent for the source.
        Envelope GetExtent();

        #endregion
    }

    /// <summary>
    /// Links a map layer back to the data layer it renders.
    /// </summary>
    public interface IDataSourceMapLayer
    {
        #region Properties

        // The layer that is rendered by this map layer.
        Layer Layer { get; }
        
        #endregion
    }

    public interface ISpatialData
    {
        #region Properties

        // Reference to the spatial reference for the spatial data.
        SpatialReference SpatialReference { get;  }
        #endregion

        #region Methods

        // Return the initial data extent for the spatial data.
        Envelope GetInitialExtent();
        #endregion
    }

    /// <summary>
    /// Point paint operation whose angle can be read and changed.
    /// </summary>
    public interface IOrientablePointPaintOperation
    {
        #region Properties

        // Angle used to render the geometry
        double Angle { get; set; }
        #endregion
    }

    #endregion

    #region Domain

    /// <summary>
    /// Returns a bool instead of throwing, so callers choose how to react to an invalid value.
    /// </summary>
    public interface IDomain
    {
        #region Methods
        // Validates the given value against the domain.
        bool Validate(object value);
        #endregion

    }

    #endregion
}
