using System.ComponentModel;
using System.Xml;
using ESRI.ArcGIS.Mobile.Data;
using ESRI.ArcGIS.Mobile.MobileServices;

namespace ESRI.ArcGIS.Mobile.Client
{
    /// <summary>
    /// Defines how an SDF column will be used in a user interface.
    /// </summary>
    public class FieldAlias
    {
        /// <summary>
        /// Sets the SDF column name associated with this FieldAlias.
        /// </summary>
        public string Name
        {
            set
            {
            }
        }

        /// <summary>
        /// Sets an SDF column's alias of the field to be used in the UI instead of the actual SDF column.  
        /// Example:  Rather than using an SDF column named 'LINK_ID', we can specify an Alias of 'Link Number'.
        /// </summary>
        public string Alias
        {
            set
            {
            }
        }

        /// <summary>
        /// Occurs when a FieldAlias property value has changed.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Neither method reads or writes, so Name and Alias are not persisted.
        /// </summary>
        public void ReadXml(System.Xml.XmlReader xmlReader)
        {
        }

        public void WriteXml(System.Xml.XmlWriter xmlWriter)
        {
        }
    }

    public class FieldAliasCollection : BindingList<FieldAlias>
    {
		/// <summary>
		/// Always null for any column name, including a missing or duplicate one.
		/// </summary>
		public FieldAlias this[string columnName]
		{
			get
			{
				return null;
			}
		}

        public void ReadXml(System.Xml.XmlReader xmlReader)
		{
		}

		public void WriteXml(System.Xml.XmlWriter xmlWriter)
        {
        }
    }
}
