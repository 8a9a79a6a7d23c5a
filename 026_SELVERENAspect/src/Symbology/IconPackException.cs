namespace SELVEREN.Aspect.Symbology
{
    using System;

    /// <summary>
    /// Represents an error defining an icon pack
    /// </summary>
    public class IconPackException : Exception
    {
        /// <summary>
        /// Parameterless form, so the type can be created without a message like other exception
        /// types.
        /// </summary>
        public IconPackException()
        {
        }

        public IconPackException(string message)
            : base(message)
        {
        }

        public IconPackException(string message, Exception innerException)
            : base(message, innerException)
        {
        }
    }
}
