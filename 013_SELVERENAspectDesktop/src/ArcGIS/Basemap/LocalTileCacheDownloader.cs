/*
 * Copies the tiles of a remote tile cache that cover an envelope into a local folder, then writes
 * two configuration files beside them. DownloadCache fetches the cache's tile info through the
 * service proxy, settles the range of levels, and builds a list of tile indices for each level.
 * DownloadTiles then fetches each level's tiles in parallel through ProcessTile, which saves each
 * image under _alllayers and raises progress. Next, conf.xml is written from the proxy's ConfigXml
 * and conf.cdi from an embedded template with the extent filled in. Stop, callable from another
 * thread, sets a flag checked between phases and cancels the level in progress.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Net;
using System.Threading;
using System.Threading.Tasks;
using System.Xml.Linq;
using ESRI.ArcGIS.Client.Geometry;
using ESRI.ArcGIS.Mobile.DataProducts.RasterData;
using SELVEREN.Aspect.Desktop.Properties;
using SELVEREN.Common.Logging;
using SELVEREN.Common.Storage;

namespace SELVEREN.Aspect.Desktop.ArcGIS.Basemap
{
    /// <summary>
    /// Manages the downloading of tiles from a tile cache server.
    /// </summary>
    public class LocalTileCacheDownloader
    {
        /// <summary>
        /// Name of the file written to the local cache
        /// </summary>
        private const string ConfCdiName = "conf.cdi";

        /// <summary>
        /// Name of the Esri configuration file written for caching local tiles to disk
        /// </summary>
        private const string ConfXmlName = "conf.xml";

        /// <summary>
        /// This is the root tile path that is written out when tiles are saved to disk
        /// </summary>
        private const string TileRootPath = "_alllayers";

        /// <summary>
        /// File and directory access goes through these abstractions for the existence checks,
        /// directory creation and tile deletion. conf.xml, conf.cdi and the tile images themselves
        /// are written directly by FileStream, XDocument and Bitmap.Save.
        /// </summary>
        private readonly IDirectory _directorySystem;
        private readonly IFile _fileSystem;
        private readonly TileCacheServiceProxy _tileCacheServiceProxy;
        /// <summary>
        /// Serializes IncrementProgress so that the downloaded count, remaining count and
        /// percentage raised together come from one consistent step while tiles finish on several
        /// threads.
        /// </summary>
        private readonly object _lock = new object();
        /// <summary>
        /// Replaced with a new source for each level in DownloadTiles, so Stop cancels only the
        /// level being downloaded at that moment.
        /// </summary>
        private CancellationTokenSource _cancellationToken;
        /// <summary>
        /// _totalTiles and _downloadedTiles are reset in GetNeededTiles at the start of each
        /// DownloadCache run; _failedTiles is reset in DownloadTiles.
        /// </summary>
        private int _downloadedTiles;
        private int _failedTiles;
        /// <summary>
        /// Set by Stop and cleared at the start of DownloadCache; the tile calculation loops and
        /// each phase of DownloadCache check it, so a stop ends the run with a false result.
        /// </summary>
        private bool _stop;
        private int _totalTiles;

        /// <summary>
        /// Initializes a new instance of the <see cref="LocalTileCacheDownloader" /> class.
        /// </summary>
        /// <param name="tileCacheServiceProxy">A service proxy to the tile cache service.</param>
        public LocalTileCacheDownloader(TileCacheServiceProxy tileCacheServiceProxy, IFile fileSystem, IDirectory directorySystem)
        {
            if (tileCacheServiceProxy == null)
            {
                throw new ArgumentNullException("tileCacheServiceProxy");
            }

            if (fileSystem == null)
            {
                throw new ArgumentNullException("fileSystem");
            }

            if (directorySystem == null)
            {
                throw new ArgumentNullException("directorySystem");
            }

            _tileCacheServiceProxy = tileCacheServiceProxy;
            _fileSystem = fileSystem;
            _directorySystem = directorySystem;
        }

        /// <summary>
        /// Occurs when the tile cache updates.
        /// </summary>
        public event EventHandler<TileCacheDownloadProgressEventArgs> ProgressChanged;

        /// <summary>
        /// Downloads and caches tiles within the passed envelop extent emitting progress along the way.
        /// </summary>
        /// <param name="outputFolder">The folder the cache is saved to.</param>
        /// <param name="extent">The extent to download and save tiles within.</param>
        /// <param name="minimumLevelOfDetail">The minimum level of detail to download.</param>
        /// <param name="maximumLevelOfDetail">The maximum level of detail to download.</param>
        public bool DownloadCache(string outputFolder, Envelope extent, int minimumLevelOfDetail = -1, int maximumLevelOfDetail = -1)
        {
            if (string.IsNullOrEmpty(outputFolder))
            {
                throw new ArgumentNullException("outputFolder");
            }

            if (extent == null)
            {
                throw new ArgumentNullException("extent");
            }

            TileCacheInfo tileCacheInfo;

            // A WebException while fetching the cache info is logged and wrapped, so the caller
            // sees a TileCacheDownloadException for this network failure.
            try
            {
                tileCacheInfo = _tileCacheServiceProxy.GetTileCacheInfo();
            }
            catch (WebException e)
            {
                ErrorLogger.Error(e.Message, e);
                throw new TileCacheDownloadException("The tile cache info was not retrieved.", e);
            }

            if (tileCacheInfo == null)
            {
                throw new TileCacheDownloadException("The tile service did not return valid tile cache info.");
            }

            // Without any levels there is no range to choose from, and the code below indexes
            // Lods[0].
            if (tileCacheInfo.TileInfo == null || tileCacheInfo.TileInfo.Lods == null || tileCacheInfo.TileInfo.Lods.Count == 0)
            {
                throw new TileCacheDownloadException("There are no available levels to download.");
            }

            // -1 means not given. A given minimum must lie between the first and last listed
            // levels; otherwise the first listed level is used.
            if (minimumLevelOfDetail != -1)
            {
                if (!LodIsValid(minimumLevelOfDetail, tileCacheInfo))
                {
                    throw new InvalidOperationException("The minimum level of detail does not fall into the range available in the tile cache.");
                }
            }
            else
            {
                minimumLevelOfDetail = tileCacheInfo.TileInfo.Lods[0].Level;
            }

            // A missing maximum is found by probing the server: the deepest level whose four
            // corner tiles for the extent all exist.
            if (maximumLevelOfDetail != -1)
            {
                if (!LodIsValid(maximumLevelOfDetail, tileCacheInfo))
                {
                    throw new InvalidOperationException("The maximum level of detail does not fall into the range available in the tile cache.");
                }
            }
            else
            {
                maximumLevelOfDetail = GetMaximumLevelOfDetail(extent, tileCacheInfo);
            }

            if (minimumLevelOfDetail > maximumLevelOfDetail)
            {
                throw new InvalidOperationException("The minimum level of detail cannot be less than the maximum level of detail.");
            }

            // The flag is cleared before tile calculation so that a Stop from an earlier run does
            // not end this one. A Stop during calculation leaves the tile lists partial, and the
            // !_stop check below then skips downloading.
            _stop = false;
            Dictionary<LevelOfDetail, IList<TileIndex>> neededTiles = GetNeededTiles(extent, tileCacheInfo, minimumLevelOfDetail, maximumLevelOfDetail);
            

            // Tiles go under outputFolder\_alllayers, while conf.xml and conf.cdi go directly in
            // outputFolder.
            string tilePath = Path.Combine(outputFolder, TileRootPath);
            if (!_directorySystem.Exists(tilePath))
            {
                _directorySystem.CreateDirectory(tilePath);
            }

            // The steps run in the order tiles, conf.xml, conf.cdi, and each is skipped once
            // stopped. A single failed tile makes the result false and leaves both configuration
            // files unwritten. A stop arriving at any point still yields false through the final
            // !_stop.
            if (!_stop && DownloadTiles(tilePath, neededTiles))
            {
                if (_failedTiles > 0) return false;

                if (!_stop)
                {
                    if (!SaveConfigXml(outputFolder))
                    {
                        return false;
                    }
                }

                if (!_stop)
                {
                    if (!SaveExtent(outputFolder, extent))
                    {
                        return false;
                    }
                }

                return !_stop;
            }

            return false;
        }

        /// <summary>
        /// Stops the download process.
        /// </summary>
        public void Stop()
        {
            // The flag alone would not halt a running level: cancelling the token makes
            // Parallel.ForEach stop starting tiles and throw OperationCanceledException, which
            // DownloadTiles turns into false. The token is null before any download has begun.
            _stop = true;
            if (_cancellationToken != null)
            {
                _cancellationToken.Cancel();
            }
        }

        private static string GetTileRelativeOutputPath(TileIndex tile)
        {
            // The R folder holds the row and the C file name holds the column, both as eight hex
            // digits. Level 3, row 26, column 5 gives L03\R0000001A\C00000005.jpg.
            string relativePath = string.Format("L{0}\\R{1}\\C{2}.jpg",
                                                tile.LevelOfDetail.ToString("D2"),
                                                tile.Row.ToString("X8"),
                                                tile.Column.ToString("X8"));
            return relativePath;
        }

        /// <summary>
        /// The same level and row folder as the tile path, without the file name; ProcessTile
        /// creates it before saving.
        /// </summary>
        private static string GetTileRelativeRowPath(TileIndex tile)
        {
            var path = string.Format("L{0}\\R{1}",
                                     tile.LevelOfDetail.ToString("D2"),
                                     tile.Row.ToString("X8"));
            return path;
        }

        /// <summary>
        /// Treats the first Lods entry as the lowest level and the last as the highest, so the list
        /// is expected in ascending order. Level numbers missing inside that span still pass.
        /// </summary>
        private static bool LodIsValid(int lod, TileCacheInfo tileCacheInfo)
        {
            int maxLod = tileCacheInfo.TileInfo.Lods[tileCacheInfo.TileInfo.Lods.Count - 1].Level;
            int minLod = tileCacheInfo.TileInfo.Lods[0].Level;
            return lod >= minLod && lod <= maxLod;
        }

        /// <summary>
        /// Writes the proxy's ConfigXml text unchanged. Only an IOException is caught; it is logged
        /// and turned into false.
        /// </summary>
        private bool SaveConfigXml(string outputFolder)
        {                 
            try
            {
                string confXmlPath = Path.Combine(outputFolder, ConfXmlName);
                // Create rewrites a conf.xml left by an earlier run, as the tiles are rewritten.
                using (var fileStream = new FileStream(confXmlPath, FileMode.Create))
                {
                    using (var stream = new StreamWriter(fileStream))
                    {
                        stream.Write(_tileCacheServiceProxy.ConfigXml);
                    }
                }

                return true;
            }
            catch (IOException e)
            {
                ErrorLogger.Error(e.Message, e);
                return false;
            }
        }

        private static bool SaveExtent(string outputFolder, Envelope extent)
        {
            try
            {
                string path = Path.Combine(outputFolder, ConfCdiName);
                // Create here too: an existing conf.cdi is rewritten. The template is written out
                // first, then loaded back and its EnvelopeN values replaced.
                using (var fileStream = new FileStream(path, FileMode.Create))
                {
                    using (var streamWriter = new StreamWriter(fileStream))
                    {
                        streamWriter.Write(Properties.Resources.conf_cdi);
                    }
                }

                // Reloading gives an XDocument to edit. The root must be EnvelopeN with XMin,
                // XMax, YMin and YMax children; if one is missing, the method returns false and
                // the unedited template stays on disk.
                XDocument doc = XDocument.Load(path);
                XElement envelopeN = doc.Element("EnvelopeN");
                if (envelopeN == null) return false;

                XElement xMin = envelopeN.Element("XMin");
                if (xMin == null) return false;
                // Invariant culture keeps a period as the decimal separator whatever the machine's
                // locale.
                xMin.Value = extent.XMin.ToString(CultureInfo.InvariantCulture);

                XElement xMax = envelopeN.Element("XMax");
                if (xMax == null) return false;
                xMax.Value = extent.XMax.ToString(CultureInfo.InvariantCulture);

                XElement yMin = envelopeN.Element("YMin");
                if (yMin == null) return false;
                yMin.Value = extent.YMin.ToString(CultureInfo.InvariantCulture);

                XElement yMax = envelopeN.Element("YMax");
                if (yMax == null) return false;
                yMax.Value = extent.YMax.ToString(CultureInfo.InvariantCulture);

                doc.Save(path);

                return true;
            }

            catch (IOException e)
            {
                ErrorLogger.Error(e.Message, e);
                return false;
            }
        }

        /// <summary>
        /// Levels are downloaded one at a time; only the tiles within a level run in parallel.
        /// </summary>
        private bool DownloadTiles(string outputDirectory, Dictionary<LevelOfDetail, IList<TileIndex>> neededTiles)
        {
            try
            {
                _failedTiles = 0;

                foreach (var tiles in neededTiles.Select(pair => pair.Value))
                {
                    _cancellationToken = new CancellationTokenSource();
                    var options = new ParallelOptions()
                    {
                        MaxDegreeOfParallelism = _tileCacheServiceProxy.AllowParallel ? Environment.ProcessorCount : 1,
                        CancellationToken = _cancellationToken.Token
                    };
                    // ProcessTile catches and counts a WebException itself, so such a failure does
                    // not end the loop. Other exceptions from a tile leave Parallel.ForEach
                    // wrapped in an AggregateException, which this method does not catch.
                    Parallel.ForEach(tiles, options, tile => ProcessTile(outputDirectory, tile));
                }
            }
            catch (OperationCanceledException)
            {
                // Only the cancellation triggered by Stop lands here.
                return false;
            }

            return true;
        }

        /// <summary>
        /// Walks from the highest level down and returns the first one TestLodSupported accepts. It
        /// throws when no level has all four corner tiles.
        /// </summary>
        private int GetMaximumLevelOfDetail(Envelope extent, TileCacheInfo tileCacheInfo)
        {
            int miniumLod = tileCacheInfo.TileInfo.Lods.Min(n => n.Level);
            int maximumLod = tileCacheInfo.TileInfo.Lods.Max(n => n.Level);
            for (int lod = maximumLod; lod >= miniumLod; lod--)
            {
                if (TestLodSupported(extent, tileCacheInfo, lod))
                {
                    return lod;
                }
            }

            throw new TileCacheDownloadException("No tiles are available at any given level of detail.");
        }

        /// <summary>
        /// Builds one list per level from minLod to maxLod. A level number with no entry in Lods is
        /// skipped, and Stop ends the loop early with only the levels finished so far.
        /// </summary>
        private Dictionary<LevelOfDetail, IList<TileIndex>> GetNeededTiles(Envelope extent, TileCacheInfo tileCacheInfo, int minLod,
                                                  int maxLod)
        {
            _totalTiles = 0;
            _downloadedTiles = 0;
            var levelTilesDictionary = new Dictionary<LevelOfDetail, IList<TileIndex>>();
            for (int tmpLod = minLod; tmpLod <= maxLod && !_stop; tmpLod++)
            {
                int tmpLodLocal = tmpLod;
                LevelOfDetail levelOfDetail =
                    tileCacheInfo.TileInfo.Lods.FirstOrDefault(l => l.Level == tmpLodLocal);

                if (levelOfDetail != null)
                {
                    IList<TileIndex> tilesByLevel = GetTilesForLevel(levelOfDetail, tileCacheInfo, extent);
                    levelTilesDictionary.Add(levelOfDetail, tilesByLevel);
                }
            }

            return levelTilesDictionary;
        }

        private IList<TileIndex> GetTilesForLevel(LevelOfDetail levelOfDetail, TileCacheInfo tileCacheInfo, Envelope extent)
        {
            var tiles = new List<TileIndex>();

            // A tile's ground size is its pixel count times the level's resolution; here Rows sets
            // the width and Cols sets the height.
            double dTileWidth = tileCacheInfo.TileInfo.Rows * levelOfDetail.Resolution;
            double dTileHeight = tileCacheInfo.TileInfo.Cols * levelOfDetail.Resolution;

            // Columns count rightward from Origin.X and rows count downward from Origin.Y.
            // Example: origin (0, 10000), 256-pixel tiles at resolution 10 give 2560-unit tiles.
            // For an extent of X 3000–8000 and Y 2000–6000, columnStart is 1 and rowStart is
            // floor(4000/2560) = 1. Tile edges fall at X 2560 and Y 7440, so intX =
            // ceil(5440/2560) = 3 and intY = 3. That covers columns and rows 1 to 3, nine tiles.
            int columnStart = (int)(Math.Floor((extent.XMin - tileCacheInfo.TileInfo.Origin.X) / dTileWidth));
            int rowStart = (int)(Math.Floor((tileCacheInfo.TileInfo.Origin.Y - extent.YMax) / dTileHeight));
            double tileCacheXMin = columnStart * dTileWidth + tileCacheInfo.TileInfo.Origin.X;
            double tileCacheYMax = tileCacheInfo.TileInfo.Origin.Y - rowStart * dTileHeight;
            double xShape = extent.XMax - tileCacheXMin;
            int intX = (int)Math.Ceiling(xShape / dTileWidth);
            double yShape = tileCacheYMax - extent.YMin;
            int intY = (int)Math.Ceiling(yShape / dTileHeight);
            int columnEnd = columnStart + (intX - 1);
            int rowEnd = rowStart + (intY - 1);
            // Runs column by column, then row by row. The Contains check drops repeats, and each
            // new tile raises a CalculatingTiles event carrying the running total in the remaining
            // slot.
            for (int c = columnStart; c <= columnEnd && !_stop; c++)
            {
                for (int r = rowStart; r <= rowEnd && !_stop; r++)
                {
                    var tileIndex = new TileIndex(levelOfDetail.Level, c, r);
                    if (!tiles.Contains(tileIndex))
                    {
                        tiles.Add(tileIndex);
                        _totalTiles++;
                        UpdateProgress(TileCacheDownloadState.CalculatingTiles, _totalTiles, 0, 0);
                    }
                }
            }

            return tiles;
        }

        private void IncrementProgress()
        {
            int remaining;
            float percentageComplete;

            lock (_lock)
            {
                _downloadedTiles++;
                remaining = _totalTiles - _downloadedTiles;
                // Example: with 9 tiles in total, the third finished tile reports 6 remaining and
                // 33.33 percent. Only saved tiles count, so a failed tile or one with no image
                // keeps the percentage below 100.
                percentageComplete = ((float)_downloadedTiles / _totalTiles) * 100;
                UpdateProgress(TileCacheDownloadState.DownloadingTiles, remaining, _downloadedTiles, percentageComplete);
            }
        }

        /// <summary>
        /// Runs on Parallel.ForEach worker threads. A null image is skipped and counts as neither
        /// downloaded nor failed.
        /// </summary>
        private void ProcessTile(string outputDirectory, TileIndex tile)
        {
            try
            {
                Bitmap tileImage = _tileCacheServiceProxy.GetTileImage(tile.LevelOfDetail, tile.Row, tile.Column);
                if (tileImage != null)
                {
                    var filePath = Path.Combine(outputDirectory, GetTileRelativeRowPath(tile));
                    var outputPath = Path.Combine(outputDirectory, GetTileRelativeOutputPath(tile));

                    // Row folders are created on demand, since all tiles of one row share one
                    // folder.
                    if (!_directorySystem.Exists(filePath))
                    {
                        _directorySystem.CreateDirectory(filePath);
                    }

                    // A tile file left by an earlier run is deleted first, so the save writes a
                    // fresh file.
                    if (_fileSystem.Exists(outputPath))
                    {
                        _fileSystem.Delete(outputPath);
                    }
                    
                    // GDI+ takes the path as given: the full path has this system's separators.
                    tileImage.Save(Path.GetFullPath(outputPath));

                    IncrementProgress();
                }
            }
            catch (WebException e)
            {
                ErrorLogger.Error(e.Message, e);
                _failedTiles++;
            }
        }

        /// <summary>
        /// Uses the same tile-range arithmetic as GetTilesForLevel but asks the proxy only about
        /// the four corner tiles; tiles inside the range are not checked. First throws if lod has
        /// no entry in Lods.
        /// </summary>
        private bool TestLodSupported(Envelope extent, TileCacheInfo tileCacheInfo, int lod)
        {
            LevelOfDetail targetLod = tileCacheInfo.TileInfo.Lods.First(n => n.Level == lod);
            double dTileWidth = tileCacheInfo.TileInfo.Rows * targetLod.Resolution;
            double dTileHeight = tileCacheInfo.TileInfo.Cols * targetLod.Resolution;
            int columnStart = (int)(Math.Floor((extent.XMin - tileCacheInfo.TileInfo.Origin.X) / dTileWidth));
            int rowStart = (int)(Math.Floor((tileCacheInfo.TileInfo.Origin.Y - extent.YMax) / dTileHeight));
            double tileCacheXMin = columnStart * dTileWidth + tileCacheInfo.TileInfo.Origin.X;
            double tileCacheYMax = tileCacheInfo.TileInfo.Origin.Y - rowStart * dTileHeight;
            double xShape = extent.XMax - tileCacheXMin;
            int intX = (int)Math.Ceiling(xShape / dTileWidth);
            double yShape = tileCacheYMax - extent.YMin;
            int intY = (int)Math.Ceiling(yShape / dTileHeight);
            int columnEnd = columnStart + (intX - 1);
            int rowEnd = rowStart + (intY - 1);

            TileIndex[] tileIndices =
            {
                new TileIndex(lod, columnStart, rowStart),
                new TileIndex(lod, columnStart, rowEnd),
                new TileIndex(lod, columnEnd, rowStart),
                new TileIndex(lod, columnEnd, rowEnd)
            };

            return tileIndices.All(testTile => _tileCacheServiceProxy.TestTileImage
                                                   (testTile.LevelOfDetail, testTile.Row, testTile.Column));
        }

        /// <summary>
        /// Handlers are called on the calling thread. During downloads that is a worker thread, and
        /// IncrementProgress still holds _lock while they run.
        /// </summary>
        private void UpdateProgress(TileCacheDownloadState state, int remaining, int downloaded, float percentageComplete)
        {
            if (ProgressChanged != null)
            {
                ProgressChanged(this, new TileCacheDownloadProgressEventArgs(state, downloaded, remaining, percentageComplete));
            }
        }
    }
}
