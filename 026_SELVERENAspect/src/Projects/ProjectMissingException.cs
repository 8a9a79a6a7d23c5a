/*
 * Exception for a missing project, with the usual empty, message and message-plus-inner-exception
 * constructors, each passing straight to Exception.
 */
using System;

namespace SELVEREN.Aspect.Projects
{
    public class ProjectMissingException : Exception
    {
        public ProjectMissingException()
        { }

        public ProjectMissingException(string message)
            : base(message)
        { }

        public ProjectMissingException(string message, Exception innerException)
            : base(message, innerException)
        { }
    }
}
