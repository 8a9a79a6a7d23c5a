using System;
using System.Collections.Generic;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.FeatureCaching.Synchronization
{
  /// <summary>
  /// Performs synchronization of data between a <see cref="MobileCache"/> and a map service.
  /// </summary>
  public class MobileCacheSyncAgent : SyncAgent
  {
    // Summary:
    //     Use to do asynchronous download of an extent (in feature cache extent).
    private class DownloadAsyncResult : LazyAsyncResult<MobileCacheSyncResults>
    {
      public DownloadAsyncResult(Envelope extent, AsyncCallback callback, object userState) :
        base(callback, userState)
      {
        Extent = extent;
      }

      // Summary:
      //     Get the download extent.
      //
      // Returns:
      //     The download extent.
      public Envelope Extent { get; private set; }
    }

    /// <summary>
    ///   Initializes a new instance of the <see cref = "MobileCacheSyncAgent" /> class.
    /// </summary>
    /// <param name = "mobileCache">The local <see cref = "MobileCache" /> instance.</param>
    public MobileCacheSyncAgent(MobileCache mobileCache)
      : base(mobileCache)
    {
      // Agents are rebuilt when the cache opens and dropped when it closes, so they follow the
      // feature sources of the currently open cache.
      mobileCache.Opened += OnMobileCacheOpened;
      mobileCache.Closing += OnMobileCacheClosing;

      // If the cache is already open, agents are built now with the current connection. The
      // two-argument constructor then hands its connection to them through the setter.
      InitializeSyncAgents();
    }

    /// <summary>
    ///   Initializes a new instance of the <see cref = "MobileCacheSyncAgent" /> class.
    /// </summary>
    /// <param name = "mobileCache">The local <see cref = "MobileCache" /> instance.</param>
    /// <param name = "connection">The <see cref = "MapDocumentConnection" /> object through which the connection to the service is made.</param>
    public MobileCacheSyncAgent(MobileCache mobileCache, MapDocumentConnection connection)
      : this(mobileCache)
    {
      MapDocumentConnection = connection;
    }

    /// <summary>
    ///   Occurs when the MobileCacheSyncAgent's progress is reported.
    /// </summary>
    public event EventHandler<MobileCacheSyncAgentProgressEventArgs> ProgressChanged;

    private void OnMobileCacheClosing(object sender, EventArgs e)
    {
      ClearSyncAgents();
    }

    private void ClearSyncAgents()
    {
      if (FeatureSyncAgents != null)
        FeatureSyncAgents.Clear();

      FeatureSyncAgents = null;
    }

    private void OnMobileCacheOpened(object sender, EventArgs e)
    {
      InitializeSyncAgents();
    }

    private void InitializeSyncAgents()
    {
      // Existing agents and their settings are kept when Opened fires again.
      if (FeatureSyncAgents != null)
        return;

      if (MobileCache == null)
        return;

      if (!MobileCache.IsOpen)
        return;

      FeatureSyncAgents = new List<FeatureSyncAgent>();
      IList<FeatureSource> featureSources = MobileCache.FeatureSources;
      // Agents are added from the last feature source to the first, and sync and download visit
      // them in that order.
      for (int i = featureSources.Count - 1; i >= 0; i--)
      {
        FeatureSyncAgent synchronizer = new FeatureSyncAgent(featureSources[i], MapDocumentConnection);
        // Each source starts out syncing in both directions.
        synchronizer.SynchronizationDirection = SyncDirection.Bidirectional;
        FeatureSyncAgents.Add(synchronizer);
      }
    }

    // Summary:
    //     Gets the target feature cache SyncAgents.
    //
    // Returns:
    //     The SyncAgents of the feature cache.
    public IList<FeatureSyncAgent> FeatureSyncAgents { get; private set; }

    // Summary:
    //     Gets or sets the MapDocumentPath of the agent.
    //
    // Returns:
    //     The connection endpoint of the SyncAgent.
    //
    // Exceptions:
    //   System.InvalidOperationException:
    //     Cannot set change the MapDocumentConnection while synchronizing.
    public override MapDocumentConnection MapDocumentConnection
    {
      get
      {
        return base.MapDocumentConnection;
      }
      set
      {
        // Null drops all agents. A later non-null connection does not rebuild them; only reopening
        // the cache does.
        if (value == null)
        {
          ClearSyncAgents();
        }

        base.MapDocumentConnection = value;

        // Every existing agent is switched to the new connection.
        RrefereshSyncAgentsConnection();
      }
    }

    private void RrefereshSyncAgentsConnection()
    {
      if (FeatureSyncAgents == null)
        return;

      foreach (FeatureSyncAgent syncAgent in FeatureSyncAgents)
      {
        syncAgent.MapDocumentConnection = MapDocumentConnection;
      }
    }

    // Summary:
    //     Synchronizes the features in all synchronized layers.
    //
    // Returns:
    //     Provides access to the status, results and messages created by the synchronizer.
    public override SyncResults Synchronize()
    {
      MobileCacheSyncResults results = new MobileCacheSyncResults();
      bool rejected = false;

      try
      {
        // Returning here still runs the finally block, which stops the session and sets State to
        // Ready.
        if (FeatureSyncAgents == null || FeatureSyncAgents.Count == 0)
          return results;

        if (State == SyncState.Synchronizing)
        {
          // Caught below and returned in results.Exception instead of reaching the caller.
          rejected = true;
          throw new InvalidOperationException("Already Synchronizing.");
        }

        State = SyncState.Synchronizing;

        foreach (FeatureSyncAgent syncAgent in FeatureSyncAgents)
        {
          // Cancellation is checked only between agents, so a running agent finishes first.
          if (Canceled)
            return results;

          SyncResults syncResults = syncAgent.Synchronize();
          CollectProgress(results, syncAgent, syncResults);

          // Sizes are summed only for agents that succeeded. A failed agent's results are still
          // recorded by CollectProgress.
          if (syncResults.Exception == null)
          {
            results.DataSizeReceived += syncResults.DataSizeReceived;
            results.DataSizeSent += syncResults.DataSizeSent;
          }
        }
      }
      catch (Exception ex)
      {
        results.Exception = ex;
      }
      finally
      {
        results.StopSession(Canceled);
        if (!rejected)
          State = SyncState.Ready;
      }

      return results;
    }

    // Summary:
    //     Download an extent (within the feature caches extent).
    //
    // Parameters:
    //   extent:
    //     The area to download.
    //
    //   callback:
    //     The method to be executed upon completion of download.
    //
    //   userState:
    //     The userState object that will get returned upon completion of the download.
    //
    // Returns:
    //     Object used to determine status of the async requests.
    public IAsyncResult BeginDownloadExtent(Envelope extent, AsyncCallback callback, object userState)
    {
      DownloadAsyncResult async = new DownloadAsyncResult(extent, callback, userState);
      // Runs on a thread-pool thread. The result is read with EndDownloadExtent.
      System.Threading.ThreadPool.QueueUserWorkItem(DownloadAsync, async);
      return async;
    }

    private void DownloadAsync(object state)
    {
      DownloadAsyncResult async = state as DownloadAsyncResult;

      // A running synchronization is asked to cancel before the download begins.
      if (State == SyncState.Synchronizing)
        Cancel();

      try
      {
        async.Result = DownloadExtent(async.Extent);
      }
      finally
      {
        // Releases any EndDownloadExtent waiter even if the download throws.
        async.Complete();
      }
    }

    // Summary:
    //     Download an extent (within the feature caches extent).
    //
    // Parameters:
    //   extent:
    //     The extent to download.
    //
    // Returns:
    //     Provides access to the status, results and messages created by the synchronizer.
    public MobileCacheSyncResults DownloadExtent(Envelope extent)
    {
      MobileCacheSyncResults results = new MobileCacheSyncResults();
      bool rejected = false;

      try
      {
        if (FeatureSyncAgents == null || FeatureSyncAgents.Count == 0)
          return results;

        if (State == SyncState.Synchronizing)
        {
          rejected = true;
          throw new InvalidOperationException("Already Downloading an Extent.");
        }

        State = SyncState.Synchronizing;

        foreach (FeatureSyncAgent syncAgent in FeatureSyncAgents)
        {
          if (Canceled)
            return results;

          SyncResults syncResults = syncAgent.DownloadExtent(extent);
          CollectProgress(results, syncAgent, syncResults);

          if (syncResults.Exception == null)
          {
            results.DataSizeReceived += syncResults.DataSizeReceived;
            results.DataSizeSent += syncResults.DataSizeSent;
          }
        }
      }
      catch (Exception ex)
      {
        results.Exception = ex;
      }
      finally
      {
        results.StopSession(Canceled);
        if (!rejected)
          State = SyncState.Ready;
      }

      return results;
    }

    public static MobileCacheSyncResults EndDownloadExtent(IAsyncResult ar)
    {
      if (ar == null)
        throw new ArgumentNullException("ar");
      // The async result is disposed once its result has been read.
      using (DownloadAsyncResult async = ar as DownloadAsyncResult)
      {
        // Rejects any IAsyncResult that did not come from BeginDownloadExtent.
        if (async == null)
          throw new ArgumentException();
        return async.WaitForCompletion();
      }
    }

    // Summary:
    //     Collect SyncRestuls for each feature cache MapDocumentConnections since there could
    // be more than one.
    private void CollectProgress(MobileCacheSyncResults results, SyncAgent agent, SyncResults agentResults)
    {
      results.SyncResults.Add(agent, agentResults);
      OnProgressChanged(agent, agentResults);
    }

    // Summary:
    //     Report on ProcessChanged each sync agent does.
    private void OnProgressChanged(SyncAgent agent, SyncResults results)
    {
      // Handlers run on the thread doing the sync, which is a thread-pool thread for
      // BeginDownloadExtent. Windows Forms handlers must marshal to the UI thread.
      if (ProgressChanged == null)
        return; // no registered handles

      MobileCacheSyncAgentProgressEventArgs args = new MobileCacheSyncAgentProgressEventArgs(agent, results);
      ProgressChanged(this, args);
    }
  }
}
