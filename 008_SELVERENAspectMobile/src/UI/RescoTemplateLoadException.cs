/*
 * Exception type for template load failures, with the three standard constructors that pass the
 * message and inner exception to the base.
 */
using System;

namespace SELVEREN.Aspect.Mobile.UI
{
    public class RescoTemplateLoadException : Exception
    {
        public RescoTemplateLoadException()
        {
            
        }

        public RescoTemplateLoadException(string message) : base(message)
        {
            
        }

        public RescoTemplateLoadException(string message, Exception innerException) : base(message, innerException)
        {
            
        }
    }
}
