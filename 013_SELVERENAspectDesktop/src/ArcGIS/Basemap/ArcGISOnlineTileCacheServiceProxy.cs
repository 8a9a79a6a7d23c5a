namespace SELVEREN.Aspect.Desktop.ArcGIS.Basemap
{
  using System.IO;
  using System.Linq;
  using System.Net;

  using ESRI.ArcGIS.Mobile.DataProducts.RasterData;

  using SELVEREN.Aspect.Desktop.Properties;

  using Newtonsoft.Json;
  using Newtonsoft.Json.Serialization;

  /// <summary>
  /// Proxy class for interfacing with ArcGIS Online (AGOL) TileCacheService.
  /// </summary>
  public class ArcGISOnlineTileCacheServiceProxy : TileCacheServiceProxy
  {
    #region Constructors

    public ArcGISOnlineTileCacheServiceProxy(string tileCacheServiceBaseUrl) : base(tileCacheServiceBaseUrl)
    {
    }
    #endregion

    #region Public Properties

    /// <summary>
    /// Gets a value indicating whether [allow parallel calls].
    /// For AGOL TileCacheServices, one can send parallel tile requests and not slow down the rendering performance.
    /// </summary>
    /// <value>
    ///   <c>true</c> if [allow parallel]; otherwise, <c>false</c>.
    /// </value>
    public override bool AllowParallel
    {
      get
      {
        return true;
      }
    }

    /// <summary>
    /// Gets the config XML.
    /// </summary>
    /// <value>
    /// The config XML.
    /// </value>
    public override string ConfigXml
    {
      get
      {
        return Resources.conf_xml;
      }
    }
    #endregion Public Properties

    #region Public Methods

    /// <summary>
    /// Fetches the service description as JSON. It returns null when there is no response or a
    /// stream is null, or when the content type is neither text/plain nor JSON, in which case the
    /// body is logged.
    /// </summary>
    public override TileCacheInfo GetTileCacheInfo()
    {
      using (HttpWebResponse response = GetWebResponse(string.Format("{0}?f=json", TileCacheServiceBaseUrl)))
      {
        if (response == null)
        {
          return null;
        }

        if (!response.ContentType.Contains("text/plain;") && !response.ContentType.Contains("application/json"))
        {
          using (var responseStream = response.GetResponseStream())
          {
            if (responseStream != null)
            {
              using (StreamReader reader = new StreamReader(responseStream))
              {
                Common.Logging.ErrorLogger.Debug(reader.ReadToEnd());
              }
            }
          }

          //something failed
          return null;
        }

        //otherwise we look like we did get a valid json response
        using (Stream stream = response.GetResponseStream())
        {
          if (stream == null)
          {
            return null;
          }

          using (StreamReader sr = new StreamReader(stream))
          {
            string content = sr.ReadToEnd();

            // Adding NonPublic lets the serializer also fill TileCacheInfo members that are not
            // public.
            var resolver = new DefaultContractResolver();
            resolver.DefaultMembersSearchFlags = resolver.DefaultMembersSearchFlags | System.Reflection.BindingFlags.NonPublic;

            var settings = new JsonSerializerSettings
              {
                ContractResolver = resolver
              };

            TileCacheInfo tileCacheInfo = JsonConvert.DeserializeObject<TileCacheInfo>(content, settings);

            return tileCacheInfo;
          }
        }
      }
    }

    /// <summary>
    /// Returns the URLto the selected tile.
    /// </summary>
    /// <param name="level">Level of detail.</param>
    /// <param name="row">Row in LOD.</param>
    /// <param name="column">Column in LOD.</param>
    /// <returns></returns>
    protected override string GetTileImageUrl(int level, int row, int column)
    {
      // Builds a URL such as level 3, row 5, column 7 giving "{base}/tile/3/5/7?f=image". The
      // token is appended only when one is set.
      string tileUrl = string.Format("{0}/tile/{1}/{2}/{3}?f=image", TileCacheServiceBaseUrl, level, row, column);

      if (!string.IsNullOrEmpty(Token))
        tileUrl += string.Format("&token={0}", Token);

      return tileUrl;
    }

    /// <summary>
    /// Tests if the selected tile request is a valid request (or has valid data).
    /// </summary>
    /// <param name="level">Level of detail.</param>
    /// <param name="row">Row in LOD.</param>
    /// <param name="column">Column in LOD.</param>
    /// <returns></returns>
    public override bool TestTileImage(int level, int row, int column)
    {
      string url = GetTileImageUrl(level, row, column);

      if (string.IsNullOrEmpty(url))
      {
        return false;
      }

      // A tile counts as valid unless the Content-Location header points to a Missing_Tile image.
      // This assumes GetWebResponse returned a response; a null response would throw here.
      using (HttpWebResponse response = GetWebResponse(url))
      {
        return (!response.Headers.AllKeys.Contains("Content-Location") || !response.Headers["Content-Location"].Contains("Missing_Tile"));
      }
    }
    #endregion
  }
}
