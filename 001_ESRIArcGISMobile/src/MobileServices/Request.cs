using System;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Threading;
using System.Net.NetworkInformation;

using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.FeatureCaching.Synchronization;


namespace ESRI.ArcGIS.Mobile.MobileServices
{
	/// <summary>
	/// Provides data for event AsyncCompleted.
	/// </summary>
	public class AsyncCompletedEventArgs : EventArgs
	{
		/// <summary>
		/// Set once in the constructor and read only afterwards.
		/// </summary>
		private bool m_canceled;
		private Exception m_error;
		private object m_state;
		/// <summary>
		/// Creates a new instance of the AsyncCompletedEventArgs class.
		/// </summary>
		/// <param name="error">Error that occurred during the asynchronous operation, if any. </param>
		/// <param name="canceled">true to indicate that the operation was canceled; otherwise, false. </param>
		/// <param name="userState"> Unique identifier for the asynchronous operation. </param>
		public AsyncCompletedEventArgs(Exception error, bool canceled, object userState)
		{
			m_error = error;
			m_canceled = canceled;
			m_state = userState;
		}

		/// <summary>
		/// Gets a value indicating whether an asynchronous operation has been canceled.
		/// </summary>
		[Obsolete("Use instead Canceled.")]
		public bool Cancelled
		{
			get { return m_canceled; }
		}

		/// <summary>
		/// Gets a value indicating whether an asynchronous operation has been canceled.
		/// </summary>
		public bool Canceled
		{
			get { return m_canceled; }
		}

		/// <summary>
		/// Gets any error that occurred during an asynchronous operation.
		/// </summary>
		public Exception Error
		{
			get { return m_error; }
		}

		/// <summary>
		/// Gets the unique identifier for the asynchronous operation.
		/// </summary>
		public object UserState
		{
			get { return m_state; }
		}
	}

	/// <summary>
	/// Provides data for event RequestCompleted.
	/// </summary>
	/// <remarks>The <see cref="ESRI.ArcGIS.Mobile.MobileServices.RequestCompletedEventArgs"/> 
	/// class supports the .NET Compact Framework infrastructure and is not intended to be 
	/// used directly from your code.</remarks>
	[EditorBrowsable(EditorBrowsableState.Never)]
	[Obsolete]
	public class RequestCompletedEventArgs : AsyncCompletedEventArgs
	{
		readonly Request m_request;
		/// <summary>
		/// Creates a new instance of the RequestCompletedEventArgs class with the specified <see cref="System.Exception"/>, 
		/// indicator than an asynchronous operation has cancelled, and <see cref="ESRI.ArcGIS.Mobile.MobileServices.Request"/> object.
		/// </summary>
		/// <param name="exception">The <see cref="System.Exception"/> occurred if there was one.</param>
		/// <param name="canceled">An indicator than an asynchronous operation has cancelled.</param>
		/// <param name="request">The <see cref="ESRI.ArcGIS.Mobile.MobileServices.Request"/> object to associate in the resulting RequestCompletedEventArgs instance.</param>
		/// <remarks>The <see cref="ESRI.ArcGIS.Mobile.MobileServices.RequestCompletedEventArgs"/> 
		/// class supports the .NET Compact Framework infrastructure and is not intended to be 
		/// used directly from your code.</remarks>
		public RequestCompletedEventArgs(Exception exception, bool canceled, Request request)
			: base(exception, canceled, request.AsyncState)
		{
			m_request = request;
		}

		/// <summary>
		/// Gets the <see cref="ESRI.ArcGIS.Mobile.MobileServices.Request"/> object associated with 
		/// the RequestCompletedEventArgs instance.
		/// </summary>
		public Request Request
		{
			get
			{
				return m_request;
			}
		}
	}


