using System;
using System.ComponentModel;
using System.Drawing;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
  #region RequestProgress event

  /// <summary>
  /// Represents the information about reported progress messages if need
  /// to e.g. check that nothing went wrong while a time expensive synchronous job
  /// was retrieving data from a server and populating the local file cache.
  /// </summary>
  [Obsolete]
  [EditorBrowsable(EditorBrowsableState.Never)]
  public class RequestProgressChangedEventArgs : EventArgs
  {
    private Request m_request;
    private RequestProgressStep m_step;
    private RequestProgressState m_state;
    private object m_userState;

    /// <summary>
    /// Initializes a new instance of the <see cref="RequestProgressChangedEventArgs"/> class.
    /// </summary>
    /// <param name="request">The request instance reporting this event.</param>
    /// <param name="step">The step.</param>
    /// <param name="progressState">State of the progress.</param>
    /// <param name="userState">State of the user.</param>
    public RequestProgressChangedEventArgs(Request request, RequestProgressStep step,
      RequestProgressState progressState, object userState)
    {
      m_request = request;
      m_step = step;
      m_state = progressState;
      m_userState = userState;
    }

    /// <summary>
    /// Gets the request instance reporting this event.
    /// </summary>
    /// <value>The request.</value>
    public Request Request
    {
      get
      {
        return m_request;
      }
    }

    /// <summary>
    /// Gets the step that is beeing reported by this notification.
    /// </summary>
    /// <value>The step.</value>
    public RequestProgressStep Step
    {
      get
      {
        return m_step;
      }
    }

    /// <summary>
    /// Gets the state of the progress.
    /// </summary>
    /// <value>The state of the progress.</value>
    public RequestProgressState ProgressState
    {
      get
      {
        return m_state;
      }
    }

    /// <summary>
    /// Gets the state of the user.
    /// </summary>
    /// <value>The state of the user.</value>
    public object UserState
    {
      get
      {
        return m_userState;
      }
    }
  }


  /// <summary>
  /// Base class for progress state holding status information for processing a <see cref="Request"/>.
  /// </summary>
  public abstract class RequestProgressState
  {
    // CS0628 error fix VS2005 / 2008
    /// <summary>
    /// Protected standard constructor
    /// </summary>
#pragma warning disable 628
    protected RequestProgressState()
#pragma warning restore 628
    {
    }
  }

  /// <summary>
  /// Holds state information while retrieving features.
  /// </summary>
  [Obsolete]
  public class GetRasterTilesProgressState : RequestProgressState
  {
    private RasterTileInfo m_tileInfo;
    private int m_x;
    private int m_y;

    internal GetRasterTilesProgressState(RasterTileInfo tileInfo)
    {
      m_tileInfo = tileInfo;
    }

    /// <summary>
    /// TileExtent uses the latest x and y, so a reader sees whichever tile was set last.
    /// </summary>
    internal void SetXY(int x, int y)
    {
      m_x = x;
      m_y = y;
    }

    /// <summary>
    /// Gets the tile extent.
    /// </summary>
    /// <remarks>
    /// <b>WARNING:</b> This method cannot return the desired extent when several concurrent requests are 
    /// active. 
    /// </remarks>
    /// <value>The tile extent.</value>
    public ESRI.ArcGIS.Mobile.Geometries.Envelope TileExtent
    {
      get
      {
        // A new envelope is filled each time from the tile grid at the stored x and y. The image
        // size is fetched as well but thrown away.
        Envelope result = new Geometries.Envelope();

        Size imageSize = Size.Empty;
        m_tileInfo.QueryExtent(m_x, m_y, result, ref imageSize);

        return result;
      }
    }
  }


  /// <summary>
  /// Holds state information while retrieving features.
  /// </summary>
  public class GetFeaturesProgressState : RequestProgressState
  {
    private int m_totalSteps;
    private int m_currentStep;
    private ESRI.ArcGIS.Mobile.Geometries.Envelope m_extent;

    /// <summary>
    /// The current step starts at 0 and the extent starts as null until the request sets them.
    /// </summary>
    internal GetFeaturesProgressState(int totalSteps)
    {
      m_totalSteps = totalSteps;
    }

    /// <summary>
    /// Gets the total steps of the current job.
    /// </summary>
    /// <value>The total steps.</value>
    public int TotalSteps
    {
      get
      {
        return m_totalSteps;
      }
    }

    /// <summary>
    /// Gets the current step that is beeing processed.
    /// </summary>
    /// <value>The current step.</value>
    public int CurrentStep
    {
      get
      {
        return m_currentStep;
      }
      internal set
      {
        m_currentStep = value;
      }
    }

    /// <summary>
    /// Gets the polygon describing the extent which is currently queried.
    /// </summary>
    /// <value>The extent.</value>
    public ESRI.ArcGIS.Mobile.Geometries.Envelope Extent
    {
      get
      {
        return m_extent;
      }
      internal set
      {
        m_extent = value;
      }
    }
  }
  #endregion
}
