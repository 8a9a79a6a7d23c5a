// Stand-in for the ArcGIS API for WPF (ESRI.ArcGIS.Client.Bing): the Bing Maps tile layer. Plain:
// it holds its key, style and culture and builds tile addresses; no tile is fetched.
using System.Globalization;
using System.Text;

namespace ESRI.ArcGIS.Client.Bing
{
    public class TileLayer : TiledMapServiceLayer
    {
        public enum LayerType
        {
            Road,
            Aerial,
            AerialWithLabels,
        }

        public string Token { get; set; }

        public LayerType LayerStyle { get; set; }

        public CultureInfo Culture { get; set; }

        /// <summary>The address template of the tiles; {quadkey} stands for the tile's quadkey.</summary>
        public string TileUrlTemplate { get; set; }

        public override string GetTileUrl(int level, int row, int col)
        {
            if (string.IsNullOrEmpty(TileUrlTemplate))
            {
                return null;
            }

            var quadKey = new StringBuilder();
            for (var i = level; i > 0; i--)
            {
                var digit = 0;
                var mask = 1 << (i - 1);
                if ((col & mask) != 0)
                {
                    digit += 1;
                }
                if ((row & mask) != 0)
                {
                    digit += 2;
                }
                quadKey.Append(digit);
            }

            return TileUrlTemplate.Replace("{quadkey}", quadKey.ToString())
                .Replace("{culture}", (Culture ?? CultureInfo.CurrentUICulture).Name);
        }
    }
}
