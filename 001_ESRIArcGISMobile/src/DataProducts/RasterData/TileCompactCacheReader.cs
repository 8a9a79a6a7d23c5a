using ESRI.ArcGIS.Mobile.Exceptions;
using System;
using System.IO;

namespace ESRI.ArcGIS.Mobile.DataProducts.RasterData
{
  /// <summary>
  /// This class provides the functionality to handle compact caches.
  /// - Reading tiles from the bundlx / bundle files
  /// </summary>
  internal class TileCompactCacheReader
  {
    /// <summary>
    /// Size in bytes of a tile offset record in the bundlx file.
    /// </summary>
    private const int RECORD_SIZE = 5;

    /// <summary>
    /// Returns the bitmap data of the tile as a byte array.
    /// </summary>
    public static byte[] GetTile(int level, int row, int column, int packetSize,
                                 string basePath, TilePackageBinaryReader tilePackage, string tilePackageRootCacheFolder)
    {
      string indexPath = string.Empty;
      string dataPath = string.Empty;

      // calculate the byte offset for the tiles.
      long bundleRow = row / packetSize * packetSize;
      // Rounds down to the first row or column of the bundle that holds the tile. For example,
      // with packetSize 128, row 300 becomes 256, and the path then uses R0100 in four-digit hex.
      long bundleColumn = column / packetSize * packetSize;

      try
      {
        if (tilePackage == null)
        {
          // build the path to the caches in the phone file system
          string rcPath = Path.Combine(Path.Combine(Path.Combine(basePath, "_alllayers"), string.Format("L{0:d2}", level)),
            string.Format("R{0:x4}C{1:x4}", bundleRow, bundleColumn));
          indexPath = string.Format("{0}.bundlx", rcPath);
          dataPath = string.Format("{0}.bundle", rcPath);

          // verify that the specific cell exists. other-wise this is not a valid rowcolumn.
          if (!File.Exists(indexPath) || !File.Exists(dataPath))
            return null;
        }
        else
        {
          // build the path to the caches in the TilePackage file system
          string rcPath = string.Format("{0}_alllayers/L{1:d2}/R{2:x4}C{3:x4}", tilePackageRootCacheFolder, level, bundleRow, bundleColumn);
          indexPath = string.Format("{0}.bundlx", rcPath);
          dataPath = string.Format("{0}.bundle", rcPath);

          // verify that the specific cell exists. other-wise this is not a valid rowcolumn.
          if (!tilePackage.FileExists(indexPath) || !tilePackage.FileExists(dataPath))
            return null;
        }

        // determine the index of the tile in the bundle.
        long bundlxByteOffset = getBundlxOffset(level, row, column, packetSize);
        // A negative index comes from a negative row or column, and no bundle record exists for
        // it.
        if (bundlxByteOffset == -1)
          return null;

        // read the byte offset of the tile from the index file (.bundlx).
        byte[] l5B8 = new byte[8];
        if (tilePackage == null)
        {
          using (FileStream bundlxFS = File.OpenRead(indexPath))
          {
            bundlxFS.Seek(bundlxByteOffset, SeekOrigin.Begin);
            // Only the 5-byte record is read into an 8-byte buffer. The top three bytes stay zero,
            // so ToInt64 yields a 40-bit offset on little-endian platforms.
            bundlxFS.Read(l5B8, 0, RECORD_SIZE);
          }
        }
        else
        {
          byte[] l5B8_Tp = tilePackage.Read(indexPath, bundlxByteOffset, RECORD_SIZE);
          // Copies into the zeroed 8-byte buffer for the same reason as the file branch, so
          // ToInt64 sees only the 5 record bytes.
          Array.Copy(l5B8_Tp, l5B8, RECORD_SIZE);
        }
        long offset = BitConverter.ToInt64(l5B8, 0);

        // read the size and the file content of the tile from the bundle file (.bundle).
        if (tilePackage == null)
        {
          using (FileStream bundleFS = File.OpenRead(dataPath))
          {
            bundleFS.Seek(offset, SeekOrigin.Begin);

            byte[] l4B = new byte[4];
            // Each tile in the bundle starts with a 4-byte length, followed by the image bytes.
            bundleFS.Read(l4B, 0, 4);
            int size = BitConverter.ToInt32(l4B, 0);

            byte[] tileBuffer = new byte[size];
            bundleFS.Read(tileBuffer, 0, size);

            return tileBuffer;
          }
        }
        else
        {
          byte[] l4B = tilePackage.Read(dataPath, offset, 4);
          int size = BitConverter.ToInt32(l4B, 0);
          // Adding 4 skips the length prefix and reads just the tile bytes.
          byte[] tileBuffer = tilePackage.Read(dataPath, offset + 4, size);
          return tileBuffer;
        }
      }
      catch (IOException)
      { }
      catch (TilePackageException)
      { }
      // A null result covers a missing bundle, an invalid index, and any I/O or package failure
      // alike.
      return null;
    }

    /// <summary>
    /// Calculates the byte offset of the tile record in the bundlx file.
    /// </summary>
    private static long getBundlxOffset(int level, long row, long column, int packetSize)
    {
      // calculate the byte offset for the tiles.
      long bundleRow = row / packetSize * packetSize;
      long bundleColumn = column / packetSize * packetSize;
      long relRow = row - bundleRow;
      long relCol = column - bundleColumn;

      // Records are stored column by column within the bundle. For example, packetSize 128, relRow
      // 3 and relCol 2 give index 259.
      long index = packetSize * relCol + relRow;
      if (index < 0)
        return -1;

      // Skips the 16-byte index header. For index 259, the record starts at 16 + 259 * 5 = 1311.
      long offset = 16 + index * RECORD_SIZE;
      return offset;
    }

  }
}
