/*
 * Writes tile caches in the ArcGIS Server layouts into a per-test temporary folder and reads them
 * back through TileCacheEngine, TilePackageBinaryReader and TileCompactCacheReader. ConfXml,
 * ConfCdi and WrittenTiles define a single cache that the exploded writer, the bundle writer and
 * the tile package writer all lay out. Each written tile holds text naming its level, row and
 * column, so any tile read back can be checked against its position. Engines are opened through
 * Open, which collects errors in a list through the callback, and are closed in finally blocks.
 * Dispose deletes the folder after each test.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using ESRI.ArcGIS.Mobile.DataProducts.RasterData;
using ESRI.ArcGIS.Mobile.Exceptions;
using ESRI.ArcGIS.Mobile.Geometries;
using Xunit;

namespace ESRI.ArcGIS.Mobile.Tests
{
    /// <summary>
    /// Tile caches the tests write in the ArcGIS Server layout and read back through the tile
    /// cache engine: an exploded cache (one file per tile), a compact cache (bundles of 128 by 128
    /// tiles) and the same bundles inside a tile package; an invalid tile package is refused.
    /// The cache has its origin at (0, 1000), tiles of 256 pixels and two levels: level 0 at 1 map
    /// unit per pixel, level 1 at 0.5, so a level 1 tile covers 128 by 128 map units.
    /// </summary>
    public class TileCacheTests : IDisposable
    {
        /// <summary>
        /// Used both in conf.xml and in the bundle layout and GetTile calls, so the writer and the
        /// reader agree on bundle size.
        /// </summary>
        private const int PacketSize = 128;
        /// <summary>
        /// xUnit builds a fresh instance for each test, so the GUID gives every test its own
        /// folder.
        /// </summary>
        private readonly string _folder;

        public TileCacheTests()
        {
            _folder = Path.Combine(Path.GetTempPath(), "ESRI.ArcGIS.Mobile.Tests", "tiles-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(_folder);
        }

        public void Dispose()
        {
            try
            {
                // An IOException during deletion is swallowed, so cleanup never fails a test.
                Directory.Delete(_folder, true);
            }
            catch (IOException)
            {
            }
        }

        private static byte[] TileBytes(int level, int row, int column)
        {
            // Level 1, row 1, column 2 gives the ASCII text "tile L1 R1 C2".
            return Encoding.ASCII.GetBytes(string.Format(CultureInfo.InvariantCulture, "tile L{0} R{1} C{2}", level, row, column));
        }

        internal static string ConfXml(string storageFormat)
        {
            // Describes a 256-pixel PNG cache at 96 DPI with the origin at (0, 1000); each scale
            // is resolution times 96 divided by 0.0254 metres per inch, so 1 gives 3779.5275590551
            // and 0.5 half of that. Only the storage format varies between callers.
            return "<?xml version=\"1.0\" encoding=\"utf-8\"?>\n" +
                "<CacheInfo xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" xmlns:xs=\"http://www.w3.org/2001/XMLSchema\" " +
                "xmlns:typens=\"http://www.esri.com/schemas/ArcGIS/10.1\" xsi:type=\"typens:CacheInfo\">\n" +
                " <TileCacheInfo xsi:type=\"typens:TileCacheInfo\">\n" +
                "  <SpatialReference xsi:type=\"typens:ProjectedCoordinateSystem\">\n" +
                "   <WKT>PROJCS[\"WGS_1984_UTM_Zone_32N\"]</WKT>\n" +
                "   <XOrigin>-5120900</XOrigin><YOrigin>-9998100</YOrigin>\n" +
                "   <WKID>32632</WKID>\n" +
                "  </SpatialReference>\n" +
                "  <TileOrigin xsi:type=\"typens:PointN\"><X>0</X><Y>1000</Y></TileOrigin>\n" +
                "  <TileCols>256</TileCols>\n" +
                "  <TileRows>256</TileRows>\n" +
                "  <DPI>96</DPI>\n" +
                "  <LODInfos xsi:type=\"typens:ArrayOfLODInfo\">\n" +
                "   <LODInfo xsi:type=\"typens:LODInfo\"><LevelID>0</LevelID><Scale>3779.5275590551</Scale><Resolution>1</Resolution></LODInfo>\n" +
                "   <LODInfo xsi:type=\"typens:LODInfo\"><LevelID>1</LevelID><Scale>1889.7637795276</Scale><Resolution>0.5</Resolution></LODInfo>\n" +
                "  </LODInfos>\n" +
                " </TileCacheInfo>\n" +
                " <TileImageInfo xsi:type=\"typens:TileImageInfo\">\n" +
                "  <CacheTileFormat>PNG</CacheTileFormat>\n" +
                "  <CompressionQuality>0</CompressionQuality>\n" +
                "  <Antialiasing>false</Antialiasing>\n" +
                " </TileImageInfo>\n" +
                " <CacheStorageInfo xsi:type=\"typens:CacheStorageInfo\">\n" +
                "  <StorageFormat>" + storageFormat + "</StorageFormat>\n" +
                "  <PacketSize>" + PacketSize.ToString(CultureInfo.InvariantCulture) + "</PacketSize>\n" +
                " </CacheStorageInfo>\n" +
                "</CacheInfo>\n";
        }

        /// <summary>
        /// The full extent is 512 by 512 map units below the origin, four level 1 tiles across, and
        /// contains every written tile (x 256 to 512, y 616 to 872).
        /// </summary>
        internal const string ConfCdi =
            "<?xml version=\"1.0\" encoding=\"utf-8\"?>\n" +
            "<EnvelopeN xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" xmlns:typens=\"http://www.esri.com/schemas/ArcGIS/10.1\" xsi:type=\"typens:EnvelopeN\">\n" +
            " <XMin>0</XMin><YMin>488</YMin><XMax>512</XMax><YMax>1000</YMax>\n" +
            "</EnvelopeN>\n";

        /// <summary>The tiles written: level 1, rows 1 and 2, columns 2 and 3, less row 2 column 3.</summary>
        private static readonly int[][] WrittenTiles = { new[] { 1, 1, 2 }, new[] { 1, 1, 3 }, new[] { 1, 2, 2 } };

        private string WriteExplodedCache()
        {
            string cache = Path.Combine(_folder, "Exploded");
            Directory.CreateDirectory(cache);
            // Exploded storage puts each tile in its own file, unlike the compact bundles.
            File.WriteAllText(Path.Combine(cache, "conf.xml"), ConfXml("esriMapCacheStorageModeExploded"));
            File.WriteAllText(Path.Combine(cache, "conf.cdi"), ConfCdi);
            foreach (int[] tile in WrittenTiles)
            {
                // Level as two decimal digits and row as eight hex digits, so tile (1, 1, 2) lands
                // in _alllayers/L01/R00000001/C00000002.png.
                string row = Path.Combine(cache, "_alllayers", string.Format(CultureInfo.InvariantCulture, "L{0:d2}", tile[0]),
                    string.Format(CultureInfo.InvariantCulture, "R{0:x8}", tile[1]));
                Directory.CreateDirectory(row);
                File.WriteAllBytes(Path.Combine(row, string.Format(CultureInfo.InvariantCulture, "C{0:x8}.png", tile[2])), TileBytes(tile[0], tile[1], tile[2]));
            }
            return cache;
        }

        /// <summary>
        /// One bundle (.bundlx index of 16 header bytes and a 5-byte offset per tile, column by
        /// column; .bundle of 60 header bytes, then each tile as a 4-byte length and its bytes).
        /// Tiles not written point at an empty record, as the server writes them.
        /// </summary>
        private static void WriteBundle(int level, Func<string, Stream> create)
        {
            using (MemoryStream bundle = new MemoryStream())
            {
                // The 60 header bytes stay zero; the first record starts at offset 60.
                bundle.Write(new byte[60], 0, 60);
                long emptyRecord = bundle.Position;
                // The shared empty record is a zero length at offset 60; every unwritten tile's
                // index entry points here.
                bundle.Write(BitConverter.GetBytes(0), 0, 4);
                // One offset for each of the 128 × 128 tiles in the bundle, all set to the empty
                // record until a tile is written.
                long[] offsets = Enumerable.Repeat(emptyRecord, PacketSize * PacketSize).ToArray();
                foreach (int[] tile in WrittenTiles.Where(t => t[0] == level))
                {
                    byte[] bytes = TileBytes(tile[0], tile[1], tile[2]);
                    // The index runs column by column: row 1, column 2 goes to entry 128 × 2 + 1 =
                    // 257. Level 1's first written tile gets offset 64, just after the empty
                    // record.
                    offsets[PacketSize * tile[2] + tile[1]] = bundle.Position;
                    bundle.Write(BitConverter.GetBytes(bytes.Length), 0, 4);
                    bundle.Write(bytes, 0, bytes.Length);
                }

                // Both tiles rows and columns stay below 128, so the bundle starting at row 0,
                // column 0 holds them all; the '/' is turned into a folder separator or kept as a
                // zip entry separator by the caller's create function.
                string name = string.Format(CultureInfo.InvariantCulture, "L{0:d2}/R0000C0000", level);
                using (Stream index = create(name + ".bundlx"))
                {
                    // 16 header bytes, then 5 bytes per entry, giving 16 + 16384 × 5 = 81936
                    // bytes.
                    index.Write(new byte[16], 0, 16);
                    foreach (long offset in offsets)
                    {
                        // BitConverter writes 8 bytes for a long; on a little-endian machine the
                        // first five are the low bytes, enough for these offsets.
                        index.Write(BitConverter.GetBytes(offset), 0, 5);
                    }
                }
                using (Stream data = create(name + ".bundle"))
                {
                    // The bundle was built in memory while offsets were collected; rewinding
                    // copies it whole into the destination.
                    bundle.Position = 0;
                    bundle.CopyTo(data);
                }
            }
        }

        private string WriteCompactCache()
        {
            string cache = Path.Combine(_folder, "Compact");
            // File.Create does not create folders, so the L01 folder must exist before WriteBundle
            // writes into it.
            Directory.CreateDirectory(Path.Combine(cache, "_alllayers", "L01"));
            File.WriteAllText(Path.Combine(cache, "conf.xml"), ConfXml("esriMapCacheStorageModeCompact"));
            File.WriteAllText(Path.Combine(cache, "conf.cdi"), ConfCdi);
            // Only level 1 has a bundle; level 0 is left without one.
            WriteBundle(1, name => File.Create(Path.Combine(cache, "_alllayers", name.Replace('/', Path.DirectorySeparatorChar))));
            return cache;
        }

        private string WriteTilePackage()
        {
            // The package keeps conf.xml, conf.cdi and _alllayers under v101/Layers/, the prefix
            // the reader tests pass.
            string package = Path.Combine(_folder, "Basemap.tpk");
            using (ZipArchive zip = ZipFile.Open(package, ZipArchiveMode.Create))
            {
                AddEntry(zip, "esriinfo/iteminfo.xml", Encoding.UTF8.GetBytes("<ESRI_ItemInformation><name>Basemap</name></ESRI_ItemInformation>"), CompressionLevel.Optimal);
                AddEntry(zip, "v101/Layers/conf.xml", Encoding.UTF8.GetBytes(ConfXml("esriMapCacheStorageModeCompact")), CompressionLevel.Optimal);
                AddEntry(zip, "v101/Layers/conf.cdi", Encoding.UTF8.GetBytes(ConfCdi), CompressionLevel.Optimal);
                // Bundles are stored uncompressed in tile packages, so tiles are read in place.
                WriteBundle(1, name => new EntryStream(zip, "v101/Layers/_alllayers/" + name));
            }
            return package;
        }

        private static void AddEntry(ZipArchive zip, string name, byte[] bytes, CompressionLevel level)
        {
            using (Stream stream = zip.CreateEntry(name, level).Open())
            {
                stream.Write(bytes, 0, bytes.Length);
            }
        }

        /// <summary>Collects what is written and stores it as an uncompressed entry on close.</summary>
        private sealed class EntryStream : MemoryStream
        {
            private readonly ZipArchive _zip;
            private readonly string _name;

            public EntryStream(ZipArchive zip, string name)
            {
                _zip = zip;
                _name = name;
            }

            protected override void Dispose(bool disposing)
            {
                if (disposing && _zip != null)
                {
                    AddEntry(_zip, _name, ToArray(), CompressionLevel.NoCompression);
                }
                base.Dispose(disposing);
            }
        }

        private static TileCacheEngine Open(string cache, List<TileMapLayerErrorEventArgs> errors)
        {
            // This constructor takes the extent from conf.cdi.
            TileCacheEngine engine = new TileCacheEngine(cache);
            // The callback is set before Open so that errors raised while opening reach the list.
            engine.TileRequestErrorCallBack = errors.Add;
            // Open reports failures through the callback instead of throwing, so the returned
            // engine may have IsOpen false.
            engine.Open();
            return engine;
        }

        private static void AssertCacheInfo(TileCacheEngine engine)
        {
            Assert.True(engine.IsOpen);
            TileCacheInfo info = engine.TileCacheInfo;
            Assert.Equal(256, info.TileInfo.Cols);
            Assert.Equal(256, info.TileInfo.Rows);
            Assert.Equal(96, info.TileInfo.DPI);
            Assert.Equal("PNG", info.TileInfo.Format);
            Assert.Equal(0, info.TileInfo.Origin.X);
            Assert.Equal(1000, info.TileInfo.Origin.Y);
            Assert.Equal(32632, info.SpatialReferenceCode.FactoryCode);
            Assert.Equal(2, info.TileInfo.Lods.Count);
            Assert.Equal(1, info.TileInfo.Lods[1].Level);
            Assert.Equal(0.5, info.TileInfo.Lods[1].Resolution);
            // The scale is compared to six decimal places.
            Assert.Equal(1889.7637795276, info.TileInfo.Lods[1].Scale, 6);
            Assert.Equal(0, info.FullExtent.XMin);
            Assert.Equal(488, info.FullExtent.YMin);
            Assert.Equal(512, info.FullExtent.XMax);
            Assert.Equal(1000, info.FullExtent.YMax);
        }

        /// <summary>
        /// A view of 256 by 256 map units drawn on 512 by 512 pixels is level 1 and takes rows
        /// 1 and 2, columns 2 and 3.
        /// </summary>
        private static MapTiles ViewTiles(TileCacheEngine engine)
        {
            // 256 map units over 512 pixels is 0.5 per pixel, level 1's resolution. Tiles are 128
            // units, so x 256 to 512 gives columns 2 and 3, and y 872 to 616 gives rows (1000 −
            // 872) / 128 = 1 through 2.
            Envelope view = new Envelope(256, 616, 512, 872);
            return engine.GetMapTiles(view, view, 512, 512);
        }

        /// <summary>
        /// missing is what the unwritten tile at row 2, column 3 must read as: null for the
        /// exploded cache, an empty array for a compact one.
        /// </summary>
        private static void AssertViewTiles(MapTiles tiles, byte[] missing)
        {
            Assert.Equal(1, tiles.Level);
            Assert.Equal(2, tiles.FirstColumn);
            Assert.Equal(1, tiles.FirstRow);
            Assert.Equal(2, tiles.ColumnCount);
            Assert.Equal(2, tiles.RowCount);
            Assert.Equal(4, tiles.Indexes.Count);
            Assert.Equal(4, tiles.Tiles.Count);
            for (int i = 0; i < tiles.Indexes.Count; i++)
            {
                TileIndex index = tiles.Indexes[i];
                Assert.Equal(1, index.LevelOfDetail);
                // Rows count down from the origin at y 1000: row 2, column 3 has XMin 384 and YMax
                // 744.
                Assert.Equal(index.Column * 128, index.Extent.XMin, 9);
                Assert.Equal(1000 - index.Row * 128, index.Extent.YMax, 9);
                if (index.Row == 2 && index.Column == 3)
                {
                    // Tiles runs parallel to Indexes, so entry i belongs to the index at i.
                    Assert.Equal(missing, tiles.Tiles[i]);
                }
                else
                {
                    Assert.Equal(TileBytes(1, index.Row, index.Column), tiles.Tiles[i]);
                }
            }
        }

        [Fact]
        public void ExplodedCacheIsReadTileByTile()
        {
            List<TileMapLayerErrorEventArgs> errors = new List<TileMapLayerErrorEventArgs>();
            TileCacheEngine engine = Open(WriteExplodedCache(), errors);
            try
            {
                Assert.Empty(errors);
                AssertCacheInfo(engine);
                // A tile that was never written comes back as null.
                AssertViewTiles(ViewTiles(engine), null);
                // Reading the view, including its absent tile, reports no error.
                Assert.Empty(errors);
            }
            finally
            {
                engine.Close();
            }
            // After Close, IsOpen turns false.
            Assert.False(engine.IsOpen);
        }

        [Fact]
        public void CompactCacheIsReadFromBundles()
        {
            List<TileMapLayerErrorEventArgs> errors = new List<TileMapLayerErrorEventArgs>();
            TileCacheEngine engine = Open(WriteCompactCache(), errors);
            try
            {
                Assert.Empty(errors);
                AssertCacheInfo(engine);
                // An empty bundle record comes back as an empty tile.
                AssertViewTiles(ViewTiles(engine), new byte[0]);

                // Level 0 has no bundle at all: its tiles come back as null.
                Envelope whole = new Envelope(0, 744, 256, 1000);
                // 256 map units on 256 pixels is 1 unit per pixel, level 0, where one tile covers
                // the whole view.
                MapTiles level0 = engine.GetMapTiles(whole, whole, 256, 256);
                Assert.Equal(0, level0.Level);
                Assert.Single(level0.Tiles);
                Assert.Null(level0.Tiles[0]);
                Assert.Empty(errors);
            }
            finally
            {
                engine.Close();
            }
        }

        [Fact]
        public void ExtentGivenReplacesConfCdi()
        {
            string cache = WriteExplodedCache();
            // Without conf.cdi the cache has no full extent of its own.
            File.Delete(Path.Combine(cache, "conf.cdi"));
            List<TileMapLayerErrorEventArgs> errors = new List<TileMapLayerErrorEventArgs>();

            TileCacheEngine withoutExtent = Open(cache, errors);
            Assert.False(withoutExtent.IsOpen);
            TileMapLayerErrorEventArgs error = Assert.Single(errors);
            // The failure arrives through the callback as an InvalidOperationException marked as
            // an open error.
            Assert.IsType<InvalidOperationException>(error.TileRequestException);
            Assert.Equal(ExceptionType.Open, error.ExceptionType);

            errors.Clear();
            // An envelope passed to the constructor stands in for conf.cdi and becomes the full
            // extent, as XMax 100 shows.
            TileCacheEngine engine = new TileCacheEngine(cache, new Envelope(0, 0, 100, 100));
            engine.TileRequestErrorCallBack = errors.Add;
            engine.Open();
            Assert.Empty(errors);
            Assert.True(engine.IsOpen);
            Assert.Equal(100, engine.TileCacheInfo.FullExtent.XMax);
            engine.Close();
        }

        [Fact]
        public void FolderWithoutConfXmlIsReportedNotOpened()
        {
            List<TileMapLayerErrorEventArgs> errors = new List<TileMapLayerErrorEventArgs>();
            // The test folder holds no cache, so opening it must fail on the missing conf.xml.
            TileCacheEngine engine = Open(_folder, errors);
            Assert.False(engine.IsOpen);
            TileMapLayerErrorEventArgs error = Assert.Single(errors);
            Assert.Contains("conf.xml", error.TileRequestException.Message);
        }

        [Fact]
        public void TilePackageBundlesAreReadInPlace()
        {
            string package = WriteTilePackage();
            TilePackageBinaryReader reader = new TilePackageBinaryReader(package);
            try
            {
                // Entry names in the package use '/' and are matched as written.
                Assert.Contains("v101/Layers/conf.xml", reader.Filenames);
                Assert.True(reader.FileExists("v101/Layers/conf.cdi"));
                Assert.False(reader.FileExists("v101/Layers/missing.xml"));
                Assert.Contains("<StorageFormat>esriMapCacheStorageModeCompact</StorageFormat>", Encoding.UTF8.GetString(reader.Read("v101/Layers/conf.xml")));
                // Reading an entry that is not present throws TilePackageException.
                Assert.Throws<TilePackageException>(() => reader.Read("v101/Layers/missing.xml"));

                // Tiles are located through the bundle index inside the package, under the
                // v101/Layers/ prefix.
                Assert.Equal(TileBytes(1, 1, 2), TileCompactCacheReader.GetTile(1, 1, 2, PacketSize, null, reader, "v101/Layers/"));
                Assert.Equal(TileBytes(1, 2, 2), TileCompactCacheReader.GetTile(1, 2, 2, PacketSize, null, reader, "v101/Layers/"));
                // Row 2, column 3 points at the empty record, so its tile is an empty array.
                Assert.Empty(TileCompactCacheReader.GetTile(1, 2, 3, PacketSize, null, reader, "v101/Layers/"));
                // Level 0 has no bundle in the package, so its tile is null.
                Assert.Null(TileCompactCacheReader.GetTile(0, 0, 0, PacketSize, null, reader, "v101/Layers/"));
            }
            finally
            {
                reader.Close();
            }
        }

        [Fact]
        public void InvalidTilePackageIsRefused()
        {
            string notAZip = Path.Combine(_folder, "broken.tpk");
            File.WriteAllBytes(notAZip, Encoding.ASCII.GetBytes("this is not a tile package, only some text"));
            // Plain text is not a zip archive and is refused when the reader is created.
            Assert.Throws<TilePackageException>(() => new TilePackageBinaryReader(notAZip));

            // A package cut short loses its central directory.
            string package = WriteTilePackage();
            byte[] bytes = File.ReadAllBytes(package);
            string truncated = Path.Combine(_folder, "truncated.tpk");
            // Only the first half of the bytes is kept; a zip's central directory sits at its end,
            // so the archive can no longer be listed.
            File.WriteAllBytes(truncated, bytes.Take(bytes.Length / 2).ToArray());
            Assert.Throws<TilePackageException>(() => new TilePackageBinaryReader(truncated));

            // A path with no file behind it is refused with the same exception.
            Assert.Throws<TilePackageException>(() => new TilePackageBinaryReader(Path.Combine(_folder, "missing.tpk")));

            // The map layer takes cache folders only; tile packages are extracted first.
            Assert.Throws<InvalidOperationException>(() => new TileCacheMapLayer(package));
        }
    }
}
