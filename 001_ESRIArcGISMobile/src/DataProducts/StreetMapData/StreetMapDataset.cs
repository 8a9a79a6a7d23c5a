using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Drawing;
using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.SpatialReferences;
using ESRI.ArcGIS.Mobile.WinForms;
using ESRI.ArcGIS.Mobile.Properties;

namespace ESRI.ArcGIS.Mobile.DataProducts.StreetMapData
{
    /// <summary>
    /// Represents a StreetMapDataset object that access the data through the file provided in the constructor.
    /// </summary>
    /// <remarks>
    /// <para>The following tables indicate the minimum data packages necessary to accomplish certain specific tasks with a StreetMap dataset.</para>
    /// <list type="table">
    /// <listheader>
    /// <term>Task</term>
    /// <description>Data Packages</description>
    /// </listheader>
    /// <item>
    /// <term>Navigate (find a route from origin to destination)</term>
    /// <description>TransportationSystem</description>
    /// </item>
    /// <item>
    /// <term>Find places using postal addresses<sup>1</sup></term>
    /// <description>Geographical, LocationReference, PostalAddress</description>
    /// </item>
    /// <item>
    /// <term>Find places using geographical names (gazetteer)<sup>1</sup></term>
    /// <description>Geographical, VectorEncoding, LocationReference, GeographicalName</description>
    /// </item>
    /// <item>
    /// <term>Find places using house numbers<sup>1</sup></term>
    /// <description>House number search: Geographical, VectorEncoding, LocationReference, TransportationSystem, EntranceSystem</description>
    /// </item>
    /// <item>
    /// <term>Find places using intersections<sup>1</sup></term>
    /// <description>Geographical, VectorEncoding, LocationReference</description>
    /// </item>
    /// </list>
    /// <para><sup>1</sup> FindLocation(Coordinate) method does not need any of these packages for functioning</para>
    /// </remarks>
    public class StreetMapDataset : IDisposable
    {
        private static Guid StreetMapKey = new Guid("3A66C12C-1A09-4059-AF39-3BC61DFB44A0");

        private IntPtr _streetMapNativeHandle;
        private Envelope _fullExtent;
        List<Locator> _locators;

        private string _pathToNavMapFile;

        private IntPtr _locationSearchHandle;

        /// <summary>
        /// Initializes a new instance of the <see cref="StreetMapDataset"/>.
        /// </summary>
        /// <param name="pathToNavMapFile"></param>
        public StreetMapDataset(string pathToNavMapFile)
            : this(pathToNavMapFile, false)
        {
        }

        internal StreetMapDataset(string pathToNavMapFile, bool ownByLayer)
        {
            _pathToNavMapFile = pathToNavMapFile;
            // A dataset owned by a layer can be closed only by that layer, and its public Dispose
            // does nothing.
            this.OwnByLayer = ownByLayer;
        }

        ~StreetMapDataset()
        {
            Dispose(false);
        }

        #region Public Interface

        /// <summary>
        /// Open a dataset
        /// </summary>
        public void Open()
        {
            lock (this) // protects _streetMapNativeHandle and friends
            {
                if (IsOpen)
                {
                    return;
                }

                // OpenDataset returns a zero handle on failure, which IsOpen reads as closed.
                _streetMapNativeHandle = NativeMethods.SdcDataSet.OpenDataset(_pathToNavMapFile, StreetMapKey);

                if (!IsOpen)
                {
                    throw new InvalidOperationException(Resources.InvalidOperationException_InvalidSdcDataset);
                }

                string projectionString = NativeMethods.SdcDataSet.GetProjectionString(_streetMapNativeHandle);
                this.SpatialReference = SpatialReference.Create(projectionString);
            }
        }

        /// <summary>
        /// Close a dataset.
        /// </summary>
        /// <remarks>
        /// This method can only be called on a layer that isn't owned by a layer.
        /// </remarks>
        public void Close()
        {
            if (this.OwnByLayer)
            {
                throw new InvalidOperationException("Object cannot be closed.");
            }

            this.Close(false);
        }

        internal bool OwnByLayer { get; private set; }

