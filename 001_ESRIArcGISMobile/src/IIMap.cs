/*
 * Adds an internal contract on top of IMap and IMapEvents. It covers the control's client size,
 * the native map handle, layer initialization and validation, and notifications for
 * synchronization, extent, layer data, list and visibility changes. It also covers reset and
 * stopping drawing for every layer or for a single layer.
 */
namespace ESRI.ArcGIS.Mobile
{
    using ESRI.ArcGIS.Mobile.CoreApi;
    using System.ComponentModel;

    internal interface IIMap : IMap, IMapEvents
    {
        int ControlHeight { get; }
        int ControlWidth { get; }
        bool InitializeAndValidate(MapLayer mapLayer);
        bool IsInitialized { get; }
        NativeMapHandle NativeMap { get; }
        void OnDataSynchronizationFinished();
        void OnDataSynchronizationStarted();
        void OnExtentChanged();
        void OnMapLayerDataChanged(object sender, DataChangedEventArgs args);
        void OnMapLayerListChanged(ListChangedEventArgs e);
        void OnMapLayerVisibilityChanged();
        void Reset();
        bool StopDrawing();
        bool StopDrawing(MapLayer layer);
    }
}
