/*
 * Event arguments carrying a single status message, fixed at construction and exposed read-only.
 */
using System;

namespace SELVEREN.Aspect.BackgroundIo
{
    public class BackgroundIoStatusArgs : EventArgs
    {
        readonly string _msg;

        public BackgroundIoStatusArgs(string message)
        {
            _msg = message;
        }

        public string Message
        {
            get { return _msg; }
        }
    }
}