        internal void Close(bool layerRequest)
        {
            if (!IsOpen)
            {
                return;
            }

            // Close goes ahead only when the request matches ownership: a layer request for a
            // layer-owned dataset, or a public request otherwise.
            if (OwnByLayer && !layerRequest)
            {
                return;
            }

            if (!OwnByLayer && layerRequest)
            {
                return;
            }

            // Locators are disposed before the dataset they come from is closed.
            if (this._locators != null)
            {
                foreach (Locator locator in _locators)
                {
                    locator.Dispose();
                }
                this._locators = null;
            }

            NativeMethods.SdcDataSet.CloseDataset(_streetMapNativeHandle);
            _streetMapNativeHandle = IntPtr.Zero;

            // null these as the layer might be reopened
            _fullExtent = null;
            _locationSearchHandle = IntPtr.Zero;

            // reset properties which are dependent on the native dataset being open
            this.SpatialReference = null;
        }

        /// <summary>
        /// Gets the spatial reference of this dataset.
        /// Null if the projection string and cooordinate information can't be determined from the associated NavMap file.
        /// </summary>
        public SpatialReference SpatialReference { get; private set; }

        /// <summary>
        /// Gets the full extent of the StreetMap dataset.
        /// </summary>
        public Envelope FullExtent
        {
            get
            {
                if (!this.IsOpen) throw new InvalidOperationException("Dataset closed.");

                if (this._fullExtent == null)
                {
                    this._fullExtent = NativeMethods.SdcDataSet.GetFullExtent(this._streetMapNativeHandle);
                }
                return this._fullExtent;
            }
        }

        /// <summary>
        /// Finds the nearest geographic location to the given point/
        /// </summary>
        /// <param name="coordinate">Coordinates (in map units of the StreetMap dataset) of the map point</param>
        /// <returns>A Location found near the given point</returns>
        /// <remarks>
        /// <para>
        /// The method searches with the default search radius 250 meters. The distance between the coordinate to the location
        /// is in Location.Distance property representing the units used by the map, possibly converted
        /// from feet or meters (depending upon the projection unit).
        /// </para>
        /// </remarks>
        public Location FindLocation(Coordinate coordinate)
        {
            return this.FindLocation(coordinate, 250);
        }

        /// <summary>
        /// Finds the nearest geographic location to the given point using measurements based upon a certain radius
        /// </summary>
        /// <param name="coordinate">Coordinates (in map units of the StreetMap dataset) of the map point</param>
        /// <param name="searchRadiusInMeters">Search radius in meters to find a location near the given point</param>
        /// <returns>A Location found near the given point</returns>
        /// <remarks>
        /// <para>The distance between the coordinate to the location is in Location.Distance property representing the units used by the map, 
        /// possibly converted from feet or meters (depending upon the projection unit).</para>
        /// </remarks>
        public Location FindLocation(Coordinate coordinate, double searchRadiusInMeters)
        {
            if (!this.IsOpen) throw new InvalidOperationException("Dataset closed.");

            if (this._locationSearchHandle == IntPtr.Zero)
            {
                // The search handle is created on first use and kept across calls.
                this._locationSearchHandle = NativeMethods.GetLocationSearchForMap(_streetMapNativeHandle);
            }

            // A negative radius throws. A radius of zero is passed through.
            if (searchRadiusInMeters < 0)
            {
                throw new ArgumentOutOfRangeException("searchRadiusInMeters");
            }

            NativeMethods.SdcPoint sdcPoint;
            sdcPoint.X = coordinate.X;
            sdcPoint.Y = coordinate.Y;

            return new Location(NativeMethods.LocationSearch.FindLocation(_locationSearchHandle, ref sdcPoint, searchRadiusInMeters));
        }

