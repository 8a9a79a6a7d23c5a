using System;

namespace SELVEREN.Aspect.Projects
{
    /// <summary>
    /// The exception that is thrown when a project cannot be used.
    /// </summary>
    public class ProjectUnusableException : Exception
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectUnusableException"/> class.
        /// </summary>
        public ProjectUnusableException() { }

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectUnusableException"/> class with a specified error message.
        /// </summary>
        /// <param name="message">
        /// The exception message.
        /// </param>
        public ProjectUnusableException(string message) : base(message) { }

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectUnusableException"/> class with a specified error message and a reference to the inner exception that is the cause of this exception.
        /// </summary>
        /// <param name="message">The exception message.</param>
        /// <param name="innerException">The inner exception that is the cause of this exception.</param>
        public ProjectUnusableException(string message, Exception innerException) : base(message, innerException) { }
    }
}
