/*
 * Reads an on-disk map tile cache for the tile engine. Open parses conf.xml into a TileCacheInfo
 * (tile size, DPI, spatial reference, origin, levels of detail, format and storage mode), takes
 * the full extent from the constructor or else from conf.cdi, and hands the result to the base
 * engine through Initialize and base.Open. After that, GetMapTiles asks the base class which tile
 * indexes cover a view and fills in the bytes for each one. The bytes come either from loose image
 * files under the _alllayers folder or, for compact storage, through TileCompactCacheReader. Tiles
 * are kept in step with Indexes: a tile that is missing or fails to load is added as null so
 * positions still match. Open must run before tiles are requested, because the storage mode,
 * packet size and cache folder are only set there.
 */
using System;
using System.IO;
using System.Xml;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.DataProducts.RasterData
{
    internal class TileCacheEngine : TileEngine
    {
        #region Private fields

        private const string ConfigFileName = "conf.xml";
        private const string CdiFileName = "conf.cdi";

        /// <summary>
        /// Extent given to the constructor; when it is null or empty, Open falls back to the extent
        /// stored in conf.cdi.
        /// </summary>
        private Envelope _fullExtent;
        private TileCacheInfo _cacheInfo;
        private DirectoryInfo _cacheDirectory;
        /// <summary>
        /// Extension of loose tile files, including the dot. It is learned from the first tile file
        /// found and then reused for every later tile.
        /// </summary>
        private string _fileExt;
        /// <summary>
        /// Set true only when conf.xml declares compact storage; it then routes GetMapTiles to the
        /// compact reader.
        /// </summary>
        private bool _isCompact;
        /// <summary>
        /// Read from the PacketSize element of conf.xml and passed unchanged to the compact reader
        /// for every tile.
        /// </summary>
        private int _packetSize;
        private bool _isTilePackage;
        private TilePackageBinaryReader _tilePackageReader;
        private string _tilePackageRootCacheFolder;
        #endregion Private fields

        #region Constructor
        /// <summary>
        /// Initializes a new instance of the <see cref="TileCacheEngine"/> class.
        /// </summary>
        /// <param name="cachestoragePath">The cachestoragepath.</param>
        /// <param name="fullextent"></param>
        public TileCacheEngine(string cachestoragePath, Envelope fullextent) : base(cachestoragePath)
        {
            _fullExtent = fullextent;
            // The extension test ignores case, so a path ending in ".TPK" is refused too; a path
            // with no extension yields an empty string and passes.
            _isTilePackage = Path.GetExtension(cachestoragePath).ToLower() == ".tpk";
            if (_isTilePackage)
            {
                throw new InvalidOperationException("Tilepackage not supported");
            }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="TileCacheEngine"/> class.
        /// </summary>
        /// <param name="cachestoragePath">The cachestoragepath.</param>
        public TileCacheEngine(string cachestoragePath)
            : base(cachestoragePath)
        {
            // Same check as the other constructor; this overload leaves _fullExtent null, so Open
            // always reads the extent from conf.cdi.
            _isTilePackage = Path.GetExtension(cachestoragePath).ToLower() == ".tpk";
            if (_isTilePackage)
            {
                throw new InvalidOperationException("Tilepackage not supported");
            }
        }
        #endregion Constructor

        #region Public methods and properties

        /// <summary>
        /// Gets the initial extent.
        /// </summary>
        /// <value>The initial extent.</value>
        public override Envelope InitialExtent
        {
            get { return FullExtent; }
        }

        /// <summary>
        /// Opens this instance.
        /// </summary>
        /// <exception cref="System.InvalidOperationException">
        /// Service already open
        /// </exception>
        public override void Open()
        {
            // A second Open throws here, outside the try block, so this error is not routed
            // through RaiseException.
            if (IsOpen)
            {
                throw new InvalidOperationException("Service already open");
            }

            // Any failure while reading conf.xml or conf.cdi, including malformed numbers in them,
            // is caught below and handed to RaiseException with ExceptionType.Open, and base.Open
            // is then not reached.
            try
            {
                // get info required for tile engine
                CreateServiceInfo();

                if ((_fullExtent == null) || (_fullExtent.IsEmpty))
                {
                    CreateExtentInfo();
                }

                // CreateServiceInfo copies _fullExtent into the cache info and CreateExtentInfo
                // may replace it; if no extent was passed in and conf.cdi was absent, this check
                // fails.
                if ((_cacheInfo.FullExtent == null) || (_cacheInfo.FullExtent.IsEmpty))
                {
                    throw new InvalidOperationException("FullExtent required for this service");
                }
                // Loose tiles live under CacheStoragePath/_alllayers; the folder path is only
                // recorded here, not checked for existence.
                _cacheDirectory = new DirectoryInfo(Path.Combine(CacheStoragePath, "_alllayers"));
                Initialize(_cacheInfo);
                base.Open();
            }
            catch (Exception ex)
            {
                RaiseException(ExceptionType.Open, ex);
            }
        }

        /// <summary>
        /// Closes this instance.
        /// </summary>
        public override void Close()
        {
            if(_tilePackageReader != null)
                _tilePackageReader.Close();
            base.Close();
        }

        /// <summary>
        /// Gets the map tiles.
        /// </summary>
        /// <param name="extent">The map extent.</param>
        /// <param name="rotatedExtent">The extent of the rotated map.</param>
        /// <param name="clientWidth">The width of the surface in pixels.</param>
        /// <param name="clientHeight">The height of the surface in pixels.</param>
        /// <returns></returns>
        internal override MapTiles GetMapTiles(Envelope extent, Envelope rotatedExtent, double clientWidth, double clientHeight)
        {
            // Compact or loose storage was fixed when conf.xml was parsed during Open.
            return _isCompact ? GetCompactMapTiles(extent, rotatedExtent, clientWidth, clientHeight) : GetNonCompactMapTiles(extent, rotatedExtent, clientWidth, clientHeight);
        }

        /// <summary>
        /// Gets the non compact map tiles.
        /// </summary>
        /// <param name="extent">The map extent.</param>
        /// <param name="rotatedExtent">The extent of the rotated map.</param>
        /// <param name="clientWidth">The width of the surface in pixels.</param>
        /// <param name="clientHeight">The height of the surface in pixels.</param>
        /// <returns></returns>
        private MapTiles GetNonCompactMapTiles(Envelope extent, Envelope rotatedExtent, double clientWidth, double clientHeight)
        {
            // The base call supplies the covering tile indexes; the loop below appends exactly one
            // entry to Tiles per index, in the same order.
            MapTiles mapTiles = base.GetMapTiles(extent, rotatedExtent, clientWidth, clientHeight);
            Byte[] fileBytes;
            string folderLOD;
            string folderRow;
            string filenameCol;
            string filename;
            foreach (TileIndex index in mapTiles.Indexes)
            {
                try
                {
                    // Level is written as two decimal digits, row and column as eight lowercase
                    // hex digits; level 3, row 26, column 255 gives folders L03 and R0000001a and
                    // file name C000000ff, plus the tile extension.
                    folderLOD = "L" + index.LevelOfDetail.ToString("d2");
                    folderRow = Path.Combine(_cacheDirectory.FullName, Path.Combine(folderLOD,string.Format("R{0:x8}", index.Row)));
                    filenameCol = string.Format("C{0:x8}", index.Column);
                    filename = GetFilePathWithExtension(folderRow, filenameCol);
                    // A missing file yields a null entry without any exception report, unlike a
                    // read failure below.
                    if(!File.Exists(filename))
                    {
                        mapTiles.Tiles.Add(null);
                        continue;
                    }
                    using (BinaryReader br = new BinaryReader(new FileStream(filename, FileMode.Open, FileAccess.Read)))
                    {
                        // The whole file is read into one buffer sized to the stream length.
                        fileBytes = new Byte[br.BaseStream.Length];
                        br.Read(fileBytes, 0, (int)br.BaseStream.Length);
                        mapTiles.Tiles.Add(fileBytes);
                    }
                }
                catch (Exception ex)
                {
                    // Adding null before reporting keeps Tiles aligned with Indexes whatever
                    // RaiseException does.
                    mapTiles.Tiles.Add(null);
                    RaiseException(index, ex);
                }
            }

            return mapTiles;

        }

        /// <summary>
        /// Gets the file path with extension.
        /// </summary>
        /// <param name="directoryName">Name of the directory.</param>
        /// <param name="fileName">Name of the file.</param>
        /// <returns></returns>
        private string GetFilePathWithExtension(string directoryName, string fileName)
        {
            // Once an extension is known, every tile is assumed to share it and the folder is no
            // longer listed.
            if (!string.IsNullOrEmpty(_fileExt))
            {
                return Path.Combine(directoryName, fileName + _fileExt);
            }

            // Directory.GetFiles throws if the row folder does not exist; the caller's catch turns
            // that into a null tile plus an exception report.
            string[] files = Directory.GetFiles(directoryName, fileName + ".*");
            if (files.Length > 0)
            {
                // files[0] is already a full path because directoryName is absolute, so
                // Path.Combine returns it unchanged.
                _fileExt = Path.GetExtension(files[0]);
                return Path.Combine(directoryName, files[0]);
            }

            // With no match the bare name is returned and _fileExt stays unset, so File.Exists
            // fails for this tile and the next call lists the folder again.
            return Path.Combine(directoryName, fileName);
        }

        /// <summary>
        /// Gets the compact map tiles.
        /// </summary>
        /// <param name="extent">The map extent.</param>
        /// <param name="rotatedExtent">The extent of the rotated map.</param>
        /// <param name="clientWidth">The width of the surface in pixels.</param>
        /// <param name="clientHeight">The height of the surface in pixels.</param>
        /// <returns></returns>
        private MapTiles GetCompactMapTiles(Envelope extent, Envelope rotatedExtent, double clientWidth, double clientHeight)
        {
            // As in the loose case, one entry per index is appended, null when the reader throws.
            MapTiles mapTiles = base.GetMapTiles(extent, rotatedExtent, clientWidth, clientHeight);

            // tile bytes read from the bundle file
            byte[] parr;

            // Go through each tile index and find the right area in the bundle file
            foreach (TileIndex index in mapTiles.Indexes)
            {
                try
                {
                    // Finding the tile inside the bundle is left to TileCompactCacheReader, given
                    // the packet size from conf.xml and the cache root path.
                    parr = TileCompactCacheReader.GetTile(index.LevelOfDetail, index.Row, index.Column, _packetSize,
                                                          this.CacheStoragePath,_tilePackageReader,_tilePackageRootCacheFolder);
                    mapTiles.Tiles.Add(parr);
                }
                catch (Exception ex)
                {
                    mapTiles.Tiles.Add(null);
                    RaiseException(index, ex);
                }
            }
            return mapTiles;
        }

        /// <summary>
        /// Create the information about the cache
        /// </summary>
        private void CreateServiceInfo()
        {
            Stream xmlconfigStream = null;
            if (!_isTilePackage)
            {
                // For a plain folder cache, conf.xml must sit directly in CacheStoragePath;
                // without it Open fails.
                string filePath = Path.Combine(CacheStoragePath, ConfigFileName);
                if (!File.Exists(filePath))
                {
                    throw new InvalidOperationException("Cannot find conf.xml file");
                }
                xmlconfigStream = new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read);
            }
            else
            {
                _tilePackageReader = new TilePackageBinaryReader(CacheStoragePath);
                string conffilepath = null;
                foreach(var fname in _tilePackageReader.Filenames)
                {
                    if(fname.Contains(ConfigFileName))
                    {
                        conffilepath = fname;
                        break;
                    }
                }
                if(conffilepath == null)
                {
                    throw new InvalidOperationException("Failed to read the specified tile package. " + CacheStoragePath);
                }

                var fileBytes = _tilePackageReader.Read(conffilepath);
                _tilePackageRootCacheFolder = conffilepath.Substring(0, conffilepath.Length - ConfigFileName.Length);
                xmlconfigStream = new MemoryStream(fileBytes);

            }
            using(var reader = new XmlTextReader(xmlconfigStream))
            {
                // The resolver is cleared so no external resources are fetched while parsing, and
                // whitespace nodes are dropped so the loop only sees markup.
                reader.XmlResolver = null;
                reader.WhitespaceHandling = WhitespaceHandling.None;
                _cacheInfo = new TileCacheInfo();
                // Defaults set before parsing: the cache is treated as a single fused map cache,
                // and the full extent starts as the constructor's value, possibly null.
                _cacheInfo.SingleFusedMapCache = true;
                _cacheInfo.FullExtent = _fullExtent;
                _cacheInfo.TileInfo = new TileInfo();
                _cacheInfo.SpatialReferenceCode = new SpatialReferenceCode();
                reader.Read();
                // The loop walks the nodes in document order. Recognised elements are consumed
                // whole by ReadElementContentAs*, which leaves the reader on the next node, while
                // any other node, container elements included, is stepped into with Read, so
                // nested children are still reached.
                while (!reader.EOF)
                {
                    // Self-closing elements carry no content to read, and end tags or text need no
                    // handling, so both are stepped over.
                    if (reader.IsEmptyElement || !reader.IsStartElement())
                    {
                        reader.Read();
                        continue;
                    }

                    switch (reader.Name)
                    {
                        case "TileCols":
                            _cacheInfo.TileInfo.Cols = reader.ReadElementContentAsInt();
                            break;
                        case "TileRows":
                            _cacheInfo.TileInfo.Rows = reader.ReadElementContentAsInt();
                            break;
                        case "DPI":
                            _cacheInfo.TileInfo.DPI = reader.ReadElementContentAsInt();
                            break;
                        case "WKT":
                            _cacheInfo.SpatialReferenceCode.CoordinateSystemString = reader.ReadElementContentAsString();
                            break;
                        case "WKID":
                            _cacheInfo.SpatialReferenceCode.FactoryCode = reader.ReadElementContentAsInt();
                            break;
                        // Any element named X or Y, at whatever depth, writes the tile origin, so
                        // the last one in the file wins.
                        case "X":
                            _cacheInfo.TileInfo.Origin.X = reader.ReadElementContentAsDouble();
                            break;
                        case "Y":
                            _cacheInfo.TileInfo.Origin.Y = reader.ReadElementContentAsDouble();
                            break;
                        case "LevelID":
                            // Each call consumes one element and moves to the next, so this relies
                            // on LevelID being followed directly by the Scale element and then
                            // the Resolution element, as conf.xml lists them.
                            int level = reader.ReadElementContentAsInt();
                            double scale = reader.ReadElementContentAsDouble();
                            double resolution = reader.ReadElementContentAsDouble();
                            _cacheInfo.TileInfo.Lods.Add(new LevelOfDetail(level, scale, resolution));
                            break;
                        case "CacheTileFormat":
                            _cacheInfo.TileInfo.Format = reader.ReadElementContentAsString();
                            break;
                        case "CompressionQuality":
                            _cacheInfo.TileInfo.CompressionQuality = reader.ReadElementContentAsInt();
                            break;
                        // Any other storage value leaves _isCompact false, which selects the
                        // loose-file layout.
                        case "StorageFormat":
                            var storageformat = reader.ReadElementContentAsString();
                            if (storageformat == "esriMapCacheStorageModeCompact")
                            {
                                _isCompact = true;
                            }
                            break;
                        case "PacketSize":
                            _packetSize = reader.ReadElementContentAsInt();
                            break;
                        default:
                            reader.Read();
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Create the information about the cache extent
        /// </summary>
        private void CreateExtentInfo()
        {
            Stream cdiconfigStream = null;
            if (!_isTilePackage)
            {
                string filepath = Path.Combine(CacheStoragePath, CdiFileName);
                if (!File.Exists(filepath))
                {
                    // A missing conf.cdi is not an error here; the extent check in Open then
                    // decides whether an extent is available.
                    return;
                }
                cdiconfigStream = new FileStream(filepath, FileMode.Open, FileAccess.Read, FileShare.Read);
            }
            else
            {
                string conffilepath = _tilePackageRootCacheFolder + CdiFileName;
                if (!_tilePackageReader.FileExists(conffilepath))
                {
                    throw new InvalidOperationException("Failed to read the specified tile package. " + CacheStoragePath);
                }

                var fileBytes = _tilePackageReader.Read(conffilepath);
                cdiconfigStream = new MemoryStream(fileBytes);

            }
            using (var reader = new XmlTextReader(cdiconfigStream))
            {
                reader.XmlResolver = null;
                reader.WhitespaceHandling = WhitespaceHandling.None;
                reader.Read();
                // The extent set during conf.xml processing is replaced by a fresh envelope filled
                // from the XMin, YMin, XMax and YMax elements; corners absent from the file keep
                // the Envelope's initial values.
                _cacheInfo.FullExtent = new Envelope();
                while (!reader.EOF)
                {
                    if (reader.IsEmptyElement || !reader.IsStartElement())
                    {
                        reader.Read();
                        continue;
                    }

                    switch (reader.Name)
                    {
                        case "XMin":
                            _cacheInfo.FullExtent.XMin = reader.ReadElementContentAsDouble();
                            break;
                        case "YMin":
                            _cacheInfo.FullExtent.YMin = reader.ReadElementContentAsDouble();
                            break;
                        case "XMax":
                            _cacheInfo.FullExtent.XMax = reader.ReadElementContentAsDouble();
                            break;
                        case "YMax":
                            _cacheInfo.FullExtent.YMax = reader.ReadElementContentAsDouble();
                            break;
                        default:
                            reader.Read();
                            break;
                    }
                }
            }
        }
        #endregion Public methods and properties
    }

}
