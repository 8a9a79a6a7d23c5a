/*
 * Describes Bing imagery as a tile cache and builds each tile's URL. GetTileCacheInfo fetches
 * imagery metadata for the chosen style, turns the returned zoom range into levels of detail from
 * a fixed scale table, and stores the returned URI template and subdomains. GetTileImageUrl and
 * TestTileImage need those stored values, so until GetTileCacheInfo has succeeded they return null
 * and false.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net;
using System.ServiceModel;
using System.Text;
using ESRI.ArcGIS.Client.Geometry;
using ESRI.ArcGIS.Mobile.DataProducts.RasterData;

namespace SELVEREN.Aspect.Desktop.ArcGIS.Basemap
{
	public class BingTileCacheServiceProxy : TileCacheServiceProxy
	{
		private readonly ESRI.ArcGIS.Client.Bing.TileLayer.LayerType _layerType;
		private static readonly SpatialReference SpatialReference = new SpatialReference(102100);
		private string[] _subDomains;
		private string _uriTemplate;
		/// <summary>
		/// Map scale per zero-based zoom index, each entry about half the previous one.
		/// </summary>
		private readonly Dictionary<int, double> _scaleMap = new Dictionary<int, double>();


		public BingTileCacheServiceProxy(ESRI.ArcGIS.Client.Bing.TileLayer.LayerType layerType, string token)
			: base("http://dev.virtualearth.net/webservices/v1/imageryservice/imageryservice.svc")
		{
			_layerType = layerType;
			Token = token;
			_scaleMap.Add(0, 295829355.45);
			_scaleMap.Add(1, 147914677.73);
			_scaleMap.Add(2, 73957338.86);
			_scaleMap.Add(3, 36978669.43);
			_scaleMap.Add(4, 18489334.72);
			_scaleMap.Add(5, 9244667.36);
			_scaleMap.Add(6, 4622333.68);
			_scaleMap.Add(7, 2311166.84);
			_scaleMap.Add(8, 1155583.42);
			_scaleMap.Add(9, 577791.71);
			_scaleMap.Add(10, 288895.85);
			_scaleMap.Add(11, 144447.93);
			_scaleMap.Add(12, 72223.96);
			_scaleMap.Add(13, 36111.98);
			_scaleMap.Add(14, 18055.99);
			_scaleMap.Add(15, 9028);
			_scaleMap.Add(16, 4514);
			_scaleMap.Add(17, 2257);
			_scaleMap.Add(18, 1128.5);
			_scaleMap.Add(19, 564.25);
			_scaleMap.Add(20, 282.12);
			_scaleMap.Add(21, 141.06);
			_scaleMap.Add(22, 70.53);
		}



		public override bool AllowParallel
		{
			get { return true; }
		}



		public override string ConfigXml
		{
			get { return Properties.Resources.conf_bing; }
		}



		public override TileCacheInfo GetTileCacheInfo()
		{
			var request = new dev.virtualearth.net.webservices.v1.imagery.ImageryMetadataRequest
			{
				Credentials = new dev.virtualearth.net.webservices.v1.common.Credentials
				{
					ApplicationId = Token
				}
			};

			// Only Aerial and AerialWithLabels get their own style; any other layer type is
			// requested as Road.
			switch (_layerType)
			{
				case ESRI.ArcGIS.Client.Bing.TileLayer.LayerType.Aerial:
					request.Style = dev.virtualearth.net.webservices.v1.common.MapStyle.Aerial;
					break;
				case ESRI.ArcGIS.Client.Bing.TileLayer.LayerType.AerialWithLabels:
					request.Style = dev.virtualearth.net.webservices.v1.common.MapStyle.AerialWithLabels;
					break;
				default:
					request.Style = dev.virtualearth.net.webservices.v1.common.MapStyle.Road;
					break;
			}

			var binding = new BasicHttpBinding
			{
				MaxBufferSize = int.MaxValue,
				MaxReceivedMessageSize = 2147483647,
				Security =
				{
					Mode = BasicHttpSecurityMode.None,
				},
			};
			var endpointAddress = new EndpointAddress(TileCacheServiceBaseUrl);
			var client = new ImageryServiceClient(binding, endpointAddress);

			request.Options = new dev.virtualearth.net.webservices.v1.imagery.ImageryMetadataOptions
			{
				ReturnImageryProviders = true,
				UriScheme = dev.virtualearth.net.webservices.v1.common.UriScheme.Http
			};
			var response = client.GetImageryMetadata(request);
			// Only the first result is used; an empty result set throws
			// TileCacheDownloadException.
			if (response.Results.Length == 0)
			{
				throw new TileCacheDownloadException("Unable to retrieve metadata for the Bing imagery.");
			}
			var result = response.Results[0];
			var minZoom = result.ZoomRange.From;
			var maxZoom = result.ZoomRange.To;


			var tileInfo = new ESRI.ArcGIS.Mobile.DataProducts.RasterData.TileInfo()
			{
				Rows = result.ImageSize.Width,
				Cols = result.ImageSize.Height
			};
			tileInfo.Origin.X = -20037508.3427892;
			tileInfo.Origin.Y = 20037508.3427892;


			// Scale indices always start at 0, and the loop runs maxZoom - minZoom + 2 times. For
			// minZoom 1 and maxZoom 21 that is 22 levels, with indices 0 to 21 and ids 1 to 22.
			// The table ends at index 22, so more iterations throw KeyNotFoundException. Each
			// resolution is the scale divided by what GetScale returns for resolution 1.0 at 96
			// DPI.
			for (int i = 0; i < maxZoom - minZoom + 2; i++)
			{
				var squigglyCalcValue = Geometry.GetScale(1.0, SpatialReference, 96.0);
				var resolution = _scaleMap[i]/squigglyCalcValue;
				tileInfo.Lods.Add(new ESRI.ArcGIS.Mobile.DataProducts.RasterData.LevelOfDetail(i + 1, _scaleMap[i], resolution));
			}

			_uriTemplate = result.ImageUri;
			_subDomains = result.ImageUriSubdomains;

			return new TileCacheInfo() { TileInfo = tileInfo };
		}



		protected override string GetTileImageUrl(int level, int row, int column)
		{
			// Without a stored template, subdomains or token, no URL can be built, and
			// TestTileImage reports such a tile as missing.
			if (string.IsNullOrEmpty(_uriTemplate) || _subDomains == null || string.IsNullOrEmpty(Token))
			{
				return null;
			}

			var sb = new StringBuilder();

			// Quadkey digits run from the highest bit down, each being column bit + 2 × row bit.
			// Level 3, column 3 (011), row 5 (101) gives "213", and level 0 gives an empty
			// quadkey.
			for (int i = level; i > 0; i--)
			{
				char digit = '0';
				var mask = 1 << (i - 1);
				if ((column & mask) != 0)
				{
					digit++;
				}

				if ((row & mask) != 0)
				{
					digit++;
					digit++;
				}

				sb.Append(digit);
			}

			// Spreads requests across the subdomains: with 4 subdomains, level 3, column 3, row 5
			// uses index 11 % 4 = 3.
			var subdomain = _subDomains[(level + column + row)%_subDomains.Length];

			return _uriTemplate.Replace("{culture}", CultureInfo.CurrentUICulture.ToString())
				.Replace("{token}", Token)
				.Replace("{quadkey}", sb.ToString())
				.Replace("{subdomain}", subdomain);
		}



		public override bool TestTileImage(int level, int row, int column)
		{
			var url = GetTileImageUrl(level, row, column);
			if (string.IsNullOrEmpty(url))
			{
				return false;
			}

			using (HttpWebResponse response = GetWebResponse(url))
			{
				// A tile counts as present unless an X-VE-Tile-Info header contains "no-tile"; the
				// response is disposed once its headers are read.
				return !(response.Headers.AllKeys.Contains("X-VE-Tile-Info") &&
					response.Headers["X-VE-Tile-Info"].Contains("no-tile"));
			}
		}
	}
}
