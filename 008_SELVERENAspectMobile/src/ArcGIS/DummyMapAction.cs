/*
 * Derives from MapAction and adds nothing, so it has only the inherited behaviour.
 */
using ESRI.ArcGIS.Mobile.WinForms;

namespace SELVEREN.Aspect.Mobile.ArcGIS
{
    public class DummyMapAction : MapAction
    {
    }
}
