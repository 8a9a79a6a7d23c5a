using System;
using System.IO;

namespace ESRI.ArcGIS.Mobile.DataProducts.RasterData
{
  /// <summary>
  /// Header of the index file
  /// </summary>
  class IndexHeader
  {
    private uint version;
    private int numberOfPages;
    private int maxRecordNumber;
    private uint filePointerSize;

    public IndexHeader()
    {
      version = 3;
      numberOfPages = 0;
      maxRecordNumber = 0;
      filePointerSize = 5;
    }
    public uint Version
    {
      set
      {
        version = value;
      }
      get
      {
        return version;
      }
    }
    public int NumberOfPages
    {
      set
      {
        numberOfPages = value;
      }
      get
      {
        return numberOfPages;
      }
    }
    public int MaxRecordNumber
    {
      set
      {
        maxRecordNumber = value;
      }
      get
      {
        return maxRecordNumber;
      }
    }
    public long GetBitmapOffset()
    {
      long nBytesHeader = 16;  // sizeof(m_version) + sizeof(m_numberOfPages) + sizeof(m_maxRecordNumber) + sizeof(m_filePointerSize)

      // base of bitmap = end of header + pages for index
      return nBytesHeader +		// end of header
           (numberOfPages * 1024L * filePointerSize);	// space allocated for pages
    }
    public uint FilePointerSize
    {
      set
      {
        filePointerSize = value;
      }
      get
      {
        return filePointerSize;
      }
    }
    public int GetMaxRecordNumber()
    {
      return maxRecordNumber;
    }
    public void Reset()
    {
      version = 3;
      numberOfPages = 0;
      maxRecordNumber = 0;
    }    
  }

  /// <summary>
  /// Index record class
  /// Holds the byte position of the record data in the non-index file; zero means it is deleted.
  /// </summary>
  class IndexRec
  {
    private long position;

    public IndexRec(long position)
    {
      SetPosition(position);
    }

    /// <summary>
    /// Read function
    /// </summary>
    /// <param name="pStream"></param>
    /// <param name="recordSize"></param>
    /// <returns></returns>
    public bool Read(FileStream pStream, int recordSize)
    {
      position = 0;

      byte[] buffer = new byte[8];

      BinaryReader reader = new BinaryReader(pStream);
      reader.Read(buffer, 0, recordSize);//read that many bytes into the array
      position = BitConverter.ToInt64(buffer, 0);//the parameter specifies the byte array index to convert

      return true;

    }

    /// <summary>
    /// Write function
    /// </summary>
    /// <param name="pStream"></param>
    /// <param name="recordSize"></param>
    /// <returns></returns>
    public bool Write(MemoryStream pStream, int recordSize)
    {
      return false;
    }

    /// <summary>
    /// Check if the record is deleted.
    /// </summary>
    /// <returns></returns>
    public bool IsDeleted()
    {
      return position == 0;
    }

    /// <summary>
    /// Set the record as deleted.
    /// </summary>
    public void SetDeleted()
    {
      position = 0;
    }

    /// <summary>
    /// Get the position of the record.
    /// </summary>
    /// <returns></returns>
    public long GetPosition()
    {
      return position;
    }

    /// <summary>
    /// Set the position of the record.
    /// </summary>
    /// <param name="pos"></param>
    public void SetPosition(long pos)
    {
      position = pos;
    }
  }
}
