/*
 * Internal numbering of layer kinds, feature, raster and annotation, from zero.
 */
using System.Xml.Serialization;
using ESRI.ArcGIS.Mobile.Geometries;
using System.Data.SqlClient;

namespace ESRI.ArcGIS.Mobile
{
    internal enum LayerType
    {
        Feature = 0,
        Raster = 1,
        Annotation = 2,
    }
}
