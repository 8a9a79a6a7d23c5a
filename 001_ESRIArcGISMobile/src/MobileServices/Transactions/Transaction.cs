/*
 * Runs a cache write on a writing thread while the caller blocks until it finishes. Execute
 * enqueues the wrapped delegate with the mobile cache once per instance, then waits on a
 * manual-reset event. The writing-thread callback runs the subclass's work and stores any
 * exception as Result. Complete then signals the event and raises data-changed notifications from
 * the object the subclass returned.
 */
using System;
using System.Collections.Generic;
using System.Threading;

using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.MobileServices.Transactions
{
	internal abstract class Transaction
	{
		private ManualResetEvent m_event;
		/// <summary>
		/// Set from 0 to 1 atomically, so only the first Execute enqueues work.
		/// </summary>
		private int m_executed;
		private MobileCacheLayer m_layer;
		private Exception m_exception;
		private TransactionCallbackDelegate m_executeDelegate;

		protected abstract object ExecuteOnWritingThread();

		protected Transaction(MobileCacheLayer layer)
		{
			m_event = new ManualResetEvent(false);
			m_layer = layer;
			m_executeDelegate = new TransactionCallbackDelegate(ExecuteOnWritingThread);
		}

		public MobileCacheLayer Layer
		{
			get { return m_layer; }
		}

		private MobileCache MobileCache
		{
			get { return this.Layer.MobileCache; }
		}

		protected Exception Result
		{
			get { return m_exception; }
			set { m_exception = value; }
		}

		/// <summary>
		/// userState may be one DataChangedEventArgs, a list of them with null entries skipped, or
		/// an Envelope; an empty envelope or any other type raises nothing.
		/// </summary>
		private void OnDataChangedHelper(object userState)
		{
			DataChangedEventArgs args = userState as DataChangedEventArgs;
			if (args != null)
			{
				this.Layer.OnDataChanged(args);
				return;
			}
			IList<DataChangedEventArgs> argList = userState as IList<DataChangedEventArgs>;
			if (argList != null)
			{
				foreach (DataChangedEventArgs a in argList)
				{
					if (a != null)
						this.Layer.OnDataChanged(a);
				}
				return;
			}
			Envelope extent = userState as Envelope;
			if (extent != null)
			{
				if (extent.IsEmpty)
					return;
				this.Layer.OnDataChanged(new DataChangedEventArgs(extent));
			}
		}

		/// <summary>
		/// Returns the message associated with the transaction error enumeration value.
		/// </summary>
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
			default:
				return string.Empty;
			}
		}

		public Exception Execute()
		{
			// A repeat call returns null at once without waiting, whatever the first call's
			// outcome.
			if (Interlocked.CompareExchange(ref m_executed, 1, 0) == 1)
			{
				return null;
			}
			this.MobileCache.EnqueueTransaction(m_executeDelegate);
			// Released only when Complete sets the event, after the work or after an abort.
			m_event.WaitOne();
			return Result;
		}

		private void ExecuteOnWritingThread(bool abort)
		{
			if (abort)
			{
				// An abort still signals the event, so the waiting caller is released, and it
				// raises no notifications.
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
				Complete(dataChangedObject);
			}
		}

		protected virtual void Complete(object dataChangedObject)
		{
			// The event is set before notifications are raised, so Execute may return while
			// data-changed handlers still run on the writing thread.
			m_event.Set();
			if (dataChangedObject == null)
				return;
			OnDataChangedHelper(dataChangedObject);
		}

		protected void OnFeaturesChanged(FeaturesChangedType type, IList<int> fids)
		{
			FeatureLayer featureLayer = this.Layer as FeatureLayer;
			if (featureLayer == null)
				return;
			// Nothing is raised for a non-feature layer or a null or empty fid list.
			if ((fids == null) || (fids.Count == 0))
				return;
			OnFeaturesChanged(new FeaturesChangedEventArgs(featureLayer, type, fids));
		}

		protected void OnFeaturesChanged(FeaturesChangedType type, IList<int> fids, IList<int> newFids)
		{
			FeatureLayer featureLayer = this.Layer as FeatureLayer;
			if (featureLayer == null)
				return;
			if ((fids == null) || (fids.Count == 0))
				return;
			OnFeaturesChanged(new FeaturesChangedEventArgs(featureLayer, type, fids, newFids));
		}

		private void OnFeaturesChanged(FeaturesChangedEventArgs args)
		{
			this.Layer.MobileCache.OnFeaturesChanged(args);
		}
	}
}
