using System.Collections;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ESRI.ArcGIS.Mobile.WebServices.ArcGISServices.Locators
{
    /// <summary>
    /// Provides a serializable collection of candidates.
    /// </summary>
    internal class CandidatesCollection
    {
        /// <summary>
        /// Null until assigned. The list is stored by reference, so the setter's caller and this
        /// object share it.
        /// </summary>
        private IList<LocationResult> m_array;

        /// <summary>
        /// Gets or Sets the candidates.
        /// </summary>
        /// <value>The candidates.</value>
        public IList<LocationResult> Candidates
        {
            get { return m_array; }
            set { m_array = value; }
        }

        /// <summary>
        /// Parameterless constructor, needed to facilitate XML serialization/deserialization.
        /// </summary>
        public CandidatesCollection() 
        {
        }
    }
}
