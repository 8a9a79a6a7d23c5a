/*
 * Reads one raster tile's bytes from a tile file. QueryTile opens the file and loads the tile row
 * and column range from its user header into the four fields. GetOffset then turns the requested
 * row and column into the record number to read. GetOffset uses those fields, so it gives
 * meaningful results only after QueryTile has read a header. Every failure after a successful open
 * closes the reader before returning false.
 */
using System;

namespace ESRI.ArcGIS.Mobile.DataProducts.RasterData
{
    /// <summary>
    ///  Represents calculations to read a tile
    /// </summary>
    class TileReader
    {
        VFileReader reader;

        private long  m_tileEndCol;
        private long  m_tileStartCol;
        private long  m_tileEndRow;
        private long  m_tileStartRow;

        /// <summary>
        /// initialization of members
        /// </summary>
        public TileReader()
        {
            m_tileEndCol = m_tileStartCol = m_tileEndRow = m_tileStartRow = 0;
        }

        /// <summary>
        /// Queries tiles from vfile
        /// </summary>
        public bool QueryTile(string path, long ty, long tx, out byte[] tileData)
        {
            tileData = null;
            // A new reader replaces the previous one on each call.
            reader = new VFileReader(path);
            if (!this.reader.Open(Mode.eReadOnly, false, true))
            {
                return false;
            }

            int userHeaderLen = reader.GetUserHeaderLength();
            byte[] userHeader;
            int l = userHeaderLen;
            reader.ReadUserHeader(out userHeader, ref l);

            m_tileStartRow = m_tileEndRow = m_tileStartCol = m_tileEndCol = 0;

            // The header holds four unsigned 32-bit values at byte offsets 0, 4, 8 and 12: start
            // row, end row, start column, end column. A header shorter than 16 bytes makes
            // BitConverter throw.
            m_tileStartRow = BitConverter.ToUInt32(userHeader, 0);
            m_tileEndRow = BitConverter.ToUInt32(userHeader, 4);
            m_tileStartCol = BitConverter.ToUInt32(userHeader, 8);
            m_tileEndCol = BitConverter.ToUInt32(userHeader, 12);

            long offset = 0;

            if (!GetOffset(ty, tx, ref offset))
            {
                this.reader.Close();
                return false;
            }

            // The record number is narrowed to int here. A length of zero or less counts as no
            // tile.
            int tileLen = this.reader.GetRecordLength((int)offset);
            if (tileLen <= 0)  
            {
                this.reader.Close();
                return false;
            }

            int nzret = 0;
            if (!this.reader.ReadRecord((int)offset, out tileData, tileLen, ref nzret))  
            {
                this.reader.Close();
                return false;
            }

            if (!this.reader.Close())
            {
                  return false;
            }

            return true;
        }

        /// <summary>
        /// sets offset based on tile dimensions
        /// </summary>
        public bool GetOffset(long ty, long tx, ref long offset)
        {
            // Example: columns 10 to 13 give XRange 4, so tx 12 and ty three past the start row
            // give 4*2+3+1 = 12. Record numbers start at 1.
            long XRange = m_tileEndCol - m_tileStartCol + 1;
            offset = (XRange * (tx - m_tileStartCol)) + (ty - m_tileStartRow) + 1;
            // Always reports success. The result is not range-checked.
            return true;
        }
    }
}
