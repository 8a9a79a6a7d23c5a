using System;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Projects;


namespace SELVEREN.Aspect.ArcGIS
{
    public static class LayerHelper
    {
        /// <summary>
        /// An identifier used to look up attributes, geometries and meta data from the catalog.
        /// </summary>
        public static string GetLayerId(LayerKey layerKey)
        {
            return String.Format("{0}_{1}", layerKey.LayerName, layerKey.CatalogId);
        }

        /// <summary>
        /// Adds the attached geometry name as a third part, so each attached geometry gets its own
        /// id apart from the layer's own.
        /// </summary>
        public static string GetLayerId(LayerKey layerKey, string attachedGeometryName)
        {
            return String.Format("{0}_{1}_{2}", layerKey.LayerName, layerKey.CatalogId, attachedGeometryName);
        }
    }
}
