namespace ESRI.ArcGIS.Mobile.SdcData
{
    /// <summary>
    /// Represents a single map layer within s SdcMapDocument, which was loaded from an SdcCatalog.
    /// </summary>
    public class SdcMapLayer : MapLayer
    {
        public SdcMapLayer(string name): base(name){}

        protected internal override void Draw(Display display) {}
        protected override void Dispose(bool disposing) {}
    }
}
