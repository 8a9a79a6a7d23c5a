using System;
using System.Linq;
using System.Text;

using ESRI.ArcGIS.Mobile.CatalogServices;
using ESRI.ArcGIS.Mobile.DataProducts.RasterData;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.SpatialReferences;

using System.IO;
using System.Net;
using ESRI.ArcGIS.Mobile.Exceptions;
using System.Security.Cryptography;
using System.Threading;
using ESRI.ArcGIS.Mobile.JsonSerializer;

namespace ESRI.ArcGIS.Mobile.WebServices.ArcGISServices.MapServices
{
  internal class TileWebEngine : TileEngine
  {
    private string _tileServiceUrl;
    private string _token;
    private string _tokenServiceUrl;
    private TileCacheInfo _tilCacheInfo;
    private TileRequestService _tileRequestService;
    private long _cacheSize;
    
    /// <summary>
    /// Maximum capacity in bytes
    /// </summary>
    private long _maxCacheSizeInBytes;
    
    private string _secureKey = "KEY_PLACEHOLDER";
    private ManualResetEvent _writeSyncEvent = new ManualResetEvent(true);
    private ManualResetEvent _readSyncEvent = new ManualResetEvent(true);

    /// <summary>
    /// Initializes a new instance of the TileWebEngine class.
    /// </summary>
    /// <param name="serviceUrl">Service rest url for the Tile cache or Map service</param>
    /// <param name="cacheStoragePath">The path to store tiles.</param>
    public TileWebEngine(string serviceUrl, string cacheStoragePath) : base(cacheStoragePath)
    {
      Url = serviceUrl;
      MaximumCacheSize = 250L;
      GenerateRandomKey();
    }

    /// <summary>
    /// Initializes a new instance of the TileWebEngine class.
    /// </summary>
    /// <param name="tileServiceInfo">Contains the properties of the Tile Cache</param>
    /// <param name="cacheStoragePath">The path to store tiles.</param>
    public TileWebEngine(TileCacheInfo tileServiceInfo, string cacheStoragePath) : base(cacheStoragePath)
    {
      _tilCacheInfo = tileServiceInfo;
      Url = tileServiceInfo.RestUrl;
      MaximumCacheSize = 250L;
      GenerateRandomKey();
    }

    /// <summary>
    /// Initializes from Map or Tile Service
    /// </summary>
    public override void Open()
    {
      // Prevent reentry while opening
      if (IsServiceOpening) return;

      try
      {
        // The catalog URL keeps everything up to and including "/rest", so the service URL must
        // contain "/rest/"; without it IndexOf returns -1 and Substring(0, 4) yields the first
        // four characters.
        ServerCatalog sc = ServerCatalog.Create(Url.Substring(0, Url.IndexOf("/rest/") + 5), TokenCredential, NetworkCredential);

        // If already open return
        if (IsOpen)
        {
          RaiseException(ExceptionType.Open, new InvalidOperationException("Service already open"));
          return;
        }

        IsServiceOpening = true;

        if (sc.IsTokenBasedSecurity)
        {
          _tokenServiceUrl = sc.TokenServicesUrl;
          GenerateToken();
        }
        
        InitializeTileCacheInfo();

        // Intialize request service asynchronously
        _tileRequestService = new TileRequestService(OnTileServiceRequestError, OnTileRetrieved, OnRequestException);
        _tileRequestService.NetworkCredential = NetworkCredential;
        _tileRequestService.Start();

        // Done
        base.Open();
      }
      catch (Exception e)
      {
        // The request service may already be running when a later step throws, so it is stopped
        // here to leave no background thread behind.
        IsServiceOpening = false;

        // Stop threads
        if (_tileRequestService != null)
        {
          _tileRequestService.Stop();
        }

        RaiseException(ExceptionType.Open, e);
      }
      finally
      {
        IsServiceOpening = false;
      }
    }

    /// <summary>
    /// Closes the service.
    /// </summary>
    public override void Close()
    {
      if (!IsOpen) return;

      IsOpen = false;
      IsServiceOpening = false;

      // Stop requesting tiles
      if (_tileRequestService != null)
      {
        _tileRequestService.Stop();
      }

      // Clear storage
      _readSyncEvent.WaitOne();
      _writeSyncEvent.WaitOne();
      try
      {
        if (Directory.Exists(CacheStoragePath))
        {
          System.Threading.Thread.Sleep(2);
          Directory.Delete(CacheStoragePath, true);
        }
      }
      finally
      {
        _readSyncEvent.Close();
        _writeSyncEvent.Close();
        _readSyncEvent = new ManualResetEvent(true);
        _writeSyncEvent = new ManualResetEvent(true);
      }
      
      // Done
      base.Close();
    }

