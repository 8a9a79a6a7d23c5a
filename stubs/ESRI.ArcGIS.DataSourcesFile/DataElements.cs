// Stand-in for the desktop GIS's file data elements (host of the geoprocessing tools): a folder
// or a map document parameter value is its path.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.DataSourcesFile
{
    public interface DEFolderType : IGPDataType
    {
    }

    public class DEFolderTypeClass : DEFolderType
    {
    }

    public interface DEFolder : IGPValue
    {
        string CatalogPath { get; set; }
    }

    public class DEFolderClass : DEFolder
    {
        public string CatalogPath { get; set; }

        public string GetAsText()
        {
            return CatalogPath ?? string.Empty;
        }

        public void SetAsText(string text)
        {
            CatalogPath = text;
        }
    }

    public interface DEMapDocumentType : IGPDataType
    {
    }

    public class DEMapDocumentTypeClass : DEMapDocumentType
    {
    }

    public interface DEMapDocument : IGPValue
    {
        string CatalogPath { get; set; }
    }

    public class DEMapDocumentClass : DEMapDocument
    {
        public string CatalogPath { get; set; }

        public string GetAsText()
        {
            return CatalogPath ?? string.Empty;
        }

        public void SetAsText(string text)
        {
            CatalogPath = text;
        }
    }
}
