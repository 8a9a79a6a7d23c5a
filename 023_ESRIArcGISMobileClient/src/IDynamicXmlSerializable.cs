namespace ESRI.ArcGIS.Mobile.Client
{
    /// <summary>
    /// 
    /// </summary>
    public interface IDynamicXmlSerializable
    {
        /// <summary>
        /// 
        /// </summary>
        string AssemblyQualifiedName { get; set; }
    }
}
