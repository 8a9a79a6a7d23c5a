namespace SELVEREN.Aspect
{
    /// <summary>
    /// Specifies the style of vertex collection for line and polygon graphics.
    /// </summary>
    public enum GeometryCollectionStyle
    {
        /// <summary>
        /// Vertices will be collected automatically after a certain amount of time.
        /// </summary>
        Time,

        /// <summary>
        /// Vertices will be collected automatically after a certain distance.
        /// </summary>
        Distance,

        /// <summary>
        /// Vertices will not be collected automatically.
        /// </summary>
        Manual,

        // Names the programs use.
        Continuous = Manual,
    }
}
