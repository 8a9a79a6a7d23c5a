using System.Xml;

namespace ESRI.ArcGIS.Mobile.Client
{
    /// <summary>
    /// Defines a field in an SDF file that is viewable.
    /// </summary>
    public class ViewableField : Field
    {
        /// <summary>
        /// Gets or sets whether this column should be used as a search criteria when
        /// querying data.
        /// </summary>
        public bool IsSearchable
        {
            // Write-only. Setting it has no effect on searches.
            set
            {
            }
        }

        /// <summary>
        /// Reads nothing, so IsSearchable is not restored from XML.
        /// </summary>
        public override void ReadXml(XmlReader reader)
        {
        }

        public override void WriteXml(XmlWriter writer)
        {
        }
    }
}
