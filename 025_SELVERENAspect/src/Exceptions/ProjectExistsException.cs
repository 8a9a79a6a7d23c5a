using System;
using SELVEREN.Aspect.Projects;

namespace SELVEREN.Aspect.Exceptions {

    /// <summary>The Project file already exists</summary>
    public class ProjectExistsException : Exception {

        /// <summary>Initializes a new instance of the <see cref="ProjectExistsException">ProjectExistsException</see> class.</summary>
        public ProjectExistsException() {
        }

        /// <summary>Initializes a new instance of the <see cref="ProjectExistsException">ProjectExistsException</see> class with a specified error message.</summary>
        /// <param name="message">A message that describes the error.</param>
        public ProjectExistsException(string message) : base(message) {
        }

        /// <summary>Initializes a new instance of the <see cref="ProjectExistsException">ProjectExistsException</see> class with a specified error message and a reference to the inner exception that is the cause of this exception.</summary>
        /// <param name="message">A message that describes the error.</param>
        /// <param name="innerException">The exception that is the cause of the current exception. If the <paramref name="innerException">innerException</paramref> parameter is not a null reference, the current exception is raised in a catch block that handles the inner exception.</param>
        public ProjectExistsException(string message, Exception innerException) : base(message, innerException) {
        }
    }
}