        /// <summary>
        /// A collection of locators that can be used to find locations
        /// </summary>
        public IList<Locator> Locators
        {
            get
            {
                if (!this.IsOpen) throw new InvalidOperationException("Dataset closed.");

                if (this._locators == null)
                {
                    IntPtr locatorCollectionHandle = IntPtr.Zero;

                    try
                    {
                        locatorCollectionHandle = NativeMethods.GetLocatorsForMap(_streetMapNativeHandle);

                        int count = NativeMethods.SdcLocatorCollection.GetCount(locatorCollectionHandle);
                        _locators = new List<Locator>(count);
                        for (int i = 0; i < count; i++)
                        {
                            // Each locator is built from an entry of the collection. The
                            // collection handle itself is released in the finally block below,
                            // even when building a locator throws.
                            _locators.Add(new Locator(NativeMethods.SdcLocatorCollection.GetIndex(locatorCollectionHandle, i)));
                        }
                    }
                    finally
                    {
                        if (locatorCollectionHandle != IntPtr.Zero)
                        {
                            NativeMethods.SdcLocatorCollection.Release(locatorCollectionHandle);
                        }
                    }
                }

                return this._locators;
            }
        }

        /// <summary>
        /// The StreetMap file has been opened
        /// </summary>
        public bool IsOpen
        {
            get { return this._streetMapNativeHandle != IntPtr.Zero; }
        }

        #endregion Public Interface

        internal void Draw(MapSurface mapSurface)
        {
            // Drawing is skipped silently when the dataset is closed or the surface has no map.
            if (!this.IsOpen || mapSurface.Map == null) return;

            NativeMethods.SdcScreenRect screenRect;
            screenRect.Left = mapSurface.ClientRectangle.Left;
            screenRect.Top = mapSurface.ClientRectangle.Top;
            screenRect.Right = mapSurface.ClientRectangle.Right;
            screenRect.Bottom = mapSurface.ClientRectangle.Bottom;

            Coordinate centerCoordinate = mapSurface.Map.Extent.Center;
            NativeMethods.SdcPoint mapCenter;
            mapCenter.X = centerCoordinate.X;
            mapCenter.Y = centerCoordinate.Y;

            IntPtr cancel = mapSurface.Map.GetMapDrawingCancelReference();
            // The degree angle is converted to radians: 90 degrees gives about 1.5708.
            double rotation = mapSurface.Map.RotationAngle * 0.017453292519943295;
            // The resolution is the reciprocal of the scale: 1:10000 gives 0.0001.
            double resolution = 1 / mapSurface.Map.Scale;

            IntPtr hdc = IntPtr.Zero;

            try
            {
                // While the HDC is held, the Graphics object cannot be used for other drawing. It
                // must be released in finally even when DrawMap throws.
                hdc = mapSurface.Graphics.GetHdc();
                NativeMethods.SdcDataSet.DrawMap(
                    _streetMapNativeHandle,
                    hdc,
                    ref screenRect,
                    ref mapCenter,
                    rotation,
                    resolution,
                    cancel);
            }
            finally
            {
                if (hdc != IntPtr.Zero)
                {
                    mapSurface.Graphics.ReleaseHdc(hdc);
                }

            }
        }

        #region IDisposable Members

        /// <summary>
        /// <para>Clean up any resources used by the object.</para>
        /// <para>For a detailed description of the pattern (including the <see cref="Dispose(bool)">protected overridable Dispose(bool)</see> 
        /// method) see Framework Design Guidelines, Addison-Wesley, 2006, ISBN 0-321-24675-6.</para>
        /// </summary>
        public void Dispose()
        {
            // A layer-owned dataset ignores public Dispose. Its layer closes it through
            // Close(true).
            if (this.OwnByLayer) return;

            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        ///  <para>
        /// For a detailed description of the pattern (including the <see cref="Dispose(bool)">protected overridable Dispose(bool)</see> 
        /// method) see Framework Design Guidelines, Addison-Wesley, 2006, ISBN 0-321-24675-6.
        /// </para>
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                Close(this.OwnByLayer);
            }


            // The native dataset is closed here whatever Close decided, including on the finalizer
            // path where Close is not called.
            if (_streetMapNativeHandle != IntPtr.Zero)
            {
                NativeMethods.SdcDataSet.CloseDataset(_streetMapNativeHandle);
            }

            _streetMapNativeHandle = IntPtr.Zero;
        }

        #endregion
    }
}
