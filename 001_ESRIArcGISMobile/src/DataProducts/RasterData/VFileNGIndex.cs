using System;
using System.Collections.Generic;
using System.IO;

namespace ESRI.ArcGIS.Mobile.DataProducts.RasterData
{
  /// <summary>
  /// VFileNGIndex class.
  /// </summary>
  class VFileNGIndex
  {
    private string m_path;
    private int m_pageSize;
    public Mode m_mode;

    private int m_currentRecNum;

    private int m_recordSize;
    private int m_currentVirtualPage;
    private int m_currentPhysicalPage;


    private IndexHeader m_indexHeader;
    private FileStream m_indexFile;

    private BitSet m_pBitSet;
    private IndexRec m_currentIdx;
    private long m_maxDatafileLength;

    /// <summary>
    /// VFileNGIndex constructor
    /// </summary>
    /// <param name="path"></param>
    public VFileNGIndex(string path)
    {
      // The index file sits beside the data file, with the last character of the data path
      // replaced by 'x'.
      m_path = S_IndexPath(path);
      m_indexFile = null;
      m_mode = Mode.eReadOnly;
      // -1 marks that no page has been resolved yet, so the first lookup always computes the
      // physical page.
      m_currentPhysicalPage = -1;
      m_currentVirtualPage = -1;
    }

    /// <summary>
    /// Creating an index file is not supported; always returns true.
    /// </summary>
    /// <param name="mode"></param>
    /// <param name="shareWrite"></param>
    /// <param name="recycleRecordNumbers"></param>
    /// <returns></returns>
    public bool Create(Mode mode, bool shareWrite, bool recycleRecordNumbers)
    {
      return true;
    }
    /// <summary>
    /// Open the index file
    /// </summary>
    /// <param name="mode"></param>
    /// <param name="shareWrite"></param>
    /// <param name="neverMemoryMap"></param>
    /// <returns></returns>
    public bool Open(Mode mode, bool shareWrite, bool neverMemoryMap)
    {
      // Reopening discards the cached page and record state from the previous file.
      if (IsOpen())
      {
        Close();
      }
      try
      {
        m_mode = mode;
        // The index is always opened read-only regardless of the requested mode.
        m_indexFile = new FileStream(m_path, FileMode.Open, FileAccess.Read, FileShare.Read); 

        // The header supplies the record size and page bitmap that every later lookup depends on.
        if (!ReadHeader()) 
          return false; 
      }
      catch (Exception)
      {
        return false; 
      }

      return true; 
    }

    /// <summary>
    /// Tell user whether or not the file is opened
    /// </summary>
    /// <returns></returns>
    public bool IsOpen()
    {
      return m_indexFile != null;
    }

    /// <summary>
    /// Close the file
    /// </summary>
    public void Close()
    {
      if (!IsOpen())
        return ;

      m_indexFile.Close();
      m_indexFile = null;

      m_currentRecNum = 0;
      m_currentVirtualPage = -1;
      m_currentPhysicalPage = -1;
    }

    /// <summary>
    /// Read the header again, to get the data if the file has changed since this reader was opened.
    /// </summary>
    /// <returns></returns>
    public bool RefreshHeader()
    {
      return ReadHeader();
    }

    /// <summary>
    /// Get the position in the data file where given rec num exists. 
    /// </summary>
    /// <param name="recNum"></param>
    /// <returns></returns>
    public long GetFilePosition(int recNum)
    {
      // An out-of-range record yields -1, while a failed index read yields 0, the same value as a
      // deleted record.
      if (!IsValidRecordNumber(recNum))
        return -1;

      if (!ReadIndex(recNum)) 
        return 0; 

      return m_currentIdx.GetPosition();
    }

    /// <summary>
    /// Modifying the file position of a record is not supported; always returns true.
    /// </summary>
    /// <param name="recNum"></param>
    /// <param name="filePos"></param>
    /// <returns></returns>
    public bool SetFilePosition(int recNum, long filePos)
    {
      return true;
    }

