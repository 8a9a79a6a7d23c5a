// The desktop libraries of the host stand-in read the data classes' rows and filters.
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("ArcGIS.Desktop.Mapping")]