	/// <summary>
	/// Request object represents an asynchronous request.
	/// </summary>
	/// <remarks>
	/// Use Request.Status and Request.Statistics to view more information about 
	/// the request. e.g. if it was canceled, or how many bytes was transferred,
	/// </remarks>
	/// <example>
	/// Here is an example how to wait for an asynchronous request to finish.
	/// <code>
	/// Request req = featureLayer.SynchronizeAsync(getRealtimeDataOnly);
	/// req.WaitOne();
	/// 
	/// if(req.Status == RequestStatus.Failed)
	/// {
	///		Debug.WriteLine(req.Exception.ToString());
	///	}
	/// </code>
	/// </example>	
	/// <seealso cref="ESRI.ArcGIS.Mobile.MobileServices.RequestManager"/>
	/// 
	[Obsolete]
	[EditorBrowsable(EditorBrowsableState.Never)]
	public abstract class Request : IAsyncResult, IDisposable
	{
		/// <summary>
		/// Shared across all requests. The two flags below hold 0 or 1 and are read and written
		/// only through Interlocked, so other threads see a consistent value.
		/// </summary>
		private static int _idNext;
		private int _intCanceled;
		private int _intCompleted;
		
#region IAsyncResult

		private object m_asyncState;
		/// <summary>
		/// Gets the state of Request object.
		/// </summary>
		public object AsyncState
		{
			get { return this.m_asyncState; }
			private set { m_asyncState = value; }
		}

		private ManualResetEvent m_asyncWaitHandle;
		/// <summary>
		/// Gets a <see cref="System.Threading.WaitHandle"/> that is used to wait 
		/// for an asynchronous request to complete.
		/// </summary>
		/// <remarks>
		/// To wait on the handle, use the the ESRI.ArcGIS.Mobile.MobileServices.Request.WaitOne method. 
		/// You can wait until it is signaled by calling the WaitOne method, or block 
		/// your application until it is signaled by calling the WaitOne method.
		/// </remarks>
		/// <seealso cref="WaitOne()"/>
		[EditorBrowsable(EditorBrowsableState.Never)]
		[Obsolete]
		public WaitHandle AsyncWaitHandle
		{
			get { return m_asyncWaitHandle; }
			// Stored as a ManualResetEvent, so any other WaitHandle type fails the cast. It is
			// null after Dispose.
			private set { m_asyncWaitHandle = (ManualResetEvent)value; }
		}

		/// <summary>
		/// Waits for the request to finish.
		/// </summary>
		/// <returns>true when the request has finished</returns>
		/// <remarks>This blocks the thread. Don't use it in UI thread.</remarks>
		public bool WaitOne()
		{
			// The handle is null after Dispose, so wait only on a request that has not been
			// disposed.
			return this.m_asyncWaitHandle.WaitOne();
		}

		/// <summary>
		/// Waits for the request to finish.
		/// </summary>
		/// <param name="millisecondsTimeout">Specify the maximum number of milliseconds to wait. Use -1 for no time-out.</param>
		/// <param name="exitContext"><value>true</value> to exit the synchronization domain for the context before waiting; otherwise, <value>false</value>.</param>
		/// <returns>
		/// true if the current instance received a signal; otherwise, false if the current instance never received a signal.
		/// </returns>
		/// <remarks>This blocks the thread. Don's use it in UI thread.</remarks>
		public bool WaitOne(int millisecondsTimeout, bool exitContext)
		{
			return this.m_asyncWaitHandle.WaitOne(millisecondsTimeout, exitContext);
		}

		/// <summary>
		/// Gets an indicator if an asynchronous request completed synchronously.
		/// </summary>
		/// <returns>
		/// <value>true</value> if the request completed synchronously; otherwise <value>false</value>.
		/// </returns>
		public bool CompletedSynchronously
		{
			// Always false: completion is reported only through the wait handle and the
			// RequestCompleted path.
			get { return false; }
		}

		/// <summary>
		/// Gets an indicator if the request has completed.
		/// </summary>
		/// <remarks>
		/// Use this method to check weather the request has been completed.
		/// Basically you can replace all Request.WaitOne() calls with
		/// while(!Request.IsCompleted) that does the same thing.
		/// </remarks>
		public bool IsCompleted
		{
			// CompareExchange with 1 and 1 writes only when the value is already 1, so it acts as
			// an atomic read of the flag.
			get { return (Interlocked.CompareExchange(ref _intCompleted, 1, 1) == 1); }
		}

