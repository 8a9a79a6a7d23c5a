/*
 * Builds layer id strings by joining the layer name, the catalog id and, optionally, an attached
 * geometry name with underscores, for example "Pipes_" followed by the guid.
 */
using SELVEREN.Aspect.Projects;

namespace SELVEREN.Aspect.ArcGIS {
    public static class LayerHelper {
        public static string GetLayerId(LayerKey layerKey) {
            return string.Format("{0}_{1}", layerKey.LayerName, layerKey.CatalogId);
        }

        public static string GetLayerId(LayerKey layerKey, string attachedGeometryName) {
            return string.Format("{0}_{1}_{2}", layerKey.LayerName, layerKey.CatalogId, attachedGeometryName);
        }
    }
}
