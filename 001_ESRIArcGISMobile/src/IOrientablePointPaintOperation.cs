namespace ESRI.ArcGIS.Mobile
{
    /// <summary>
    /// Indicates a paint operation has an angle property.
    /// </summary>
    public interface IOrientablePointPaintOperation
    {
        /// <summary>
        /// Gets and sets the angle of a paint operation.
        /// </summary>
        double Angle { get; set; }
    }
}