    /// <summary>
    /// Continues tile request service. This method is used to resume the tile cache process, if tile server 
    /// request was paused. IsPaused property reveals the current state.
    /// </summary>
    public void Continue()
    {
      if (_tileRequestService != null)
      {
        _tileRequestService.Continue();
      }
    }

    /// <summary>
    /// Pauses tile service request. Once pause is called, the tile service stops requesting new tiles and
    /// goes into a frozen state. IsPaused property reveals the current state.
    /// </summary>
    public void Pause()
    {
      if (_tileRequestService != null && !_tileRequestService.IsPaused)
      {
        _tileRequestService.Pause();
      }
    }

    private void InitializeTileCacheInfo()
    {
      string serviceDescription = GetJsonServiceDescription();

      JavaScriptSerializer javaScriptSerializer = new JavaScriptSerializer();
      // The service reports failures as a JSON body with an "error" member, so a successful HTTP
      // response can still carry an error. A match at position 0 is not treated as an error.
      if (serviceDescription.IndexOf("error") > 0)
      {
        JsonException error = javaScriptSerializer.Deserialize<JsonException>(serviceDescription);

        // Token Error
        if (error.Error.Code == 400)
        {
          throw new TokenCredentialException("Token Required", 499);
        }
        if (error.Error.Code == 498 || error.Error.Code == 499 || error.Error.Code == 403)
        {
          throw new TokenCredentialException(error.Error.Message, error.Error.Code);
        }
        throw new WebException(error.Error.Message, WebExceptionStatus.ProtocolError);
      }

      _tilCacheInfo = javaScriptSerializer.Deserialize<TileCacheInfo>(serviceDescription);

      if (_tilCacheInfo == null || _tilCacheInfo.FullExtent == null)
      {
        RaiseException(ExceptionType.Open, new InvalidOperationException("Invalid Service or Service not available"));
        // The error has already been raised to the callback; this throw only aborts Open, whose
        // catch raises it a second time.
        throw new InvalidOperationException();
      }

      Initialize(_tilCacheInfo);
    }

    private string GetJsonServiceDescription()
    {
      // Token security is known only after Open has read the catalog, so an empty token service
      // URL means requests are sent unsigned.
      bool useSecureService = !string.IsNullOrEmpty(_tokenServiceUrl);
      int tokenErrorCount = 0;
      while (true)
      {
        if (useSecureService && string.IsNullOrEmpty(_token))
        {
          GenerateToken();
        }
        string url = useSecureService ? Url + "?f=json&token=" + _token : Url + "?f=json";

        try
        {
          HttpWebRequest request = (HttpWebRequest)WebRequest.Create(url);
          request.Timeout = 60000;
          request.Credentials = NetworkCredential;
          
          request.UserAgent = "ArcGIS Mobile Client";
          WebResponse webResponse = request.GetResponse();
          if (webResponse == null)
          {
            throw new InvalidOperationException();
          }
          using (StreamReader sr = new StreamReader(webResponse.GetResponseStream()))
          {
            return sr.ReadToEnd();
          }
        }
        catch (WebException webException)
        {
          if (webException.Status != WebExceptionStatus.ProtocolError)
          {
            throw;
          }

          HttpWebResponse httpResponse = webException.Response as HttpWebResponse;
          if (httpResponse == null)
          {
            throw;
          }

          int httpStatusCode = (int)httpResponse.StatusCode;
          // 498 and 499 mean an invalid or missing token. A 403 counts as a token failure only
          // when a token was sent; otherwise it is rethrown as an ordinary error.
          if (httpStatusCode == 498 || httpStatusCode == 499 || (!string.IsNullOrEmpty(_token) && httpStatusCode == 403))
          {
            ++tokenErrorCount;
            // The request is tried at most three times: the first two token failures clear the
            // token so the next pass generates a new one, and the third failure throws.
            if (tokenErrorCount > 2)
            {
              throw new TokenCredentialException(webException.Message, httpStatusCode, webException.InnerException);
            }
            _token = null;
          }
          else
          {
            throw;
          }
        }
      }
    }

