/*
 * Exception with the three standard constructors and no added members or state.
 */
using System;

namespace SELVEREN.Aspect.Exceptions
{
    public class ProjectExistsException : Exception
    {
         public ProjectExistsException() {}
         public ProjectExistsException(string message) : base(message) { }
         public ProjectExistsException(string message, Exception innerException) : base(message, innerException) { }
    }
}
