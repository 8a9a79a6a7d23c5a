namespace ESRI.ArcGIS.PE
{
    public partial class PeProjcsDefs
    {

    }
}
