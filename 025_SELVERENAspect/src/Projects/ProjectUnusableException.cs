#region

using System;

#endregion

namespace SELVEREN.Aspect.Projects {

    /// <summary>The Project file is unusable</summary>
    public class ProjectUnusableException : Exception {
        /// <summary>Initializes a new instance of the <see cref="ProjectUnusableException">ProjectUnusableException</see> class.</summary>
        public ProjectUnusableException() {}

        /// <summary>Initializes a new instance of the <see cref="ProjectUnusableException">ProjectUnusableException</see> class with a specified error message.</summary>
        /// <param name="message">A message that describes the error.</param>
        public ProjectUnusableException(string message) : base(message) {}

        /// <summary>Initializes a new instance of the <see cref="ProjectUnusableException">ProjectUnusableException</see> class with a specified error message and a reference to the inner exception that is the cause of this exception.</summary>
        /// <param name="message">A message that describes the error.</param>
        /// <param name="innerException">The exception that is the cause of the current exception. If the <paramref name="innerException">innerException</paramref> parameter is not a null reference, the current exception is raised in a catch block that handles the inner exception.</param>
        public ProjectUnusableException(string message, Exception innerException) : base(message, innerException) {}
    }
}
