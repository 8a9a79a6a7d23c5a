using System;

namespace SELVEREN.Aspect.Projects
{
    /// <summary>
    /// Occurs when a specified project is not available.
    /// </summary>
    public class ProjectMissingException : Exception
    {
        /// <summary>
        /// Initializes a new instance of the ProjectMissingException class.
        /// </summary>
        public ProjectMissingException()
        {
        }

        /// <summary>
        /// Initializes a new instance of the ProjectMissingException class with a custom exception message.
        /// </summary>
        public ProjectMissingException(String message)
            : base(message)
        {
        }

        /// <summary>
        /// Initializes a new instance of the ProjectMissingException class with a custom exception message and exception
        /// that caused this error.
        /// </summary>
        public ProjectMissingException(String message, Exception innerException)
            : base(message, innerException)
        {
        }
    }
}
