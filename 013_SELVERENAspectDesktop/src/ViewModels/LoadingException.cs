using System;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    /// <summary>
    /// Raised when start-up cannot go on; its message is shown to the user before the application
    /// closes.
    /// </summary>
    public class LoadingException : Exception
    {
        public LoadingException(string message)
            : base(message)
        {
        }

        public LoadingException(string message, Exception innerException)
            : base(message, innerException)
        {
        }
    }
}
