/*
 * Gives the whole program one static logging entry point that forwards to the ILogger held in
 * Logger. Every method checks Logger for null and passes its arguments through unchanged, so calls
 * are silently dropped until a logger is assigned, and every Is...Enabled property reports false
 * in that state. Each of the five levels has three overloads: a plain message, a message with an
 * exception, and a format string with arguments.
 */
using System;

namespace SELVEREN.Common.Logging
{
    /// <summary>
    /// Base class with extension methods on the ILogger interface used for abstracting error logging.
    /// </summary>
    public static class ErrorLogger
    {
        /// <summary>
        /// Each Is...Enabled property reports false while no logger is assigned, so debug output
        /// guarded by these checks is skipped instead of throwing.
        /// </summary>
        public static bool IsDebugEnabled
        {
            get { return Logger == null ? false : Logger.IsDebugEnabled; }
        }

        public static bool IsErrorEnabled
        {
            get { return Logger == null ? false : Logger.IsErrorEnabled; }
        }

        public static bool IsFatalEnabled
        {
            get { return Logger == null ? false : Logger.IsFatalEnabled; }
        }

        public static bool IsInfoEnabled
        {
            get { return Logger == null ? false : Logger.IsInfoEnabled; }
        }

        public static bool IsWarnEnabled
        {
            get { return Logger == null ? false : Logger.IsWarnEnabled; }
        }

        /// <summary>
        /// Process-wide target; every method below reads it on each call, so assigning or clearing
        /// it takes effect immediately for all callers.
        /// </summary>
        public static ILogger Logger { get; set; }

        /// <summary>
        /// Writes nothing when Logger is null; the same null guard applies to every forwarding
        /// method in this class.
        /// </summary>
        public static void Debug(string errorString)
        {
            if (Logger != null)
            {
                Logger.Debug(errorString);
            }
        }

        public static void Debug(string errorString, Exception exception)
        {
            if (Logger != null)
            {
                Logger.Debug(errorString, exception);
            }
        }

        /// <summary>
        /// The format string and args are passed on unformatted; formatting is left to the ILogger
        /// implementation.
        /// </summary>
        public static void DebugFormatted(string errorString, params object[] args)
        {
            if (Logger != null)
            {
                Logger.DebugFormatted(errorString, args);
            }
        }

        public static void Error(string errorString)
        {
            if (Logger != null)
            {
                Logger.Error(errorString);
            }
        }

        /// <summary>
        /// Overloads taking an exception forward it alongside the message rather than folding it
        /// into the text.
        /// </summary>
        public static void Error(string message, Exception exception)
        {
            if (Logger != null)
            {
                Logger.Error(message, exception);
            }
        }

        public static void ErrorFormatted(string errorString, params object[] args)
        {
            if (Logger != null)
            {
                Logger.ErrorFormatted(errorString, args);
            }
        }

        public static void Fatal(string message)
        {
            if (Logger != null)
            {
                Logger.Fatal(message);
            }
        }

        public static void Fatal(string message, Exception exception)
        {
            if (Logger != null)
            {
                Logger.Fatal(message, exception);
            }
        }

        public static void FatalFormatted(string message, params object[] args)
        {
            if (Logger != null)
            {
                Logger.FatalFormatted(message, args);
            }
        }

        public static void Info(string message)
        {
            if (Logger != null)
            {
                Logger.Info(message);
            }
        }

        public static void Info(string message, Exception exception)
        {
            if (Logger != null)
            {
                Logger.Info(message, exception);
            }
        }

        public static void InfoFormatted(string message, params object[] args)
        {
            if (Logger != null)
            {
                Logger.InfoFormatted(message, args);
            }
        }

        public static void Warn(string message)
        {
            if (Logger != null)
            {
                Logger.Warn(message);
            }
        }

        public static void Warn(string message, Exception exception)
        {
            if (Logger != null)
            {
                Logger.Warn(message, exception);
            }
        }

        public static void WarnFormatted(string message, params object[] args)
        {
            if (Logger != null)
            {
                Logger.WarnFormatted(message, args);
            }
        }
    }
}
