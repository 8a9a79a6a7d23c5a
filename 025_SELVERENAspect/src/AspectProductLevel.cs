namespace SELVEREN.Aspect
{
    /// <summary>
    /// Specifies the product license level of Aspect.
    /// </summary>
    public enum AspectProductLevel
    {
        /// <summary>
        /// The level has not been set.
        /// </summary>
        None,

        /// <summary>
        /// The "Standard" level.
        /// </summary>
        Standard,

        /// <summary>
        /// The "Professional" level.
        /// </summary>
        Professional,

        /// <summary>
        /// The "Free" level.
        /// </summary>
        Free,

        /// <summary>
        /// A trial of the "Professional" version.
        /// </summary>
        Demo
    }
}
