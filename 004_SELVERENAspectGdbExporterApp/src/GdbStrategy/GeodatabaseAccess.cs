/*
 * Lists three geodatabase access modes: create, open and delete.
 */
namespace SELVEREN.Aspect.GdbExporterApp.GdbStrategy
{
    internal enum GeodatabaseAccess
    {
        Create,
        Open,
        Delete
    }
}