		#endregion

		/// <summary>
		/// Gets unique identfier for each request.
		/// </summary>
		public int Id
		{
			get { return m_id; }
			private set { m_id = value; }
		}          
		private int m_id;

		/// <summary>
		/// Gets the connection to associated mobile service.
		/// </summary>
		internal MobileServiceConnection ServerConnection
		{
			get { return this.MobileService.ServiceConnection; }
		}

		/// <summary>
		/// Gets version of the cache associated with request.
		/// </summary>
		internal CacheVersion CacheVersion
		{
			get { return this.MobileService.CacheVersion; }
		}

		/// <summary>
		/// Gets or sets duaring an asynchronous request, gets an exception that occured.
		/// </summary>
		public Exception Exception
		{
			get { return m_exception; }
			private set { m_exception = value; }
		}          
		private Exception m_exception;
        
		#region MobileService Set/Get Methods [MobileService]
        
		/// <summary>
		/// Gets the mobile service associated with the request.
		/// </summary>
		public MobileService MobileService
		{
			get { return m_mobileService; }
			private set { m_mobileService = value; }
		}          
		private MobileService m_mobileService;
        
		#endregion
        
		#region RequestManager Set/Get Methods [RequestManager]

		RequestManager RequestManager
		{
			get { return m_requestManager; }
			set { m_requestManager = value; }
		}          
		private RequestManager m_requestManager;
       
		#endregion

#pragma warning disable 0809 //Type implicitly inherits 'Obsolete' member 'EventSessionsRequest.Statistics'
		/// <summary>
		/// Gets the statistics about the request.
		/// </summary>
		public RequestStatistic Statistics
		{
			get { return m_statistics; }
			private set { m_statistics = value; }
		}          
		private RequestStatistic m_statistics;
#pragma warning restore 0809

		internal abstract void ExecuteAsync();
		internal abstract void OnCancel();

		internal Request(MobileService mobileService, RequestManager manager, object userState)
		{
			Id = GetNextId();

			MobileService = mobileService;
			RequestManager = manager;
			AsyncState = userState;
			
			Statistics = new RequestStatistic();
			AsyncWaitHandle = new ManualResetEvent(false);
		}

		~Request()
		{
			Dispose(false);
		}

		/// <summary>
		/// Ids start at 1, and 0 is never handed out, even after the counter wraps. The first call
		/// returns 1 and leaves the counter at 2.
		/// </summary>
		static int GetNextId()
		{
			if (_idNext == 0)
				_idNext++;

			return _idNext++;
		}

		/// <summary>
		/// Resubmits a synchronous request with an exlicit initial request.
		/// </summary>
		/// <remarks>The <see cref="ESRI.ArcGIS.Mobile.MobileServices.Request.Resubmit"/> method resets 
		/// the request and associate it with an initial request to the middle tier.</remarks>
		public virtual void Resubmit()
		{
			// Cancel first, so the handle is either already set or OnCancel has run and the wait
			// has returned. Only then are the handle and both flags reset. The request is
			// re-queued after the reset, so the manager never receives it still marked as
			// completed or canceled.
			Cancel();

			((ManualResetEvent)AsyncWaitHandle).Reset();
			Interlocked.Exchange(ref _intCanceled, 0);	// Set this back to false.
			Interlocked.Exchange(ref _intCompleted, 0); // Set this back to false.

			MobileService.RequestManager.AddRequest(this);
		}

		internal void OnRequestCompleted()
		{
			OnRequestCompleted(null);
		}
		
		private void RaiseRequestManagerRequestCompleted(Exception ex)
		{
			if (RequestManager == null)
				return;

			// Canceled is read at completion time, so a cancel that arrives later is not reflected
			// in these event arguments.
			RequestManager.OnRequestCompleted(new RequestCompletedEventArgs(ex, Canceled, this));
		}

