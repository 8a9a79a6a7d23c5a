using System;
using System.Xml.Serialization;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;


namespace ESRI.ArcGIS.Mobile.MobileServices
{
	/// <summary>
	/// Base class for the results of a synchronization session. 
	/// </summary>
	/// <example>
	/// The following example shows how to access the <see cref="DataSizeReceived"/> property, which might be derived from <see cref="SyncResults"/>.
	/// <code>
	/// SyncResults results = featureLayer.Synchronize(true);
	/// Console.WriteLine(results.DataSizeReceived);
	/// </code>
	/// </example>
	public abstract class SyncResults
	{

		/// <summary>
		/// Initializes a new instance of <see cref="SyncResults"/>. 
		/// </summary>
		protected SyncResults()
		{
			// Local time when the result object is created. The public setter lets a caller
			// replace it with the actual session start.
			m_syncStartTime = DateTime.Now;
			
			// Each result carries its own progress arguments; they are not shared between
			// sessions.
			ProgressEventArgs = new FeatureLayerSyncProgressEventArgs();
		}

		/// <summary>
		/// Sets the <see cref="SyncResults.SyncCompleteTime"/> and
		/// <see cref="SyncResults.Canceled"/> through internal flags.
		/// </summary>
		/// <param name="canceled">Indicates whether the synchronization session has been canceled.</param>
		internal void StopSession(bool canceled)
		{
			// This is the only place that sets Canceled, so it stays false until the session is
			// stopped. SyncCompleteTime stays at its default until then. For example, a start of
			// 10:00:00 and a completion of 10:00:05 give a 5 second session.
			m_syncCompleteTime = DateTime.Now;
			m_canceled = canceled;
		}

		/// <summary>
		/// Gets or sets the local time that the synchronization session started.
		/// </summary>
		public DateTime SyncStartTime
		{
			get { return m_syncStartTime; }
			set { m_syncStartTime = value; }
		}

		DateTime m_syncStartTime;

		/// <summary>
		/// Gets or sets the local time that the synchronization session completed.
		/// </summary>
		public DateTime SyncCompleteTime
		{
			get { return m_syncCompleteTime; }
			set { m_syncCompleteTime = value; }
		}

		DateTime m_syncCompleteTime;

		/// <summary>
		/// Gets or sets the number of bytes received from the server.
		/// </summary>
		public int DataSizeReceived
		{
			get { return m_dataSizeReceived; }
			set { m_dataSizeReceived = value; }
		}

		/// <summary>
		/// Byte counts are ints, so a single session can report at most int.MaxValue bytes.
		/// </summary>
		int m_dataSizeReceived;

		/// <summary>
		/// Gets or sets the number of bytes sent to the server.
		/// </summary>
		public int DataSizeSent
		{
			get { return m_dataSizeSent; }
			set { m_dataSizeSent = value; }
		}

		int m_dataSizeSent;

		/// <summary>
		/// Gets an exception that may have occurred during a synchronization session.
		/// </summary>
		/// <remarks>
		/// The Exception property is only valid when an asynchronous synchronization session
		/// is complete. If the UploadOnly or DownloadOnly property is not <see langword="null"/>, then the 
		/// Exception property will hold any exception that occurred during the synchronization session
		/// that is not related to the download or upload of data, such as a lost network connection.
		/// If the UploadOnly property is <see langword="null"/>, then the Exception property will hold 
		/// an exception that occurred while uploading data for the upload-only session.
		/// </remarks>
		/// <example>
		/// The following code demonstrates how you might check the Exception property when a synchronization has completed.
		/// <code>
		///		featureLayer.SyncCompleted += delegate(object sender, SynchronizeCompletedEventArgs args) 
		///		{
		///			if ( args.Results.UploadOnly.Exception != null ) 
		///				... handle exception ...
		///			if ( args.Results.Exception != null ) 
		///				... handle exception ...
		///				else if ( args.Results.UploadOnly != null ) 
		///					... handle success ...
		///		};
		///		featureLayer.SynchronizeAsync(false);
		/// </code>
		/// </example> 
		public Exception Exception
		{
			// Publicly settable, so code that fills the result can record a failure after the
			// session ends.
			get { return m_exception; }
			set { m_exception = value; }
		}

		Exception m_exception;

		/// <summary>
		/// Gets an indicator if the synchronization session has been canceled.
		/// </summary>
		public bool Canceled
		{
			get { return m_canceled; }
		}

		bool m_canceled;

