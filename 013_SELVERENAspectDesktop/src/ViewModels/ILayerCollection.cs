/*
 * Contract over a layer collection: clearing, full extent, lookup by id, an initialization event
 * and the native collection.
 */
using ESRI.ArcGIS.Client;
using ESRI.ArcGIS.Client.Geometry;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
	public interface ILayerCollection
	{
		void Clear();
		Envelope GetFullExtent();
		Layer this[string id] { get; }
		event LayerCollection.LayersInitializedHandler LayersInitialized;
		LayerCollection GetLayerCollection();
	}
}
