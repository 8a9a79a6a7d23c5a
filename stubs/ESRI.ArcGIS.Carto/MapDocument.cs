// Stand-in for the desktop GIS's map documents (host of the desktop connection). The desktop
// program is not rebuilt: a map document here is a file holding the mobile cache schema of its
// one map (what the desktop generates for the map's layers); the map takes the file's name.
using System.IO;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Carto
{
    public interface IMap
    {
        string Name { get; }
        ISpatialReference SpatialReference { get; }
    }

    public class MapClass : IMap
    {
        public string Name { get; set; }
        public ISpatialReference SpatialReference { get; set; }

        /// <summary>
        /// The document the map was read from.
        /// </summary>
        public string DocumentPath { get; set; }
    }

    public interface IMapDocument
    {
        void Open(string sDocument, string bsPassword);
        IMap get_Map(int mapIndex);
        void Close();
    }

    public class MapDocumentClass : IMapDocument
    {
        private MapClass m_map;

        public void Open(string sDocument, string bsPassword)
        {
            if (!File.Exists(sDocument))
            {
                throw new FileNotFoundException(null, sDocument);
            }
            m_map = new MapClass { Name = Path.GetFileNameWithoutExtension(sDocument), DocumentPath = Path.GetFullPath(sDocument) };
        }

        public IMap get_Map(int mapIndex)
        {
            if (m_map == null || mapIndex != 0)
            {
                throw new System.ArgumentOutOfRangeException("mapIndex");
            }
            return m_map;
        }

        public void Close()
        {
            m_map = null;
        }
    }

    /// <summary>
    /// A map service of a server; named by the sync object's interface only.
    /// </summary>
    public interface IMapServer
    {
    }

    /// <summary>
    /// The description of a mobile map; named by the sync object's interface only.
    /// </summary>
    public interface IMobileMapInfo
    {
    }
}