    /// <summary>
    /// Tell whether or not the specified record is deleted
    /// </summary>
    /// <param name="recNum"></param>
    /// <returns></returns>
    public bool IsRecordDeleted(int recNum)
    {
      // Records that cannot be located are reported as deleted, so callers skip them.
      if (!IsValidRecordNumber(recNum)) 
        return true; 
      
      if (!ReadIndex(recNum)) 
        return true; 

      return m_currentIdx.IsDeleted();
    }

    /// <summary>
    /// Tell whether the record number is valid
    /// </summary>
    /// <param name="recNum"></param>
    /// <returns></returns>
    public bool IsValidRecordNumber(int recNum)
    {
      // Only the upper bound is checked; zero or negative record numbers pass here and reach the
      // page calculation.
      return recNum <= m_indexHeader.GetMaxRecordNumber();
    }

    /// <summary>
    /// Does the record exist in the file?
    /// </summary>
    /// <param name="recNum"></param>
    /// <returns></returns>
    public bool IsLiveRecord(int recNum)
    {
      if (!IsOpen())
        return false;

      if (!IsValidRecordNumber(recNum))
        return false;

      if (!ReadIndex(recNum))
        return false; 

      // A stored position of zero marks a deleted record, so only positive positions are live.
      return m_currentIdx.GetPosition() > 0;
    }

    /// <summary>
    /// Return lowest index record number
    /// </summary>
    /// <returns></returns>
    public int GetMinRecordNumber()
    {
      // The first allocated page is found from the bitmap; -1 means no page is allocated and the
      // index holds no records.
      int page = m_pBitSet.GetNextSet(-1);
      if (page == -1) 
        return -1; 
      
      // so there is at least one record in that page, or indexData is corrupt
      int recNum = (page * 1024) + 1;

      // this page will contain at least 1 record or indexData is corrupt

      while (IsRecordDeleted(recNum))
      {
        recNum++;
        if (recNum > m_indexHeader.GetMaxRecordNumber()) 
          return -1; 
      }

      return recNum;
    }

    /// <summary>
    /// Return highest index record number
    /// </summary>
    /// <returns></returns>
    public int GetMaxRecordNumber()
    {
      return m_indexHeader.GetMaxRecordNumber();
    }

    /// <summary>
    /// Return file position in record index file where index of a record is located
    /// </summary>
    /// <param name="recNum"></param>
    /// <returns></returns>
    public long GetIndexPosition(int recNum)
    {
      // Each virtual page holds 1024 records, so record 1025 falls in page 1 at slot 0.
      int virtualPage = (recNum - 1) / 1024;
      // The physical page is recomputed only when the virtual page changes, which keeps sequential
      // reads cheap.
      if (virtualPage != m_currentVirtualPage)
      {
        // if requested page is past the scope of current bitmap (that
        //   includes both beyond the last page number as well as a gap
        //   in pages), or if the requested page is not allocated, fail
        if ((virtualPage > m_pBitSet.GetSize()) || !m_pBitSet.IsSet(virtualPage))
          return -1;

        // The previous page is kept for the sequential-access shortcut below.
        int prevVirtualPage = m_currentVirtualPage;
        m_currentVirtualPage = virtualPage;

        // optimizations based on most frequent uses
        if ((uint)m_pBitSet.GetSize() == m_pBitSet.Count())
        {
          // virtual pages and physical pages are same
          // virtual pages are allocated in increasing order with no gaps
          m_currentPhysicalPage = m_currentVirtualPage;
        }
        else if (prevVirtualPage > -1 && m_pBitSet.GetNextSet(prevVirtualPage) == virtualPage)
        {
          // next sequential, just increment physical page
          m_currentPhysicalPage++;
        }
        else
        {
          // random access, lookup from scratch
          m_currentPhysicalPage = m_pBitSet.Count(m_currentVirtualPage) - 1;
        }
      }

      // This skips the 16-byte index header. For example, with 5-byte records, record 1030 on
      // physical page 0 is at 16 + 0 + 5 * 5 = 41.
      int nBytesHeader = 16;
      long index = nBytesHeader +
                   (m_currentPhysicalPage * m_pageSize) +
                   (((recNum - 1) % 1024) * m_recordSize);

      return index;
    }

