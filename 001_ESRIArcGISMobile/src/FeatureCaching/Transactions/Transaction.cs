/*
 * Base for feature-cache write operations that run on the cache's writing thread while the caller
 * blocks. Execute runs at most once per instance: it queues a cached delegate with the
 * MobileCache, then waits on a ManualResetEvent until Complete signals it. Subclasses supply the
 * parameterless ExecuteOnWritingThread, which returns an object describing the changed data; a
 * thrown exception is stored in Result, which Execute hands back. After signalling, Complete turns
 * that object into DataChanged notifications on the FeatureSource. Subclasses report feature id
 * changes to the cache through OnFeaturesChanged.
 */
using System;
using System.Threading;
using System.Collections.Generic;
using ESRI.ArcGIS.Mobile.CoreApi;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.FeatureCaching.Transactions
{
    internal abstract class Transaction : IDisposable
    {
        /// <summary>
        /// Only Complete sets this, and Execute waits on it, so it is the sole hand-off from the
        /// writing thread back to the caller.
        /// </summary>
        private readonly ManualResetEvent _event;
        private readonly TransactionCallbackDelegate _executeDelegate;
        /// <summary>
        /// Starts at 0 and is switched to 1 atomically by the first Execute call.
        /// </summary>
        private int _executed;

        protected Transaction(FeatureSource featureSource)
        {
            _event = new ManualResetEvent(false);
            FeatureSource = featureSource;
            // The delegate is built once, so each enqueue passes the same instance.
            _executeDelegate = ExecuteOnWritingThread;
        }

        public FeatureSource FeatureSource { get; private set; }

        private MobileCache MobileCache
        {
            get { return FeatureSource.MobileCache; }
        }

        /// <summary>
        /// Stays null on success or abort; otherwise holds the exception thrown by the subclass
        /// work.
        /// </summary>
        protected Exception Result { get; set; }

        /// <summary>
        /// Invoke the OnDataChanged implementation for event args, a list of event args or a non-empty envelope
        /// </summary>
        void OnDataChangedHelper(object userState)
        {
            // The state is tried as a single args object, then as a list, then as an envelope; any
            // other type raises nothing.
            var args = userState as DataChangedEventArgs;
            if (args != null)
            {
                FeatureSource.OnDataChanged(args);
                return;
            }
            var argss = userState as IList<DataChangedEventArgs>;
            if (argss != null)
            {
                foreach (DataChangedEventArgs arg in argss)
                {
                    // Null entries in the list are skipped, not treated as errors.
                    if (arg != null)
                        FeatureSource.OnDataChanged(arg);
                }
                return;
            }

            var envelope = userState as Envelope;
            if (envelope != null)
            {
                // An empty envelope raises no event.
                if (envelope.IsEmpty)
                    return;

                FeatureSource.OnDataChanged(new DataChangedEventArgs(envelope));
            }
        }

        public static string GetTransactionErrorString(TransactionErrors transactionErrorCode)
        {
            switch (transactionErrorCode)
            {
                case TransactionErrors.WrittingError:
                    return "Cannot persist the updated row";

                case TransactionErrors.NewFeatureAlreadyExists:
                    return "Feature already exists";

                case TransactionErrors.InvalidFIDForNewFeature:
                    return "Invalid Fid for a new feature";

                case TransactionErrors.FeatureIsDeleted:
                    return "Feature is deleted";

                case TransactionErrors.InvalidDataStructure:
                    return "Invalid feature";

                case TransactionErrors.InvalidFIDForOriginalFeature:
                    return "Invalid Fid for an original feature";

                case TransactionErrors.FeatureAlreadyExists:
                    return "Cannot add feature, it already exists in the cache";

                // Codes without a case map to an empty string.
                default:
                    return string.Empty;
            }
        }

        public Exception Execute()
        {
            // The first call swaps 0 for 1 and gets 0 back, so it proceeds; every later call gets
            // 1 and returns null at once, even while the first is still waiting.
            if (Interlocked.CompareExchange(ref _executed, 1, 0) == 1)
                return null;

            // Execute the transaction on the writing thread.
            MobileCache.EnqueueTransaction(_executeDelegate);
            // This wait has no timeout; it ends only when Complete sets the event.
            _event.WaitOne();
            return Result;
        }

        private void ExecuteOnWritingThread(bool abort)
        {
            // On abort no work runs and no change is reported, but the waiting caller is still
            // released.
            if (abort)
            {
                Complete(null);
                return;
            }

            object dataChangedObject = null;
            try
            {
                dataChangedObject = ExecuteOnWritingThread();
            }
            catch (Exception e)
            {
                Result = e;
            }
            finally
            {
                // Running Complete in finally releases the caller even when the work throws; the
                // data-changed object is then still null, so no notification is raised.
                Complete(dataChangedObject);
            }
        }

        protected abstract object ExecuteOnWritingThread();

        /// <summary>
        /// The event is private, so an override must call this base method or Execute never
        /// returns.
        /// </summary>
        protected virtual void Complete(object dataChangedObject)
        {
            // The event is set before notifications are raised, so Execute can return while
            // DataChanged handlers are still running.
            _event.Set();
            if (dataChangedObject == null)
                return;

            OnDataChangedHelper(dataChangedObject);
        }

        protected void OnFeaturesChanged(FeaturesChangedType type, IList<int> fids)
        {
            FeatureSource featureSource = FeatureSource;
            if (featureSource == null)
                return;

            // A null or empty id list raises nothing.
            if (fids == null || fids.Count == 0)
                return;

            OnFeaturesChanged(new FeaturesChangedEventArgs(featureSource, type, fids));
        }

        protected void OnFeaturesChanged(FeaturesChangedType type, IList<int> fids, IList<int> newFids)
        {
            FeatureSource featureSource = FeatureSource;
            if (featureSource == null)
                return;

            if (fids == null || fids.Count == 0)
                return;

            OnFeaturesChanged(new FeaturesChangedEventArgs(featureSource, type, fids, newFids));
        }

        private void OnFeaturesChanged(FeaturesChangedEventArgs args)
        {
            // Feature id changes are raised on the cache, not on the FeatureSource.
            FeatureSource.MobileCache.OnFeaturesChanged(args);
        }

        protected virtual void Dispose(bool disposing)
        {
            // The event is closed only on an explicit Dispose.
            if (!disposing)
                return;
            _event.Close();
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
