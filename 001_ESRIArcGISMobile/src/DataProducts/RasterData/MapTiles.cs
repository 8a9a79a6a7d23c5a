/*
 * Holds one block of tiles at a single level: their indexes, a list for their raw bytes, and the
 * grid rectangle of columns and rows they span.
 */
namespace ESRI.ArcGIS.Mobile.DataProducts.RasterData
{
  using System.Collections.Generic;  

  internal struct MapTiles
  {
    /// <summary>
    /// The this() call zeroes the struct first, which older C# requires before its auto-properties
    /// can be set.
    /// </summary>
    public MapTiles(IList<TileIndex> tileIndexes, int level, int firstColumn, int firstRow, int columnCount, int rowCount) : this()
    {
      this.Indexes = tileIndexes;
      // Starts empty, sized to the index count, so callers add the byte arrays themselves; a null
      // tileIndexes throws here.
      this.Tiles = new List<byte[]>(this.Indexes.Count);
      this.Level = level;
      this.FirstColumn = firstColumn;
      this.FirstRow = firstRow;
      this.ColumnCount = columnCount;
      this.RowCount = rowCount;
    }

    public int Level { get; private set; }

    public IList<TileIndex> Indexes { get; private set; }

    public IList<byte[]> Tiles { get; private set; }

    public int FirstColumn { get; private set; }

    public int FirstRow { get; private set; }

    public int ColumnCount { get; private set; }

    public int RowCount { get; private set; }
  }
}
