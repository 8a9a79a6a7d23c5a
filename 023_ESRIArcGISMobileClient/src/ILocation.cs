using System.Collections.ObjectModel;

using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.Client
{
    /// <summary>
    /// 
    /// </summary>
    public interface ILocation
    {
        /// <summary>
        /// 
        /// </summary>
        Geometry Geometry { get; }

        /// <summary>
        /// 
        /// </summary>
        string Name { get; }

        /// <summary>
        /// 
        /// </summary>
        ReadOnlyCollection<string> HelpStrings { get; }
    }
}
