/*
 * Event arguments that pass a single exception to the handlers of an event.
 */
using System;

namespace SELVEREN.Common
{
    public class ExceptionEventArgs : EventArgs
    {
        public ExceptionEventArgs(Exception exception)
        {
            Exception = exception;
        }

        public Exception Exception { get; private set; }
    }
}
