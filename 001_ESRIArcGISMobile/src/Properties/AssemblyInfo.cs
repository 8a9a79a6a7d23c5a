using System.Runtime.CompilerServices;

// The tests reach the tile engines, the tile package reader and the NMEA parser directly.
[assembly: InternalsVisibleTo("ESRI.ArcGIS.Mobile.Tests")]
