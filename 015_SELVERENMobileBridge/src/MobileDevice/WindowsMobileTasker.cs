using System;
using System.Linq;
using SELVEREN.Common.Tasks;

namespace SELVEREN.MobileBridge.MobileDevice
{
    /// <summary>
    /// Class to wrap mobile device operations and rethrow them as the specified generic exception type.
    /// </summary>
    /// <typeparam name="T">The exception type to rethrow the mobile device exceptions as. Generally T will be some type that derives from <see cref="MobileDeviceException"/>.</typeparam>
    public class WindowsMobileTasker<T> where T : Exception
    {
        /// <summary>
        /// Every operation runs through this broker so failures can be rethrown as T.
        /// </summary>
        protected readonly TaskBroker TaskBroker;

        /// <summary>
        /// Intializes a new instance of the WindowsMobileTasker.
        /// </summary>
        /// <param name="taskBroker"></param>
        public WindowsMobileTasker(TaskBroker taskBroker)
        {
            if (taskBroker == null)
                throw new ArgumentNullException("taskBroker");
            TaskBroker = taskBroker;
        }


        /// <summary>
        /// Catch method for running Actions.
        /// </summary>
        /// <param name="action"></param>
        internal void RunTask(Action action)
        {
            try
            {
                TaskBroker.RunTask(action);
            }
            catch (AggregateException ex)
            {
                Exception wrappingException = GetException(ex);
                throw wrappingException;
            }
            catch (Exception ex)
            {
                // Any exception, not only device errors, is rethrown as T, losing its original
                // type except as the inner exception.
                throw GetException(ex);
            }
            
        }

        internal U RunTask<U>(Func<U> func)
        {
            try
            {
                return TaskBroker.RunTask<U>(func);
            }
            catch (AggregateException ex)
            {
                Exception wrappingException = GetException(ex);
                throw wrappingException;
            }
            catch (Exception ex)
            {
                throw GetException(ex);
            }
        }
        
        private static Exception GetException(AggregateException ex)
        {
            Exception wrappingException = null;
            // Takes the first RAPI or COM inner exception; TakeWhile stops iterating once one is
            // found.
            foreach (var innerException in ex.InnerExceptions.TakeWhile(exception => wrappingException == null))
            {
                if (innerException is System.Devices.RapiException)
                    wrappingException = innerException;
                if (innerException is System.Runtime.InteropServices.COMException)
                    wrappingException = innerException;
            }
            if (wrappingException == null)
            {
                // With no recognised inner exception, the flattened aggregate is wrapped so nested
                // exceptions stay reachable.
                wrappingException = ex.Flatten();
            }
            return GetException(wrappingException);
        }

        private static Exception GetException(Exception ex)
        {
            // T must have a public (string, Exception) constructor, or this throws
            // MissingMethodException at runtime.
            return (Exception)Activator.CreateInstance(typeof(T), ex.Message, ex);
        }
    }
}
