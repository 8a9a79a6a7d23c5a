namespace ESRI.ArcGIS.Mobile
{
    /// <summary>
    /// Represents a unit of measurement using a latin based multilevel prefixing system, with the meter as the base unit.
    /// </summary>
    public class MetricUnitLabels : ScaleBarUnitLabels
    {
        /// <summary>
        /// Creates a <see cref="MetricUnitLabels"/> using the current system default culture.
        /// </summary>
        public MetricUnitLabels() : base() {  }

        /// <summary>
        /// The label for the kilometer unit of measurement.
        /// </summary>
        public string Kilometer
        {
            set { ; }
        }

        /// <summary>
        /// The label for the meter unit of measurement.
        /// </summary>
        public string Meter
        {
            set { ; }
        }

        /// <summary>
        /// The label for the centimeter unit of measurement.
        /// </summary>
        public string Centimeter
        {
            set { ; }
        }

        /// <summary>
        /// Required override, since ScaleBarUnitLabels declares ToString abstract.
        /// </summary>
        public override string ToString()
        {
            return string.Empty;
        }
    }
}