    /// <summary>
    /// Generates secret key for encryption/decryption
    /// </summary>
    private void GenerateRandomKey()
    {
      byte[] randomBytes = new byte[16];
      using (RandomNumberGenerator rng = RandomNumberGenerator.Create())
      {
        rng.GetBytes(randomBytes);
      }
      char[] keyChars = new char[8];
      for (int i = 0; i < keyChars.Length; i++)
      {
        // Each character is drawn from 0x1000 up to 0xCFFF. For example, random bytes 0x34, 0x12
        // give 0x1234 % 0xC000 = 0x1234 and then 0x2234. Eight UTF-16 characters encode to 16
        // bytes, which is the AES-128 key and IV size that EncryptFile and Decrypt depend on.
        keyChars[i] = (char)(0x1000 + BitConverter.ToUInt16(randomBytes, i * 2) % 0xC000);
      }
      _secureKey = new string(keyChars);
    }

    /// <summary>
    /// Returns the file path of the tile inside the cache storage
    /// </summary>
    /// <param name="tileIndex">Index of the tile.</param>
    private string FindTile(TileIndex tileIndex)
    {
      const string levelKey = "L";
      string level = levelKey + tileIndex.LevelOfDetail.ToString("d2");
      // The "R" folder is named from the column and the "C" file from the row, each as eight hex
      // digits. For example, level 3, column 26, row 5 gives L03\R0000001a\C00000005.
      string tilePath = Path.Combine(Path.Combine(Path.Combine(CacheStoragePath, level), "R" + tileIndex.Column.ToString("x8")), "C" + tileIndex.Row.ToString("x8"));
      return tilePath;
    }

    /// <summary>
    /// Generates the token for the service
    /// </summary>
    private void GenerateToken()
    {
      try
      {
        _token = TokenGenerator.GenerateToken(_tokenServiceUrl, TokenCredential);
      }
      catch (WebException webException)
      {
        // A 403 response is reported as a token credential error; any other failure is rethrown.
        HttpWebResponse httpResponse = webException.Response as HttpWebResponse;
        if (httpResponse != null && httpResponse.StatusCode == HttpStatusCode.Forbidden)
        {
          throw new TokenCredentialException(webException.Message, (int)HttpStatusCode.Forbidden);
        }
        throw;
      }
    }
    
    /// <summary>
    /// Called when a tile is successfully retrieved from the Map Service
    /// </summary>
    private void OnTileRetrieved(TileIndex tileIndex, byte[] tileImageData)
    {
      if (!IsOpen) return;

      // Close waits on this event, so resetting it keeps the cache folder from being deleted while
      // a tile is being written.
      _writeSyncEvent.Reset();
      try
      {
        lock (_lockObject)
        {
          // cache become too big so burn it and start over
          if (_cacheSize >= _maxCacheSizeInBytes)
          {
            Directory.Delete(CacheStoragePath, true);
            _cacheSize = 0;
          }

          string imagePath = FindTile(tileIndex);
          string imageFolder = Path.GetDirectoryName(imagePath);

          // Does the Folder exist?
          // we need to create one
          if (!Directory.Exists(imageFolder))
          {
            Directory.CreateDirectory(imageFolder);
          }

          // Save file
          EncryptFile(imagePath, tileImageData);

          // Data Changed
          OnTileDataChanged(tileIndex.Extent);

          // updating size
          _cacheSize += tileImageData.Length;
        }
      }
      finally
      {
        _writeSyncEvent.Set();
      }
    }

    private void OnTileServiceRequestError(TileMapLayerErrorEventArgs e)
    {
      RaiseException(e.TileIndex, e.TileRequestException);
    }

    private bool OnRequestException(TokenCredentialException webException)
    {
      // Returning true tells the request service that a new token was generated, so the failed
      // request can be retried.
      if (webException.StatusCode == 498 || webException.StatusCode == 499)
      {
        try
        {
          GenerateToken();
        }
        catch (WebException)
        {
          return false;
        }
        return true;
      }
      return false;
    }
 
    /// <summary>
    /// Returns url for the tile with specified column, row and ZOOM
    /// </summary>
    /// <param name="tileIndex">Index of the tile.</param>
    private string ConstructTilePath(TileIndex tileIndex)
    {
      string tilePath;
      if (!string.IsNullOrEmpty(_token))
      {
        // The URL is ordered level, row, column, which is the order of the arguments passed to
        // string.Format below.
        tilePath = Url + "/tile/{0}/{1}/{2}?f=image&token=" + _token;
      }
      else
      {
        tilePath = Url + "/tile/{0}/{1}/{2}?f=image";
      }
      string url = string.Format(tilePath, tileIndex.LevelOfDetail.ToString(), tileIndex.Row.ToString(), tileIndex.Column.ToString());
      return url;
    }

