/*
 * Logging contract with five levels (debug, info, warn, error, fatal), each offering a level
 * check, plain messages with or without an exception, and formatted messages with an optional
 * format provider.
 */
using System;

namespace SELVEREN.Common.Logging
{
    public interface ILogger
    {
        /// <summary>
        /// Lets a caller test a level before building an expensive message that would be discarded
        /// anyway.
        /// </summary>
        bool IsDebugEnabled { get; }
        bool IsErrorEnabled { get; }
        bool IsFatalEnabled { get; }
        bool IsInfoEnabled { get; }
        bool IsWarnEnabled { get; }

        void Debug(object message);
        void Debug(object message, Exception exception);

        /// <summary>
        /// The formatted variants take a composite format string and its arguments; the overload
        /// with an IFormatProvider controls culture-specific formatting such as decimal separators.
        /// </summary>
        void DebugFormatted(IFormatProvider formatProvider, string messageFormat, params object[] messageParameters);
        void DebugFormatted(string messageFormat, params object[] messageParameters);

        void Error(object message);
        void Error(object message, Exception exception);

        void ErrorFormatted(IFormatProvider formatProvider, string messageFormat, params object[] messageParameters);
        void ErrorFormatted(string messageFormat, params object[] messageParameters);

        void Fatal(object message);
        void Fatal(object message, Exception exception);

        void FatalFormatted(IFormatProvider formatProvider, string messageFormat, params object[] messageParameters);
        void FatalFormatted(string messageFormat, params object[] messageParameters);

        void Info(object message);
        void Info(object message, Exception exception);

        void InfoFormatted(IFormatProvider formatProvider, string messageFormat, params object[] messageParameters);
        void InfoFormatted(string messageFormat, params object[] messageParameters);

        void Warn(object message);
        void Warn(object message, Exception exception);

        void WarnFormatted(IFormatProvider formatProvider, string messageFormat, params object[] messageParameters);
        void WarnFormatted(string messageFormat, params object[] messageParameters);
    }
}
