/*
 * Names the two KML input formats: plain KML and zipped KMZ.
 */
namespace SELVEREN.Aspect.GdbExporterApp
{
    public enum KmlImportType
    {
        Kml,
        Kmz,
    }
}
