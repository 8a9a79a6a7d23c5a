using System;

namespace SELVEREN.Aspect.CAD.Exceptions
{
    /// <summary>
    /// Derives from System.Exception through the using directive, not from the AutoCAD exception
    /// used in DwgProcessor.
    /// </summary>
    public class MaxImportableEntitiesExceededException: Exception
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="MaxImportableEntitiesExceededException"/> class.
        /// </summary>
        public MaxImportableEntitiesExceededException()
        {
        }
        /// <summary>
        /// Initializes a new instance of the <see cref="MaxImportableEntitiesExceededException"/> class.
        /// </summary>
        /// <param name="message">The message.</param>
        public MaxImportableEntitiesExceededException(string message)
            : base(message)
        {
        }
        /// <summary>
        /// Initializes a new instance of the <see cref="MaxImportableEntitiesExceededException"/> class.
        /// </summary>
        /// <param name="message">The message.</param>
        /// <param name="innerException">The inner exception.</param>
        public MaxImportableEntitiesExceededException(string message, Exception innerException) : base(message, innerException){}
    }
}
