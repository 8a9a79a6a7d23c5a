/*
 * Gives the observable list of multi-layers, looks one up by layer key, and finds the graphic
 * drawn for a spatial feature.
 */
using System.Collections.ObjectModel;
using SELVEREN.Aspect.Desktop.ArcGIS;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Projects;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
	public interface ILayerManager
	{
		ObservableCollection<MultiLayer> ObjectLayers { get; }
		MultiLayer GetLayer(LayerKey layerKey);
		SpatialFeatureGraphic FindPartGraphicFromProjectPart(SpatialFeature part);
	}
}
