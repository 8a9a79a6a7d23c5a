/*
 * Adapts a log4net logger to ILogger so code depending on ILogger logs through log4net. A
 * constructor picks the underlying logger once, by name, by type or from the running application's
 * name, and keeps it in a read-only field. Every level check and logging call then forwards
 * straight to that logger, so what is written, and where, is decided by the log4net configuration.
 */
using log4net;
using System;

namespace SELVEREN.Common.Logging
{
    public class Log4NetLogger : ILogger
    {
        /// <summary>
        /// Set in exactly one constructor and never replaced, so an instance logs under the same
        /// logger for its whole life.
        /// </summary>
        private readonly ILog _logger;
        public Log4NetLogger(string loggerName)
        {
            // A null name is rejected with ArgumentNullException before log4net is asked for a
            // logger.
            if (loggerName == null)
            {
                throw new ArgumentNullException("loggerName");
            }

            _logger = LogManager.GetLogger(loggerName);
        }

        /// <summary>
        /// log4net names a type's logger after the type's full name, so loggers made this way
        /// follow the namespace hierarchy.
        /// </summary>
        public Log4NetLogger(Type type)
        {
            if (type == null)
            {
                throw new ArgumentNullException("type");
            }

            _logger = LogManager.GetLogger(type);
        }

        public Log4NetLogger()
        {
            // Takes the name from the application domain's friendly name: "Inventory.exe" gives
            // "Inventory". Replace is case-sensitive and removes every match, so "Inventory.EXE"
            // stays as it is and "a.exe.b.exe" becomes "a.b".
            _logger = LogManager.GetLogger(AppDomain.CurrentDomain.FriendlyName.Replace(".exe", string.Empty));
        }
        
        /// <summary>
        /// These properties report the wrapped logger's level checks, so callers can skip building
        /// messages that would be dropped.
        /// </summary>
        public bool IsDebugEnabled
        {
            get
            {
                return _logger.IsDebugEnabled;
            }
        }

        public bool IsErrorEnabled
        {
            get
            {
                return _logger.IsErrorEnabled;
            }
        }

        public bool IsFatalEnabled
        {
            get
            {
                return _logger.IsFatalEnabled;
            }
        }

        public bool IsInfoEnabled
        {
            get
            {
                return _logger.IsInfoEnabled;
            }
        }

        public bool IsWarnEnabled
        {
            get
            {
                return _logger.IsWarnEnabled;
            }
        }

        public void Debug(object message)
        {
            _logger.Debug(message);
        }

        public void Debug(object message, Exception exception)
        {
            _logger.Debug(message, exception);
        }

        /// <summary>
        /// The Formatted methods pass the format string and arguments to log4net's matching Format
        /// call; ("{0} rows in {1}", 5, "Orders") logs "5 rows in Orders".
        /// </summary>
        public void DebugFormatted(IFormatProvider formatProvider, string messageFormat, params object[] messageParameters)
        {
            _logger.DebugFormat(formatProvider, messageFormat, messageParameters);
        }

        public void DebugFormatted(string messageFormat, params object[] messageParameters)
        {
            _logger.DebugFormat(messageFormat, messageParameters);
        }

        public void Error(object message)
        {
            _logger.Error(message);
        }

        public void Error(object message, Exception exception)
        {
            _logger.Error(message, exception);
        }

        /// <summary>
        /// With a provider, its culture decides the formatting, so 1.5 can appear as "1,5" under a
        /// culture that uses a decimal comma.
        /// </summary>
        public void ErrorFormatted(IFormatProvider formatProvider, string messageFormat, params object[] messageParameters)
        {
            _logger.ErrorFormat(formatProvider, messageFormat, messageParameters);
        }

        public void ErrorFormatted(string messageFormat, params object[] messageParameters)
        {
            _logger.ErrorFormat(messageFormat, messageParameters);
        }

        public void Fatal(object message)
        {
            _logger.Fatal(message);
        }

        public void Fatal(object message, Exception exception)
        {
            _logger.Fatal(message, exception);
        }

        public void FatalFormatted(IFormatProvider formatProvider, string messageFormat, params object[] messageParameters)
        {
            _logger.FatalFormat(formatProvider, messageFormat, messageParameters);
        }

        public void FatalFormatted(string messageFormat, params object[] messageParameters)
        {
            _logger.FatalFormat(messageFormat, messageParameters);
        }

        public void Info(object message)
        {
            _logger.Info(message);
        }

        public void Info(object message, Exception exception)
        {
            _logger.Info(message, exception);
        }

        public void InfoFormatted(IFormatProvider formatProvider, string messageFormat, params object[] messageParameters)
        {
            _logger.InfoFormat(formatProvider, messageFormat, messageParameters);
        }

        public void InfoFormatted(string messageFormat, params object[] messageParameters)
        {
            _logger.InfoFormat(messageFormat, messageParameters);
        }

        public void Warn(object message)
        {
            _logger.Warn(message);
        }

        public void Warn(object message, Exception exception)
        {
            _logger.Warn(message, exception);
        }

        public void WarnFormatted(IFormatProvider formatProvider, string messageFormat, params object[] messageParameters)
        {
            _logger.WarnFormat(formatProvider, messageFormat, messageParameters);
        }

        /// <summary>
        /// Like every method here, this adds no checks of its own; null arguments reach log4net
        /// unchanged.
        /// </summary>
        public void WarnFormatted(string messageFormat, params object[] messageParameters)
        {
            _logger.WarnFormat(messageFormat, messageParameters);
        }
    }
}
