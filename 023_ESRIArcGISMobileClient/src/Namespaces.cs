// The skeleton looks for PanMapAction and GpsDisplay in namespaces where the mapping library
// (001) has none: they are 001's WinForms classes.
global using PanMapAction = ESRI.ArcGIS.Mobile.WinForms.PanMapAction;
global using GpsDisplay = ESRI.ArcGIS.Mobile.WinForms.GpsDisplay;

// Namespaces of the mapping library the skeleton imports; nothing of them is used.
namespace ESRI.ArcGIS.Mobile.Data
{
}

namespace ESRI.ArcGIS.Mobile.Extensions
{
}

namespace ESRI.ArcGIS.Mobile.Symbols
{
}

namespace ESRI.ArcGIS.Mobile.WebServices.ArcGISServices.ServerService
{
}
