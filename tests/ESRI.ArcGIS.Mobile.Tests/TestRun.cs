using Xunit;

// The test classes run one after another. Run side by side, the first coordinate system lookups
// could find nothing (ESRI.ArcGIS.PE's PeDatabase.init marks the database initialized before it
// opens the built-in one), and Mono's WinForms could be set up from two threads at once (the map
// forms and the synchronization context of the server catalog), which Xlib does not bear.
[assembly: CollectionBehavior(DisableTestParallelization = true)]
