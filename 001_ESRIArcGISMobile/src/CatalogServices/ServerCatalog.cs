namespace ESRI.ArcGIS.Mobile.CatalogServices
{
	using System;
	using System.Collections;
	using System.Collections.Generic;
	using System.Threading;
	using System.Net;
	using System.IO;

	using ESRI.ArcGIS.Mobile;
	using ESRI.ArcGIS.Mobile.DataProducts.RasterData;
	using ESRI.ArcGIS.Mobile.Exceptions;
	using ESRI.ArcGIS.Mobile.WebServices;
	using ESRI.ArcGIS.Mobile.WebServices.ArcGISServices;	
	using ESRI.ArcGIS.Mobile.JsonSerializer;
	using ESRI.ArcGIS.Mobile.FeatureCaching;
	using ESRI.ArcGIS.Mobile.FeatureCaching.Synchronization;
	using ESRI.ArcGIS.Mobile.SpatialReferences;	
	using ESRI.ArcGIS.Mobile.MobileServices;
	using WebClientProtocolType = ESRI.ArcGIS.Mobile.MobileServices.WebClientProtocolType;
	/// <summary>
	/// This class represents the server catalog. It provides information on services published by an ArcGIS Server instance
	/// </summary>
	public class ServerCatalog
	{
		/// <summary>
		/// Captured on the constructing thread so async completions can be posted back to it; null
		/// when built on a thread without a context, and events then fire on a pool thread.
		/// </summary>
		private readonly SynchronizationContext _context = SynchronizationContext.Current;
		private const string USER_AGENT = "ArcGIS Mobile";

		private string _url;
		private TokenCredential _tokenCredential;
		private string _token;
		private ServiceFolder _servicesInfo;
		private bool _isInitialized;
		private ICredentials _credentials;
		private Dictionary<string, ServiceItemInfo> _serviceItemInfos;

		/// <summary>
		/// Default constructor
		/// </summary>
		/// <param name="url">The url of an ArcGIS Server instance</param>
		public ServerCatalog(string url)
		{
			// Trailing slashes are trimmed so appended paths such as "/info" or "/services" never
			// produce a double slash.
			_url = url.TrimEnd('/');
			_serviceItemInfos = new Dictionary<string, ServiceItemInfo>();
		}

		/// <summary>
		/// Gets the url (endpoint) of the ArcGIS Server
		/// </summary>
		public string Url
		{
			get
			{
				return _url;
			}
		}

		/// <summary>
		/// Gets the current version of the server
		/// </summary>
		public double CurrentVersion { get; private set; }

		/// <summary>
		/// Gets the soap url (soap endpoint). Only available on ArcGIS Server 10.0 and above
		/// </summary>
		public string SoapUrl { get; private set; }

		/// <summary>
		/// Gets the secure soap url (https version of the soap endpoint). Only available on ArcGIS Server 10.0 and above
		/// </summary>
		public string SecureSoapUrl { get; private set; }

		/// <summary>
		/// Gets whether the server is secured
		/// </summary>
		public bool IsTokenBasedSecurity { get; private set; }

		/// <summary>
		/// Gets the generate token endpoint for the server. Only available on ArcGIS Server 10.0 and above
		/// </summary>
		public string TokenServicesUrl { get; private set; }
		internal string OwningSystemUrl { get; private set; }
		internal string OwningTenant { get; private set; }

		/// <summary>
		/// Gets or sets a user name and token/ticket for authentication purpose
		/// </summary>
		public TokenCredential TokenCredential
		{
			get
			{
				return _tokenCredential;
			}
			set
			{
				// Changing credentials drops the token and cached folder tree so the next call
				// signs in again; cached item infos are kept and still hold the old credential and
				// token.
				_tokenCredential = value;

				// clear token and cached services
				_token = null;
				_servicesInfo = null;
			}
		}

		/// <summary>
		/// Gets or sets system credentials. The default value is null. If you're accessing 
		/// a map server that uses the Windows authentication, you have to provide a 
		/// username/password to get a json or other response from the web server
		/// </summary>
		public ICredentials Credentials
		{
			get
			{
				return _credentials;
			}
			set
			{
				_credentials = value;
				_servicesInfo = null;
			}
		}

		/// <summary>
		/// Occurs when the GetServicesInfoAsync work is completed
		/// </summary>
		public event EventHandler<AsyncRequestCompletedEventArgs<ServiceFolder>> GetServicesInfoAsyncCompleted;

		/// <summary>
		/// Occurs when the GetServiceItemInfoAsync work is completed
		/// </summary>
		public event EventHandler<AsyncRequestCompletedEventArgs<ServiceItemInfo>> GetServiceItemInfoAsyncCompleted;

		/// <summary>
		/// Occurs when the GetServicesItemInfosAsync work is completed
		/// </summary>
		public event EventHandler<AsyncRequestCompletedEventArgs<ServiceItemFolder>> GetServicesItemInfoAsyncCompleted;


		/// <summary>
		/// Returns a collection of services available from the ArcGIS Server
		/// </summary>
		/// <returns>Provides a collection of endpoints (urls)</returns>
		public ServiceFolder GetServicesInfo()
		{
			// if we haven't already retrieved this information, go and get it
			if (!_isInitialized)
			{
				// Server info must be read first because it sets IsTokenBasedSecurity and
				// CurrentVersion, which every later request depends on.
				GetServerInfo();
			}

			if (_servicesInfo != null)
			{
				return _servicesInfo;
			}

			string servicesUrl = _url + "/services";
			ServiceFolder servicesInfo = new ServiceFolder(null, servicesUrl);

			// add services
			AddServices(servicesInfo, servicesUrl);

			_servicesInfo = servicesInfo;
			return _servicesInfo;
		}


		/// <summary>
		/// Asynchronously returns a collection of services available from the ArcGIS Server
		/// </summary>
		/// <returns>Provides a collection of endpoints (urls)</returns>
		public void GetServicesInfoAsync()
		{
			// Runs the whole synchronous walk on a pool thread; any exception is handed to the
			// completed event instead of being thrown.
			System.Threading.ThreadPool.QueueUserWorkItem(delegate
			{
				Exception exception = null;
				try
				{
					GetServicesInfo();
				}
				catch (Exception ex)
				{
					exception = ex;
				}

				// switch to the thread that was previously used
				if (_context != null)
				{
					// The posted array order must match what UpdateOnCallingThread unpacks:
					// handler, value, exception.
					_context.Post(UpdateOnCallingThread<ServiceFolder>,
						new object[] { GetServicesInfoAsyncCompleted, _servicesInfo, exception });
				}
				else
				{
					RaiseGetServicesInfoAsyncCompleted<ServiceFolder>(GetServicesInfoAsyncCompleted, _servicesInfo, exception);
				}
			});
		}


		/// <summary>
		/// Returns a collection of service items available from the ArcGIS Server
		/// </summary>
		/// <returns>Provides a collection of ServiceInfo</returns>
		public ServiceItemFolder GetServicesItemInfos()
		{
			return GetServicesItemInfos(null);
		}

		/// <summary>
		/// Returns a collection of service items available from the ArcGIS Server
		/// </summary>
		/// <returns>Provides a collection of ServiceInfo</returns>
		public ServiceItemFolder GetServicesItemInfos(string serverTypeFilter)
		{
			// if we haven't already retrieved this information, go and get it
			if (!_isInitialized)
			{
				GetServerInfo();
			}

			// find the first service we can and get some info
			if (_servicesInfo == null)
			{
				// Requires the folder tree; building it here means one call does the full walk,
				// one request per service plus the folder listings.
				GetServicesInfo();
			}

			ServiceItemFolder serviceItemsInfos = new ServiceItemFolder(_servicesInfo.Name, _servicesInfo.Url);
			AddServiceItemInfo(serviceItemsInfos, _servicesInfo, serverTypeFilter);

			// read detailed info for each service
			return serviceItemsInfos;
		}


		/// <summary>
		/// Asynchronously returns a collection of services available from the ArcGIS Server
		/// </summary>
		/// <returns>Provides a collection of endpoints (urls)</returns>
		public void GetServicesItemInfosAsync()
		{
			GetServicesItemInfosAsync(null);
		}
		/// <summary>
		/// Asynchronously returns a collection of services available from the ArcGIS Server
		/// </summary>
		/// <returns>Provides a collection of endpoints (urls)</returns>
		public void GetServicesItemInfosAsync(string serverTypeFilter)
		{
			System.Threading.ThreadPool.QueueUserWorkItem(delegate
			{
				Exception exception = null;
				ServiceItemFolder folder = null;
				try
				{
					folder = GetServicesItemInfos(serverTypeFilter);
				}
				catch (Exception ex)
				{
					exception = ex;
				}

				// switch to the thread that was previously used
				if (_context != null)
				{
					_context.Post(UpdateOnCallingThread<ServiceItemFolder>,
						new object[] { GetServicesItemInfoAsyncCompleted, folder, exception });
				}
				else
				{
					RaiseGetServicesInfoAsyncCompleted<ServiceItemFolder>(GetServicesItemInfoAsyncCompleted, folder, exception);
				}
			});
		}



		/// <summary>
		/// Returns the ServiceItemInfo given a single service info.
		/// ServiceItemInfo is a superset that sometimes requires server round trips, and this method allows
		/// you to get the superset only for items you care about.
		/// </summary>
		/// <returns>ServiceItemInfo for the proovided service</returns>
		public ServiceItemInfo GetServiceItemInfo(ServiceInfo serviceInfo)
		{
			// if we haven't already retrieved this information, go and get it
			if (!_isInitialized)
			{
				GetServerInfo();
			}

			// if we have the info cached, return it
			lock (_serviceItemInfos)
			{
				ServiceItemInfo cachedInfo;
				if (_serviceItemInfos.TryGetValue(serviceInfo.Url, out cachedInfo))
					return cachedInfo;
			}

			// get service specific info
			Dictionary<string, object> jsonObject = null; 
			ServiceItemInfo itemInfo = new ServiceItemInfo();
			itemInfo.SpatialReference = new SpatialReferenceCode();

			// Servers before 10.1 describe a service on its own root resource; 10.1 and later use
			// the /info/iteminfo and /cacheInfo resources.
			if (this.CurrentVersion < 10.1)
			{
				jsonObject = GetJsonObject(serviceInfo.Url);
				// additional info specific to map services (ie., not geoprocessing services)
				if (jsonObject.ContainsKey("singleFusedMapCache"))       
				{     
					itemInfo.IsSingleFusedCacheMap = Convert.ToBoolean(jsonObject["singleFusedMapCache"]);        
				}   
					
				if (jsonObject.ContainsKey("spatialReference"))       
				{
					Dictionary<string, object> sr = jsonObject["spatialReference"] as Dictionary<string, object>;
					if (sr.ContainsKey("wkid"))
					{
						try
						{
							// A spatial reference the runtime cannot create is swallowed, leaving
							// the code or string that was already set.
							itemInfo.SpatialReference.FactoryCode = Convert.ToInt32(sr["wkid"]);
							using (SpatialReference spatialReference = SpatialReference.Create(itemInfo.SpatialReference.FactoryCode))
							{
								itemInfo.SpatialReference.CoordinateSystemString = spatialReference.CoordinateSystemString;
							}
						}
						catch
						{
						}
					}
					else if(sr.ContainsKey("wkt"))
					{
						try
						{
							itemInfo.SpatialReference.CoordinateSystemString = sr["wkt"].ToString();
							using (SpatialReference spatialReference = SpatialReference.Create(itemInfo.SpatialReference.CoordinateSystemString))
							{
								itemInfo.SpatialReference.FactoryCode = spatialReference.FactoryCode;
							}
						}
						catch
						{
						}
					}
				}

				// description (needed onyl for ArcPad, but who cares, just read what we have)
				if (jsonObject.ContainsKey("documentInfo"))       
				{
					Dictionary<string, object> documentInfo = jsonObject["documentInfo"] as Dictionary<string, object>;
					itemInfo.Title = documentInfo["Title"] as string;
				}

				if (jsonObject.ContainsKey("description"))
				{
					itemInfo.Description = jsonObject["description"] as string;
				}
			}
			else
			{
				string infoUrlStr = string.Format("{0}/info/iteminfo", serviceInfo.Url);
				jsonObject = GetJsonObject(infoUrlStr);

				if (jsonObject.ContainsKey("spatialReference"))
				{
					itemInfo.SpatialReference.CoordinateSystemString = jsonObject["spatialReference"] as string;
				}
				if (jsonObject.ContainsKey("thumbnail"))
				{
					itemInfo.ThumbnailPath = jsonObject["thumbnail"] as string;
				}
				if (jsonObject.ContainsKey("guid"))  //Lower case is for imageServer.
				{
					itemInfo.Guid = jsonObject["guid"] as string;
				}
				if (jsonObject.ContainsKey("summary"))
				{
					itemInfo.Summary = jsonObject["summary"] as string;
				}
				if (jsonObject.ContainsKey("Summary"))  //Upper case is for imageServer.
				{
					itemInfo.Summary = jsonObject["Summary"] as string;
				}
				if (jsonObject.ContainsKey("title"))
				{
					itemInfo.Title = jsonObject["title"] as string;
				}
				if (jsonObject.ContainsKey("type"))
				{
					itemInfo.Type = jsonObject["type"] as string;
				}
				if (jsonObject.ContainsKey("description"))
				{
					itemInfo.Description = jsonObject["description"] as string;
				}


				//For ArcGIS Server 10.1 or above, we have to use /cacheInfo endpoint to determine the storageInfo.
				if (string.Compare(serviceInfo.ServerType, "MapServer", true) == 0)
				{
					infoUrlStr = string.Format("{0}/cacheInfo", serviceInfo.Url);
					jsonObject = GetJsonObject(infoUrlStr);
					if (jsonObject.ContainsKey("storageInfo"))
					{
						// Only the shape of storageInfo is checked: an object means a fused cache,
						// any other value means not.
						bool isSingleFusedMapCache = jsonObject["storageInfo"] is Dictionary<string, object> ? true : false;
						itemInfo.IsSingleFusedCacheMap = isSingleFusedMapCache;
					}
				}
			}

			// common stuff
			itemInfo.Name = serviceInfo.Name;
			itemInfo.Url = serviceInfo.Url;
			itemInfo.TokenCredential = this.TokenCredential;
			itemInfo.Credentials = this.Credentials;
			itemInfo.Token = _token;
						
			// cache the item info
			lock (_serviceItemInfos)
			{
				_serviceItemInfos[itemInfo.Url] = itemInfo;
			}

			return itemInfo;
		}



		/// <summary>
		/// Asynchronously returns the ServiceItemInfo given a single service info.
		/// ServiceItemInfo is a superset that sometimes requires server round trips, and this method allows
		/// you to get the superset only for items you care about.
		/// </summary>
		/// <returns>ServiceItemInfo for the proovided service</returns>
		public void GetServiceItemInfoAsync(ServiceInfo serviceInfo)
		{
			System.Threading.ThreadPool.QueueUserWorkItem(delegate
			{
				Exception exception = null;
				ServiceItemInfo serviceItemInfo = null;
				try
				{
					serviceItemInfo = GetServiceItemInfo(serviceInfo);
				}
				catch (Exception ex)
				{
					exception = ex;
				}

				// switch to the thread that was previously used
				if (_context != null)
				{
					_context.Post(UpdateOnCallingThread<ServiceItemInfo>,
						new object[] { GetServiceItemInfoAsyncCompleted, serviceItemInfo, exception });
				}
				else
				{
					RaiseGetServicesInfoAsyncCompleted<ServiceItemInfo>(GetServiceItemInfoAsyncCompleted, serviceItemInfo, exception);
				}
			});
		}


		/// <summary>
		/// Returns the service connection information including credential information 
		/// required to make queries using detached geodatabase mechanism
		/// </summary>
		/// <param name="serviceInfo">The published mobile service info</param>
		/// <returns>A MobileServiceConnection object containing connection information for the detached geodatabase</returns>
		public MobileServiceConnection GetMobileServiceConnection(ServiceInfo serviceInfo)
		{
			// Only MobileServer entries are accepted, compared without regard to case.
			if (string.Compare(serviceInfo.ServerType, "MobileServer", true) != 0)
				throw new InvalidOperationException("Not a valid mobile service type");

			MobileServiceConnection connection = new MobileServiceConnection();
			connection.Url = serviceInfo.Url;
			connection.WebClientProtocolType = WebClientProtocolType.BinaryWebService;						
			connection.TokenCredential = this.TokenCredential;
			connection.WebClientProtocol.Credentials = this.Credentials;			
			return connection;
		}


		/// <summary>
		/// Clears the cached information
		/// </summary>
		public void Refresh()
		{
			_servicesInfo = null;
			lock (_serviceItemInfos)
			{
				_serviceItemInfos.Clear();
			}
		}


		// get the soap url for a rest url
		internal string GetSoapUrl(string restUrl)
		{
			// make sure the rest url appears in the right format
			if (!restUrl.ToLower().Contains("/rest/"))
			{
				return restUrl;
			}

			// find the index of the services and strip out everything before it
			string transformedString = restUrl.Substring(0, restUrl.IndexOf("/rest/") + "/rest/".Length);

			// get the name of the service
			int servicesIndex = restUrl.IndexOf("/services/");
			// Computed before the index is checked; when "/services/" is absent the index is -1
			// and this value is ignored.
			int serviceSubindex = servicesIndex + "/services/".Length;
			if (servicesIndex >= 0)
			{
				if (restUrl.Length - serviceSubindex > 0)
				{
					return string.Format("{0}/{1}", SoapUrl, restUrl.Substring(serviceSubindex,
						restUrl.Length - serviceSubindex));
				}
			}

			return restUrl;
		}

		/// <summary>
		/// Creates an instance of ServerCatalog
		/// </summary>
		/// <param name="url">The ArcGIS Server url</param>
		/// <param name="tokenCredential">The credential for the ArcGIS Server</param>
		/// <param name="credential">The windows credential for the ArcGIS Server</param>
		/// <returns>An instance of ServerCatalog</returns>
		public static ServerCatalog Create(string url, TokenCredential tokenCredential, ICredentials credential)
		{
			ServerCatalog catalog = new ServerCatalog(url);
			// token has to be set before we call server info, if the server is secure
			catalog.TokenCredential = tokenCredential;
			catalog.Credentials = credential;
			// Fetched straight away so the returned catalog already knows its version and security
			// mode.
			catalog.GetServerInfo();
			return catalog;
		}

		// get server specific information
		private void GetServerInfo()
		{
			string requestUrl = _url + "/info";
			Dictionary<string, object> jsonObject = GetJsonObject(requestUrl);

			// server
			if (jsonObject.ContainsKey("currentVersion"))
			{
				CurrentVersion = Convert.ToDouble(jsonObject["currentVersion"]);
			}
			
			if (jsonObject.ContainsKey("soapUrl"))				
			{
				SoapUrl = jsonObject["soapUrl"] as string;
			}

			if (jsonObject.ContainsKey("secureSoapUrl"))
			{
				SecureSoapUrl = jsonObject["secureSoapUrl"] as string;
			}

			if (jsonObject.ContainsKey("owningSystemUrl"))
			{
				OwningSystemUrl = jsonObject["owningSystemUrl"] as string;
			}

			if (jsonObject.ContainsKey("owningTenant"))
			{
				OwningTenant = jsonObject["owningTenant"] as string;
			}

			// authentication
			if (jsonObject.ContainsKey("authInfo"))
			{
				Dictionary<string, object> authInfo = jsonObject["authInfo"] as Dictionary<string, object>;
				if (authInfo.ContainsKey("isTokenBasedSecurity"))
				{
					IsTokenBasedSecurity = Convert.ToBoolean(authInfo["isTokenBasedSecurity"]);
				}

				if (authInfo.ContainsKey("tokenServicesUrl"))
				{
					TokenServicesUrl = authInfo["tokenServicesUrl"] as string;
				}
			}

			_isInitialized = true;
		}


		// get the login token
		private void GenerateToken()
		{
			try
			{
				// generate token	
				_token = TokenGenerator.GenerateToken(TokenServicesUrl, TokenCredential);
			}
			catch (WebException ex)
			{
				// Only a 403 is turned into a credential error; other web failures are swallowed
				// and leave _token null, so requests then go out without a token.
				if (ex.Response is HttpWebResponse && ((HttpWebResponse)ex.Response).StatusCode == HttpStatusCode.Forbidden)
				{
					throw new TokenCredentialException(ex.Message, (int)HttpStatusCode.Forbidden);
				}
			}
		}


		// gets an object from a url
		private Dictionary<string, object> GetJsonObject(string url)
		{
			Dictionary<string, object> data = null;

			// go to the url
			HttpWebRequest request = null;
			int tokenAttempts = 0;
			// Loops until a response parses, or until a non-token error or the retry limit ends it
			// by throwing.
			while (true)
			{
				try
				{
					if (IsTokenBasedSecurity && _token == null)
					{
						GenerateToken();
					}

					// The token is appended only on token-secured servers that hold a non-empty
					// token. Example: ".../info?f=json&token=abc".
					string requestUrl = string.Format("{0}?f=json{1}", url, IsTokenBasedSecurity == false || string.IsNullOrEmpty(_token) ?
						null : "&token=" + _token);
					request = (HttpWebRequest)WebRequest.Create(requestUrl);
					request.Timeout = 60000;

					// tell the server who we are 
					request.UserAgent = USER_AGENT;

					// set the credentials of the web request to whatever was passed in
					request.Credentials = Credentials;

					WebResponse response = request.GetResponse();
					if (response == null)
					{
						throw new InvalidOperationException();
					}

					using (StreamReader reader = new StreamReader(response.GetResponseStream()))
					{
						JavaScriptSerializer serializer = new JavaScriptSerializer();
						data = serializer.Deserialize<Dictionary<string, object>>(reader.ReadToEnd());

						// The server may report errors with HTTP 200 inside the JSON body, so the
						// body is checked before it is accepted.
						TryThrowJsonException(data);
						break;
					}
				}
				catch (WebException webException)
				{
					// handle exceptions that don't deal with authentication
					if (webException.Status != WebExceptionStatus.ProtocolError)
					{
						throw;
					}
					HttpWebResponse errorResponse = webException.Response as HttpWebResponse;
					if (errorResponse == null)
					{
						throw;
					}

					int statusCode = (int)errorResponse.StatusCode;

					// if the service returned an error that indicates a token issue, and 
					// we haven't made too many tries to get a valid token, take a moment to 
					// refetch a token and try again
					if ((statusCode == 498 || statusCode == 499) ||
						(IsTokenBasedSecurity && statusCode == 403))
					{
						tokenAttempts++;

						// don't allow an infinite number of invalid tokens. limit requests
						// to 3 attempts.
						if (tokenAttempts > 2)
						{
							throw new TokenCredentialException(webException.Message, statusCode, webException.InnerException);
						}

						// we'll need to generate a new token to be safe.  the valid of the
						// current token has expired
						_token = null;
						// Clearing the token makes the next pass generate a fresh one before it
						// resends.
						continue;
					}
					else
					{
						// unexpected response, so throw an exception
						throw;
					}
				}
			}

			return data;
		}


		// raises the event to switch back threads
		private void UpdateOnCallingThread<T>(object state)
		{
			object[] args = state as object[];
			// Pairs with the three-element array posted by the async methods; a different order
			// breaks the casts.
			RaiseGetServicesInfoAsyncCompleted<T>(args[0] as EventHandler<AsyncRequestCompletedEventArgs<T>>, (T)args[1], args[2] as Exception);
		}

		// raises the event after the info information has been retrieved
		private void RaiseGetServicesInfoAsyncCompleted<T>(EventHandler<AsyncRequestCompletedEventArgs<T>> handler, T value, Exception ex)
		{
			if (handler != null)
			{
				handler(this, new AsyncRequestCompletedEventArgs<T>(value, ex, false, null));
			}
		}

		private void AddServices(ServiceFolder servicesInfo, string url)
		{
			Dictionary<string, object> jsonObject = GetJsonObject(url);

			// add services at the current directory level
			if (jsonObject.ContainsKey("services"))
			{
				ArrayList values = jsonObject["services"] as ArrayList;
				AddServices(servicesInfo, values, url);
			}

			// add folders
			if (!jsonObject.ContainsKey("folders"))
			{
				return;
			}

			ArrayList folders = jsonObject["folders"] as ArrayList;
			if ( null == folders )
			{
				return ;
			}

			foreach (string folderName in folders)
			{
				// Folder names come back relative to the root, so each folder url is built from
				// the level that listed it.
				string folderUrl = url + string.Format("/{0}", folderName);
				ServiceFolder folderInfo = new ServiceFolder(folderName, folderUrl);
				folderInfo.Services = new List<ServiceInfo>();
				servicesInfo.Services.Add(folderInfo);
				AddServices(folderInfo, folderUrl);
			}
		}

		private void AddServices(ServiceFolder info, ArrayList items, string url)
		{
			if (items == null)
			{
				return;
			}

			foreach (Dictionary<string, object> values in items)
			{
				string typeName = values["type"] as string;
				string serviceName = values["name"] as string;
				ServiceInfo serviceInfo = new ServiceInfo();
				serviceInfo.Name = serviceName;
				serviceInfo.Url = url;
				serviceInfo.ServerType = typeName;

				// ex. "Folder/Service/MapServer"
				string[] serviceNameParts = serviceName.Split('/');
				// Services inside folders are named "Folder/Service"; only the second segment is
				// kept as the display name.
				if ((null != serviceNameParts) && (serviceNameParts.Length > 1))
				{
					serviceInfo.Name = serviceNameParts[1];
				}

				// format the url to have the service name & server type appended (if we have a type)
				if (!string.IsNullOrEmpty(typeName))
				{
					if (string.Compare(serviceInfo.ServerType, "MobileServer", true) == 0)
					{						
						// Mobile services are reached beneath their map service, as
						// ".../Name/MapServer/MobileServer".
						serviceInfo.Url = string.Format("{0}/{1}/MapServer/{2}", url, serviceInfo.Name, typeName);
					}
					else
					{
						serviceInfo.Url = string.Format("{0}/{1}/{2}", url, serviceInfo.Name, typeName);
					}
				}

				info.Services.Add(serviceInfo);
			}
		}

		private void AddServiceItemInfo(ServiceItemFolder servicesItemInfos, ServiceFolder services, string serverType)
		{
			foreach (ServiceInfo info in services.Services)
			{
				if (info.ServiceType == ServiceInfoType.Folder)
				{
					ServiceItemFolder itemFolder = new ServiceItemFolder(info.Name, info.Url);
					itemFolder.Name = info.Name;
					itemFolder.Url = info.Url;
					servicesItemInfos.Services.Add(itemFolder);
					AddServiceItemInfo(itemFolder, info as ServiceFolder, serverType);
				}
				else
				{
					if (serverType == null ||
						string.Compare(serverType, info.ServerType, true) == 0)
					{
						// Each matching service costs one or two server requests unless its info
						// is already cached.
						ServiceItemInfo itemInfo = GetServiceItemInfo(info);
						// Overwrites the cached object, so every folder tree built later shares
						// and changes the same instance.
						itemInfo.Name = info.Name;
						itemInfo.Url = info.Url;
                                                itemInfo.ServerType = info.ServerType;
						servicesItemInfos.Services.Add(itemInfo);
					}
				}
			}
		}

        /// <summary>
        /// Retrieves the cached ServiceItemInfo instead of server round-trip to get the infomation.
        /// In some cases, the server round-trip will cause the server to crash for batch retrieving the information.
        /// So we need to cache them to avoid multiple round-trip to get repeated information from server.
        /// </summary>
        private ServiceItemInfo GetServiceItemInfoFromCache(ServiceItemFolder serviceItemsInfo, ServiceInfo serviceInfo)
        {
            foreach (ServiceItemInfo itemInfo in serviceItemsInfo.Services)
            {
                if (string.Compare(itemInfo.Url, serviceInfo.Url, true) == 0)
                {
                    return itemInfo;
                }
                ServiceItemFolder serviceItemFolder = itemInfo as ServiceItemFolder;
                if (serviceItemFolder != null)
                {
                    ServiceItemInfo found = GetServiceItemInfoFromCache(serviceItemFolder, serviceInfo);
                    if (found != null)
                    {
                        return found;
                    }
                }
            }

            return null;
        }
		private void TryThrowJsonException(Dictionary<string, object> jsonData)
		{
			if (jsonData.ContainsKey("error"))
			{
				// got an error
				jsonData = jsonData["error"] as Dictionary<string, object>;
				// The cast to int throws if the code was deserialized as another numeric type.
				if (jsonData.ContainsKey("code") && (int)jsonData["code"] > 0)
				{
					int code = Convert.ToInt32(jsonData["code"]);
					// Token-related codes become TokenCredentialException so callers can prompt
					// for sign-in again.
					if (code == 499 || code == 498 || code == 403)
					{
						throw new TokenCredentialException(jsonData["message"] as string, code);
					}
					else
					{
						throw new InvalidOperationException(jsonData["message"] as string);
					}
				}
				else if (jsonData.ContainsKey("message"))
				{
					throw new InvalidOperationException(jsonData["message"] as string);
				}
			}
		}
	}
}
