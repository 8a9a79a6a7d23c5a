using System.ComponentModel;

using Microsoft.CompactFramework.Design;

namespace ESRI.ArcGIS.Mobile
{
    /// <summary>
    /// Represents a description of a unit of measurement.
    /// </summary>
    [TypeConverter("ESRI.ArcGIS.Mobile.Designer.ScaleBarUnitLabelsConverter, ESRI.ArcGIS.Mobile.Designer")]
    [DesktopCompatible(true)]
    public abstract class ScaleBarUnitLabels
    {
        /// <summary>
        /// Returns a <see cref="string">string</see> that represents the current unit label.
        /// </summary>
        /// <returns>A <see cref="string">string</see> that represents the current unit label.</returns>
        public abstract override string ToString();
    }
}