		/// <summary>
		/// Gets or sets progress event arguments.
		/// </summary>
		/// <value>The <see cref="ESRI.ArcGIS.Mobile.MobileServices.FeatureLayerSyncProgressEventArgs"/> instance.</value>
		internal FeatureLayerSyncProgressEventArgs ProgressEventArgs { get; private set; }
	}

	/// <summary>
	/// Contains information about the results of a synchronization session.
	/// </summary>
	public class FeatureLayerSyncResults : SyncResults
	{
		/// <summary>
		/// Initializes a new instance of <see cref="FeatureLayerSyncResults"/>.
		/// </summary>
		public FeatureLayerSyncResults()
		{
			// Every collection is created empty here, so a session that changes nothing still
			// yields empty collections, never null. The Add methods cast back to List<int>, which
			// holds only because the private setters are assigned nowhere else. AddRange appends
			// without removing duplicates.
			FeaturesRemovedFromCache = new List<int>();
			FeaturesUpdatedInCache = new List<int>();
			FeaturesAddedInCache = new List<int>();

			// Key is the feature id, value is the error text reported for that feature's upload.
			UploadedFeaturesErrors = new Dictionary<int, string>();
			// Key is the temporary id used when the feature was added locally; value is the id the
			// server assigned. For example, an entry 3 to 1042 means the local feature 3 is
			// feature 1042 on the server.
			NewFeaturesUploaded = new Dictionary<int, int>();

			DeletedFeaturesUploaded = new List<int>();
			ModifiedFeaturesUploaded = new List<int>();
		}

		/// <summary>
		/// Gets a list of the features removed as a result of synchronizing with a mobile service.
		/// </summary>
		/// <value>List&lt;int&gt;.</value>
		public IList<int> FeaturesRemovedFromCache { get; private set; }

		/// <summary>
		/// Adds the removed features.
		/// </summary>
		/// <param name="features">The features.</param>
		internal void AddRemovedFeatures(IList<Int32> features)
		{
			((List<int>)FeaturesRemovedFromCache).AddRange(features);
		}

		/// <summary>
		/// Gets a list of the features updated as a result of synchronizing with a mobile service.
		/// </summary>
		/// <value>List&lt;int&gt;.</value>
		public IList<int> FeaturesUpdatedInCache { get; private set; }

		/// <summary>
		/// Adds the updated features.
		/// </summary>
		/// <param name="features">The features.</param>
		internal void AddUpdatedFeatures(IList<Int32> features)
		{
			((List<int>)FeaturesUpdatedInCache).AddRange(features);
		}

		/// <summary>
		/// Gets a list of the features added in cache as a result of synchronizing with a mobile service.
		/// </summary>
		/// <value>List&lt;int&gt;.</value>
		public IList<int> FeaturesAddedInCache { get; private set; }

		/// <summary>
		/// Adds the added features.
		/// </summary>
		/// <param name="features">The features.</param>
		internal void AddAddedFeatures(IList<Int32> features)
		{
			((List<int>)FeaturesAddedInCache).AddRange(features);
		}

		/// <summary>
		/// Gets a dictionary value containing key-value pairs that represent new features
		/// added to the server.
		/// </summary>
		/// <value>The new features uploaded.</value>
		/// <remarks>
		/// The keys of the dictionary are the temporary identifiers. You assigned them when you added 
		/// new features to the local cache using the <see cref="ESRI.ArcGIS.Mobile.MobileServices.FeatureLayer.AddFeatureAt"/> method. 
		/// The values will contain the identifiers that the new features were assigned on the server, when the server 
		/// added the new features. 
		/// </remarks>
		public IDictionary<int, int> NewFeaturesUploaded { get; private set; }

		/// <summary>
		/// Gets a list of the features deleted on the mobile service from the successful upload of local edits changes.
		/// </summary>
		/// <value>List&lt;int&gt;.</value>
		public IList<int> DeletedFeaturesUploaded { get; private set; }

		/// <summary>
		/// Gets a list of the features modified on the mobile service from the successful upload of local edits changes.
		/// </summary>
		/// <value>List&lt;int&gt;.</value>
		public IList<int> ModifiedFeaturesUploaded { get; private set; }

		/// <summary>
		/// Gets a dictionary value containing key-value pairs between the features and errors. Key represents
		/// the feature identifier, value represents the error
		/// occurred while uploading the data.
		/// </summary>
		/// <value>The dictionary value containing key-value pairs between the features and errors.</value>
		/// <remarks>
		/// The "features" parameter of the current
		/// Dictionary-value represents an identifier of the feature that caused an error while synchronizing changes.
		/// </remarks>
		public IDictionary<int, string> UploadedFeaturesErrors { get; private set; }
	}
}