    /// <summary>
    /// Read the index for the record number from the file
    /// </summary>
    /// <param name="recNum"></param>
    /// <returns></returns>
    private bool ReadIndex(int recNum)
    {
      if (!IsOpen())
        return false; 

      if (!IsValidRecordNumber(recNum))
        return false; 

      try
      {
        // -1 means the page is unallocated or beyond the bitmap.
        long indexOffset = GetIndexPosition(recNum);
        if (indexOffset == -1)
          return false; 

        m_indexFile.Seek(indexOffset, SeekOrigin.Begin);

        if (m_currentIdx == null)
          m_currentIdx = new IndexRec(0);

        if (!m_currentIdx.Read(m_indexFile, m_recordSize))
          return false;
        // Index of current record kept around for possible subsequent modifications
        m_currentRecNum = recNum;
      }
      catch (Exception)
      {
        return false;
      }

      return true;
    }

    /// <summary>
    /// Read the file header
    /// </summary>
    /// <returns></returns>
    private bool ReadHeader()
    {
      if (!IsOpen()) 
        return false; 

      try
      {
        // The index header is four 4-byte fields, 16 bytes in all.
        m_indexFile.Seek(0, SeekOrigin.Begin);
        BitmapHeader bitmapHeader;

        BinaryReader reader = new BinaryReader(m_indexFile);
        if (m_indexHeader == null)
        {
          m_indexHeader = new IndexHeader();
        }
        m_indexHeader.Version = reader.ReadUInt32();
        m_indexHeader.NumberOfPages = reader.ReadInt32();
        m_indexHeader.MaxRecordNumber = reader.ReadInt32();
        m_indexHeader.FilePointerSize = reader.ReadUInt32();

        // The bitmap follows all the index pages, so its position depends on NumberOfPages and
        // FilePointerSize.
        long offset = m_indexHeader.GetBitmapOffset();
        m_indexFile.Seek(offset, SeekOrigin.Begin);

        bitmapHeader.size = reader.ReadInt32();
        bitmapHeader.nBits = reader.ReadInt32();
        bitmapHeader.nBitsSet = reader.ReadInt32();
        bitmapHeader.posLastBit = reader.ReadInt32();
        byte[] pBitmapBuf = null;

        if (bitmapHeader.size > 0)
        {
          // The size field counts 32-bit words, so each word takes 4 bytes.
          int bufsize = Convert.ToInt32(bitmapHeader.size * 4);
          pBitmapBuf = new byte[bufsize];
          // A short read means a truncated bitmap, and the header is rejected.
          if (m_indexFile.Read(pBitmapBuf, 0, bufsize) != bufsize)
            return false; 
        }
        if (m_pBitSet != null)
        {
          m_pBitSet = null;
        }
        m_pBitSet = new BitSet(pBitmapBuf, bitmapHeader.size, bitmapHeader.nBits, bitmapHeader.nBitsSet, bitmapHeader.posLastBit);
        // Each index entry is as wide as a file pointer, from 4 to 7 bytes.
        m_recordSize = (int)m_indexHeader.FilePointerSize;
        m_pageSize = m_recordSize * 1024;  // page must always contain 1024 records

        m_maxDatafileLength = GetMaxDatafileLength(m_recordSize);
      }
      catch (Exception)
      {
        return false; 
      }

      return true; 
    }

    /// <summary>
    /// This determines the max length of data file based on file pointer length.
    /// </summary>
    /// <param name="filePointerLength">File Length of non-index file</param>
    /// <returns>Max Length of data file</returns>      
    private long GetMaxDatafileLength(int filePointerLength)
    {
      // A pointer n bytes wide can address 2^(8n) bytes; any other width yields 0.
      int length = filePointerLength;
      switch (length)
      {
        case 4:
          return (long)Math.Pow(2, 32);
        case 5:
          return (long)Math.Pow(2, 40);
        case 6:
          return (long)Math.Pow(2, 48);
        case 7:
          return (long)Math.Pow(2, 56);
        default: return 0;
      }
    }

    public string S_IndexPath(string dataPath)
    {
      string path = dataPath;

      int dataPathLength = path.Length;
      int lastCharPos = dataPathLength - 1;
      // The last character of the path is replaced by 'x', so "a.bundle" becomes "a.bundlx".
      path = path.Remove(lastCharPos, 1);

      path = path.Insert(lastCharPos, "x");
      return path;
    }



  }
}
