using System;
using System.Collections.Generic;
using System.Threading;
using System.Diagnostics;

namespace ESRI.ArcGIS.Mobile.MobileServices.Transactions
{
	/// <summary>
	/// Process write transactions on  dedicated thread
	/// </summary>
	/// <remarks>
	/// All write transactions on threaded cache means using transaction manager and eliminating
	/// concurrent writes SQLite issues.
	/// </remarks>
	class TransactionManager
	{
		private IntPtr m_cacheHandle;
		/// <summary>
		/// An AutoResetEvent keeps one signal. A Set made between the empty-queue check and WaitOne
		/// in ProcessTransactions is therefore not lost.
		/// </summary>
		private AutoResetEvent m_startProcessingTransactions = new AutoResetEvent(false);
		private Queue<TransactionCallbackDelegate> m_pendingTransactions = new Queue<TransactionCallbackDelegate>(); // List of (postwithresults) transactions in transaction thread queue
		/// <summary>
		/// This event starts signaled and works as a lock: WaitOne takes it and Set releases it.
		/// Every WaitOne needs a matching Set in a finally block.
		/// </summary>
		private AutoResetEvent m_pendingTransactionsSync = new AutoResetEvent(true); // lock for transactions queue
		private volatile bool m_stopTransactionsThread;
		private Thread m_transactionsThread;

		public TransactionManager(IntPtr cacheHandle)
		{
			m_cacheHandle = cacheHandle;

			//Start transactions queue processing dedicated thread
			m_stopTransactionsThread = false;
			m_transactionsThread = new Thread(ProcessTransactions);
			m_transactionsThread.IsBackground = true;
			m_transactionsThread.Name = "MobileService Transactions Thread";
			m_transactionsThread.Start();
		}

		/// <summary>
		/// Stop processing of write transactions.
		/// </summary>
		/// <remarks>
		/// When this method is called, all pending transactions are simply dequeued and not handled
		/// as well as the current transaction being handled (if any). If the transaction involves
		/// drawing or querying a feature layer and ends up being called, it will simply return null.
		/// </remarks>
		public void Close()
		{
			if (m_transactionsThread == null)
				return;

			// The stop flag is set before the wake-up signal, so the woken thread sees the flag
			// and leaves its loop.
			m_stopTransactionsThread = true;
			m_startProcessingTransactions.Set();
			// Joining is skipped when Close runs on the transactions thread itself, because a
			// thread cannot wait for itself to end.
			if (InvokeRequired)
				m_transactionsThread.Join();
			// Once this is null, EnqueueTransaction runs callbacks inline with true on the calling
			// thread.
			m_transactionsThread = null;

			m_pendingTransactionsSync.WaitOne();
			try
			{
				TransactionCallbackDelegate del;
				// Every callback still queued is invoked once, with true, on the thread that
				// calls Close.
				while ((del = NextTransactionToProcess()) != null)
					del(true);
			}
			finally
			{
				m_pendingTransactionsSync.Set();
			}
		}

		/// <summary>
		/// Invoke a sync transactions method for read/write transaction (post with results) 
		/// </summary>
		/// <remarks>
		/// Sync transactions used when we need results from queried features as part of the query itself
		/// so the calling thread will wait until the query will be done 
		/// on the transactions queue thread.
		/// </remarks>
		/// <param name="transactionCallback">The transaction callback delegate which should be invoked on the working thread of the transaction manager.</param>
		internal void EnqueueTransaction(TransactionCallbackDelegate transactionCallback)
		{
			//If transactions thread is not used.
			if (m_transactionsThread == null)
			{
				// With no transactions thread, the callback runs synchronously on the caller and
				// receives true.
				transactionCallback(true);
				return;
			}

			bool enqueued = false;
			m_pendingTransactionsSync.WaitOne();
			try 
			{
				if (m_transactionsThread != null)
				{
					m_pendingTransactions.Enqueue(transactionCallback);
					m_startProcessingTransactions.Set();
					enqueued = true;
				}
			}
			finally
			{
				m_pendingTransactionsSync.Set();
			}
			if (!enqueued)
				transactionCallback(true);
		}

		/// <summary>
		/// Fetch the next transaction from the transactions queue
		/// </summary>
		/// <returns>Callback to invoke next</returns>
		/// <remarks>
		/// Must me called from inside the transactions thread with lock.
		/// </remarks>
		private TransactionCallbackDelegate NextTransactionToProcess()
		{
			if (m_pendingTransactions.Count > 0)
			{
				TransactionCallbackDelegate del = m_pendingTransactions.Dequeue();
				return del;
			}
			return null;
		}

		private void ProcessTransactions()
		{
			try
			{
				while (!m_stopTransactionsThread)
				{
					TransactionCallbackDelegate cb = null;
					m_pendingTransactionsSync.WaitOne();
					try
					{
						cb = NextTransactionToProcess();
					}
					finally
					{
						m_pendingTransactionsSync.Set();
					}
					// The cache is flushed each time the queue runs empty, once after a burst
					// rather than after every transaction.
					if (cb == null)
					{
						FlushCacheData();
						m_startProcessingTransactions.WaitOne();
					}
					else
						cb(false);
				}
			}
			catch (ThreadAbortException)
			{
			}
		}

		/// <summary>
		/// Calls native method to flush changes to the database
		/// </summary>
		/// <remarks>
		/// This method is called whenever there are no pending transactions,
		/// so the latest changes are flushed to SQLite.
		/// </remarks>
		private void FlushCacheData() 
		{	
			NativeMethods.MobileCache_Flush(m_cacheHandle);
		}

		/// <summary>
		/// Gets whether the calling thread is other than the transactions processing thread.
		/// </summary>
		public bool InvokeRequired
		{
			get
			{
				return (Thread.CurrentThread != m_transactionsThread);
			}
		}

	}
}
