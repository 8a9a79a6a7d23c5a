using System.Xml;

namespace ESRI.ArcGIS.Mobile.Client.Tasks.SearchFeatures
{
	/// <summary>
	/// A clause defines a set of conditions about an individual column.
	/// </summary>
	public class Clause
	{
		/// <summary>
		/// Sets the ClauseConnector.  The ClauseConnector defines how the conditions appear to the user.
		/// </summary>
        public ClauseConnector Connector
        {
            set
            {
            }
        }

        /// <summary>
        /// Gets the string that should be shown in the UI.  Example:  'Residences having 3 bedrooms' 
        /// </summary>
		public string DisplayString
		{
			get
			{
				// Always empty, unlike the example in the summary above.
				return "";
			}
		}

		/// <summary>
		/// ReadXml and WriteXml do nothing, so a clause does not round-trip.
		/// </summary>
		public void ReadXml(XmlReader xmlReader)
		{
		}

		public void WriteXml(XmlWriter xmlWriter)
		{
		}
	}
}