		internal virtual void OnRequestCompleted(Exception ex)
		{
			// Only the first completion proceeds; later calls, including repeated ones after a
			// cancel, are ignored until Resubmit clears the flag.
			if (Interlocked.CompareExchange(ref _intCompleted, 1, 0) == 1)
				return;

			// Exception and the timer are set before the handle is signaled, so a waiter released
			// by WaitOne sees their final values.
			Exception = ex;

			Statistics.StopTimer();

			((ManualResetEvent)AsyncWaitHandle).Set();
            
			// The manager is notified after the handle is set, so its handlers can read the
			// finished state without blocking.
			RaiseRequestManagerRequestCompleted(ex);
			
		}

		internal void OnRequestProgressChanged(RequestProgressStep step, RequestProgressState state)
		{
			// Without a manager, progress is not reported.
			if (RequestManager == null)
				return;

			RequestProgressChangedEventArgs progressValue =
				new RequestProgressChangedEventArgs(this, step, state, AsyncState);

			RequestManager.OnRequestProgressChanged(progressValue);
		}

		/// <summary>
		/// Gets an indicator if the asynchronous requet was canceled.
		/// </summary>
		[Obsolete("Use Canceled instead."), EditorBrowsable(EditorBrowsableState.Never)]
		public bool Cancelled
		{
			get { return Interlocked.CompareExchange(ref _intCanceled, 1, 1) == 1; }
		}

		/// <summary>
		/// Gets an indicator if the asynchronous requet was canceled.
		/// </summary>
		public bool Canceled
		{
			get { return Interlocked.CompareExchange(ref _intCanceled, 1, 1) == 1; }
		}

		/// <summary>
		/// Cancels the asynchronous request.
		/// </summary>	
		public void Cancel()
		{
			// Already finished!
			if (IsCompleted)
				return;

			//
			// check if request has been canceled
			//
			if (Interlocked.CompareExchange(ref _intCanceled, 1, 0) == 1)
				return;

			// The cancel flag is set before OnCancel, so only the first caller runs OnCancel and
			// waits.
			OnCancel();

			// Blocks until OnRequestCompleted sets the handle. Calling this from the thread that
			// would complete the request, or from the UI thread, blocks that thread.
			AsyncWaitHandle.WaitOne();
		}

		/// <summary>
		/// Disposes internal objects associated with the request.
		/// </summary>
		/// <param name="disposing">true if Request.Dispose() was called; false if 
		/// Request.Finalize was called (from garbage cleanup).</param>
		[SuppressMessage("Microsoft.Design", "CA1063:ImplementIDisposableCorrectly")]
		virtual internal void Dispose(bool disposing)
		{
			// Only an explicit Dispose closes the handle; the finalizer path does nothing.
			if (disposing)
			{
				if (AsyncWaitHandle != null)
					AsyncWaitHandle.Close();

				AsyncWaitHandle = null;
			}
		}

		#region System.IDisposable Members
		/// <summary>
		/// Disposes internal objects associated with the request.
		/// </summary>
		/// <overloads>Disposes internal objects associated with the request.</overloads>
		[SuppressMessage("Microsoft.Design", "CA1065:DoNotRaiseExceptionsInUnexpectedLocations")]
		void IDisposable.Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		#endregion

	}

	/// <summary>
	/// Represents an asynchronous request that is associated with a single layer on a mobile service instance.
	/// </summary>
	/// <remarks>
	/// It is a base class for all requests that are associated with a single layer.
	/// </remarks>
	[Obsolete]
	[EditorBrowsable(EditorBrowsableState.Never)]
	public abstract class SingleLayerRequest : Request
	{
		private MobileServiceLayer m_mobileServiceLayer;
		private string m_versionName;

		/// <summary>
		/// The version name is captured at construction, so later changes to the layer's
		/// VersionName do not reach this request. mobileServiceLayer must not be null, because the
		/// base call dereferences it.
		/// </summary>
		internal SingleLayerRequest(MobileServiceLayer mobileServiceLayer, object userState)
			: base(mobileServiceLayer.MobileService, mobileServiceLayer.MobileService.RequestManager, userState)
		{
			m_mobileServiceLayer = mobileServiceLayer;
			m_versionName = mobileServiceLayer.VersionName;
		}

