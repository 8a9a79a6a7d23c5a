using System.ComponentModel;

namespace ESRI.ArcGIS.Mobile
{
    /// <summary>
    /// Represents an interface of Domain.
    /// </summary>
    [DesignTimeVisible(false)]
    public interface IDomain
    {
        /// <summary>
        /// Verifies if a specified value is within the specified domain.
        /// </summary>
        /// <param name="proposedValue">Value to test for the domain.</param>
        /// <returns><B>true </B> if the specified value is within the domain.</returns>
        bool Validate(object proposedValue);
    }
}
