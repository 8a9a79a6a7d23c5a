/*
 * Carries one background I/O error to subscribers: a message, an integer code from the constants
 * below, and, depending on the constructor used, a stack trace and the exception itself. All
 * fields are readonly, so the args cannot change once built.
 */
using System;

namespace SELVEREN.Aspect.BackgroundIo
{
  public class BackgroundIoErrorArgs : EventArgs
  {
      public const int PARSE_ERROR = 0;
      public const int IO_EXCEPTION = 1;
      public const int INCORRECT_FILE_FORMAT =2;
      public const int INVALID_INPUT = 3;
      public const int GENERIC_ERROR = 4;
      public const int BUSY = 5;
      public const int EXPORT_ERROR = 6;

      /// <summary>
      /// Error codes by how bad the error is.
      /// </summary>
      public static class ErrorLevel
      {
          /// <summary>
          /// Fatal has the same value as EXPORT_ERROR (6), and it is the only level defined here.
          /// </summary>
          public const int Fatal = EXPORT_ERROR;
      }

      private readonly string _stackTrace;
      private readonly string _msg;
      private readonly Exception _exception;
      private readonly int _errorCode;

    /// <summary>
    /// Leaves Exception null, and the stack trace is passed in as text.
    /// </summary>
    public BackgroundIoErrorArgs(string msg, string stackTrace, int errorCode)
    {
      _msg = msg;
      _stackTrace = stackTrace;
      _errorCode = errorCode;
    }

    /// <summary>
    /// Leaves both StackTrace and Exception null.
    /// </summary>
    public BackgroundIoErrorArgs(string message, int errorCode)
    {
      _msg = message;
      _errorCode = errorCode;
    }

    /// <summary>
    /// Reads ex.StackTrace at once, so passing a null ex throws a NullReferenceException here.
    /// </summary>
    public BackgroundIoErrorArgs(string message, Exception ex, int errorCode)
    {
      _msg = message;
      _stackTrace = ex.StackTrace;
      _exception = ex;
      _errorCode = errorCode;
    }

    public string StackTrace
    {
      get { return _stackTrace; }
    }

    public string Message
    {
      get { return _msg; }
    }

    public Exception Exception
    {
        get { return _exception; }
    }

    public int ErrorCode
    {
        get { return _errorCode; }
    }
  }
}