    private void EncryptFile(string  imagePath, byte[] data)
    {
      // The same key bytes are used as both the key and the IV, so files written and read in this
      // session must use exactly these derived bytes.
      byte[] inBytes = Encoding.Unicode.GetBytes(_secureKey);
      RijndaelManaged rijndaelManaged = new RijndaelManaged();
      using (CryptoStream encryptor = new CryptoStream(new FileStream(imagePath, FileMode.Create), rijndaelManaged.CreateEncryptor(inBytes, inBytes), CryptoStreamMode.Write))
      {
        encryptor.Write(data, 0, data.Length);
      }
    }

    private byte[] Decrypt(string imagePath)
    {
      byte[] result = null;
      byte[] inBytes = Encoding.Unicode.GetBytes(_secureKey);
      RijndaelManaged rijndaelManaged = new RijndaelManaged();
      using (FileStream encryptedFileStream = new FileStream(imagePath, FileMode.Open, FileAccess.Read, FileShare.Read))
      {
        encryptedFileStream.Position = 0;
        using (CryptoStream reader = new CryptoStream(encryptedFileStream, rijndaelManaged.CreateDecryptor(inBytes, inBytes), CryptoStreamMode.Read))
        {
          // The buffer is sized from the encrypted length, which is padded, so it can be longer
          // than the image. Any trailing bytes past the decrypted data stay zero.
          result = new byte[encryptedFileStream.Length];
          reader.Read(result, 0, result.Length);
        }
      }
      return result;
    }

    /// <summary>
    /// Gets or sets the token credential.
    /// </summary>
    public TokenCredential TokenCredential { get; set; }
    /// <summary>
    /// Gets or sets the network credential.
    /// </summary>
    public NetworkCredential NetworkCredential { get; set; }
    /// <summary>
    ///  Gets or sets the url to the Map or Tile service
    /// </summary>
    public string Url 
    {
      get { return _tileServiceUrl; }
      set 
      {
        if (IsOpen)
          throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.InvalidOperationException_CantChangePropertiesWhenOpened);
        if (value != null)
        {
          // The trailing slash is removed so that appended segments such as "/tile/" and "?f=json"
          // do not produce a double slash.
          _tileServiceUrl = value.TrimEnd('/');
        }
      }
    }

    /// <summary>
    /// The maximum capacity for Cache Size in mb
    /// </summary>
    public long MaximumCacheSize
    {
      get { return _maxCacheSizeInBytes / 1048576L; }
      // The value is in megabytes and stored in bytes. For example, the default of 250 gives
      // 262,144,000 bytes.
      set { _maxCacheSizeInBytes = value * 1048576L; }
    }

    /// <summary>
    /// Gets whether the service is paused
    /// </summary>
    public bool IsPaused
    {
      get
      {
        if (_tileRequestService == null)
          return true;
        else
          return _tileRequestService.IsPaused;
      }
    }

    internal override MapTiles GetMapTiles(Envelope extent, Envelope rotatedExtent, double clientWidth, double clientHeight)
    {
      // Requests for the previous view are dropped before the new view's missing tiles are queued.
      _tileRequestService.CancelPendingRequests();

      MapTiles result = base.GetMapTiles(extent, rotatedExtent, clientWidth, clientHeight);

      // Close waits on this event, so resetting it keeps the cache folder from being deleted while
      // tiles are being read.
      _readSyncEvent.Reset();
      try
      {
        foreach (TileIndex index in result.Indexes)
        {
          if (!IsOpen)
          {
            break;
          }
          string imagePath = FindTile(index);
          if (File.Exists(imagePath))
          {
            lock (_lockObject)
            {
              result.Tiles.Add(Decrypt(imagePath));
            }
          }
          else
          {
            // A null entry keeps Tiles aligned with Indexes while the tile is fetched in the
            // background; OnTileRetrieved then reports its extent through the data-changed
            // callback.
            result.Tiles.Add(null);
            _tileRequestService.SubmitRequest(index, ConstructTilePath(index));
          }
        }
      }
      finally
      {
        _readSyncEvent.Set();
      }

      return result;
    }

    /// <summary>
    /// The lock is static, so every engine instance shares it, and reads and writes across all
    /// caches are serialized.
    /// </summary>
    static object _lockObject = new object();
  }
}