		internal SingleLayerRequest(MobileServiceLayer mobileServiceLayer, RequestManager requestManager, object userState)
			: base(mobileServiceLayer.MobileService, requestManager, userState)
		{
			m_mobileServiceLayer = mobileServiceLayer;
			m_versionName = mobileServiceLayer.VersionName;
		}

		/// <summary>
		/// Gets the MobileServiceLayer instance that is associated with the request.
		/// </summary>
		public virtual MobileServiceLayer Layer
		{
			get { return m_mobileServiceLayer; }
		}        

		/// <summary>
		/// Gets the version name sent to the mobile service.
		/// </summary>
		/// <remarks>
		/// By default this property will hold the mobile service layer's version name.
		/// </remarks>
		/// <see cref="ESRI.ArcGIS.Mobile.Version"/>
		/// <see cref="ESRI.ArcGIS.Mobile.MobileServices.MobileServiceLayer.VersionName"/>
		[SuppressMessage("Microsoft.Design", "CA1720:IdentifiersShouldNotContainTypeNames", MessageId = "version")]
		public string VersionName
		{
			get { return m_versionName; }
		}       
	}

	/// <summary>
	/// Represents an asynchronous request that downloads a raster tile.
	/// </summary>
	/// <remarks>
	/// Use <see cref="ESRI.ArcGIS.Mobile.MobileServices.MobileService.GetRasterTilesAsync()"/> 
	/// method to create an instance of this class. You may want to associate 
	/// a handler with <see cref="ESRI.ArcGIS.Mobile.MobileServices.RequestManager.RequestCompleted"/>
	/// event as well.
	/// </remarks>
	[EditorBrowsable(EditorBrowsableState.Never), Obsolete]
	public sealed class GetRasterTilesRequest : SingleLayerRequest
	{
		RasterLayerSyncAgent _syncAgent;

		internal GetRasterTilesRequest(RasterLayer rasterLayer, Envelope extent, double minScale, double maxScale, bool forceRefreshData, object userState)
			: base(rasterLayer, userState)
		{
			// The service connection must be a MapDocumentConnection; any other type fails the
			// cast here at construction.
			_syncAgent = new RasterLayerSyncAgent(rasterLayer, (MapDocumentConnection)this.MobileService.ServiceConnection);
			_syncAgent.Extent = extent;
			_syncAgent.LowerScale = minScale;
			_syncAgent.UpperScale = maxScale;
			_syncAgent.ForceRefresh = forceRefreshData;
		}

		/// <summary>
		/// Gets the RasterLayer instance that is associated with the request.
		/// </summary>
		public new RasterLayer Layer
		{
			// The constructor accepts only a RasterLayer, so this cast yields that layer.
			get { return base.Layer as RasterLayer; }
		}

		/// <summary>
		/// Gets the maximum value of the current set scale range.
		/// </summary>
		public double MaxScale
		{
			get { return _syncAgent.UpperScale; }
		}

		/// <summary>
		/// Gets the minimum value of the current set scale range.
		/// </summary>
		public double MinScale
		{
			get { return _syncAgent.LowerScale; }
		}

		internal override void ExecuteAsync()
		{
			Statistics.StartTimer();

			if (Canceled)
			{
				OnRequestCompleted();
				return;
			}

			OnRequestProgressChanged(RequestProgressStep.StartProcessing, null);

			// Runs on the calling thread until the agent finishes. A failure is passed on through
			// results.Exception, which is null on success, and stored in Exception by
			// OnRequestCompleted.
			SyncResults results = _syncAgent.Synchronize();

			OnRequestCompleted(results.Exception);
		}

		internal override void OnCancel()
		{
			// Only forwards the cancel to the agent. Completion is still signaled through
			// ExecuteAsync's call to OnRequestCompleted, which Cancel waits for.
			_syncAgent.Cancel();
		}

		/// <summary>
		/// Returns a string representation of the request.
		/// </summary>
		/// <returns>
		/// A string representation of the request.
		/// </returns>
		public override string ToString()
		{
			return string.Format("GetRasterTilesRequest {0}", Layer.Name);
		}
	}
}
