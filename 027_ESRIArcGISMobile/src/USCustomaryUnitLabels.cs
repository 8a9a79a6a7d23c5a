namespace ESRI.ArcGIS.Mobile
{
	/// <summary>
	/// Represents a US Customary unit of measurement.
	/// </summary>
	public class USCustomaryUnitLabels : ScaleBarUnitLabels
	{
		public USCustomaryUnitLabels() : base()
		{
		}

		/// <summary>
		/// The label for the mile unit of measurement.
		/// </summary>
        public string Miles
        {
            set { ; }
        }

		/// <summary>
		/// The label for the yard unit of measurement.
		/// </summary>
        public string Yards
        {
            set { ; }
        }

        /// <summary>
        /// The label for the feet unit of measurement.
        /// </summary>
        public string Feet
        {
            set { ; }
        }

		/// <summary>
		/// The label for the inch unit of measurement.
		/// </summary>
        public string Inches
        {
            set { ; }
        }

        /// <summary>
        /// Required because the base class declares ToString abstract; the string is what the
        /// designer shows for this labels object.
        /// </summary>
        public override string ToString()
        {
            return string.Empty;
        }
	}
}
