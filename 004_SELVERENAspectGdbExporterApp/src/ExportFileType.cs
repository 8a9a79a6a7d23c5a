/*
 * Selects the exporter: shapefile output or file geodatabase output.
 */
namespace SELVEREN.Aspect.GdbExporterApp
{
    public enum ExportFileType
    {
        Shape,
        Gdb
    }
}
