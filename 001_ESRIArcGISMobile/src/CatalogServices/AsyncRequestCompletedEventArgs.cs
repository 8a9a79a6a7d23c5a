using System;
using System.ComponentModel;

namespace ESRI.ArcGIS.Mobile.CatalogServices
{
    /// <summary>
    /// Provides data for the completed asynchronous operation.
    /// </summary>
    /// <typeparam name="T">The type of the Result.</typeparam>
    public class AsyncRequestCompletedEventArgs<T> : AsyncCompletedEventArgs
    {
        private T _result;

        /// <summary>
        /// Initializes a new instance of the AsyncRequestCompletedEventArgs class.
        /// </summary>
        /// <param name="value">The result of an asynchronous operation.</param>
        /// <param name="ex">The error that occurred.</param>
        /// <param name="cancelled">Indicates whether the operation was cancelled.</param>
        /// <param name="userState">The unique identifier for the asynchronous task. </param>
        public AsyncRequestCompletedEventArgs(T value, Exception ex, bool cancelled, object userState)
            : base(ex, cancelled, userState)
        {
            // The result is stored even when an error is passed, but the getter only hands it out
            // on success.
            Result = value;
        }

        /// <summary>
        /// Gets the result object that is available from the AsyncRequestCompletedEventArgs.
        /// </summary>
        public T Result
        {
            // RaiseExceptionIfNecessary throws when the operation failed or was cancelled, so
            // reading Result after an error or cancel throws instead of returning a default value.
            get { RaiseExceptionIfNecessary(); return _result; }
            private set { _result = value; }
        }
    }
}
