using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.DataProducts.RasterData
{
  /// <summary>
  /// A structure that Contains the Level/Row/Column for a tile.
  /// </summary>
  public class TileIndex
  {
    /// <summary>
    /// A tile without its extent, as a downloader lists the tiles to fetch.
    /// </summary>
    public TileIndex(int level, int column, int row)
      : this(level, column, row, null)
    {
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="TileIndex"/> class.
    /// </summary>
    /// <param name="level">The level of detail.</param>
    /// <param name="column">The tile column</param>
    /// <param name="row">The tile row</param>
    /// <param name="extent">The tile extent</param>
    public TileIndex(int level, int column, int row, Envelope extent)
    {
      // Values are stored without range checks. Only LevelOfDetail can be changed afterwards, and
      // only from inside the assembly.
      LevelOfDetail = level;
      Column = column;
      Row = row;
      Extent = extent;
    }

    /// <summary>
    /// Gets the level of detail.
    /// </summary>
    public int LevelOfDetail { get; internal set; }

    /// <summary>
    /// Gets the Tile row index.
    /// </summary>
    public int Row { get; private set; }

    /// <summary>
    /// Gets the Tile column index.
    /// </summary>
    public int Column { get; private set; }

    /// <summary>
    /// Gets the <see cref="Envelope"/> of the tile.
    /// </summary>
    public Envelope Extent { get; private set; }

    /// <summary>
    /// Two indexes are the same tile when level, column and row agree, so queued requests and
    /// tile lists find a tile again.
    /// </summary>
    public override bool Equals(object obj)
    {
      TileIndex other = obj as TileIndex;
      return other != null && other.LevelOfDetail == LevelOfDetail && other.Column == Column && other.Row == Row;
    }

    public override int GetHashCode()
    {
      return (LevelOfDetail * 397 ^ Column) * 397 ^ Row;
    }

    /// <summary>
    /// Outputs the <see cref="TileIndex"/> as a readable string.
    /// </summary>
    public override string ToString()
    {
      // Level 3, column 10, row 7 gives "LOD3:C10:R7". The extent is left out, so only these three
      // values set the text.
      return string.Format("LOD{0}:C{1}:R{2}", LevelOfDetail, Column, Row);
    }
  }
}
