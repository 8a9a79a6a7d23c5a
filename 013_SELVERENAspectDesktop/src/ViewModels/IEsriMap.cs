/*
 * Contract over an ArcGIS map: extent, layers, minimum resolution and cursor, extent-change and
 * preview mouse-down events, zooming to a geometry, and access to the native Map.
 */
using System;
using System.Windows;
using System.Windows.Input;
using ESRI.ArcGIS.Client;
using ESRI.ArcGIS.Client.Geometry;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
	public interface IEsriMap
	{
		Envelope Extent { get; set; }
		ILayerCollection Layers { get; set; }
		double MinimumResolution { get; set; }
		Cursor Cursor { get; set; }

		event EventHandler<ExtentEventArgs> ExtentChanged;
		void SetLayerCollection(LayerCollection layerCollection);

		event MouseButtonEventHandler PreviewMouseDown;
		void ZoomTo(Geometry geometry);
		Map GetNativeMap();
	}
}
