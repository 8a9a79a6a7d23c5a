using System;
using System.IO;

namespace ESRI.ArcGIS.Mobile.DataProducts.RasterData
{
  /// <summary>
  /// Virtual file reader class
  /// </summary>
  class VFileReader
  {
    private string m_path;
    private Mode m_mode;
    private bool m_shareWrite;
    private bool m_neverMemoryMap;
    private FileHeader m_header;
    private int m_recordHeaderLength;

    private long m_maxFileLength;

    private FileStream m_dataFile;
    private VFileNGIndex m_index;

    private RecordHeader m_currentRecHeader;
    private long m_currentFilePos;
    private bool m_anyDeletes;

    private uint m_tileStartRow;
    private uint m_tileEndRow;
    private uint m_tileStartCol;
    private uint m_tileEndCol;

    /// <summary>
    /// VFileReader constructor
    /// </summary>
    /// <param name="path"></param>
    public VFileReader(string path)
    {
      m_mode = Mode.eReadOnly;
      m_shareWrite = true;
      m_neverMemoryMap = false; 
      m_recordHeaderLength = 0;  
      m_maxFileLength = 0;
      m_currentFilePos = 0;      
      m_dataFile = null;

      m_path = path;
    }

    /// <summary>
    /// Open data and index file for reading.
    /// </summary>
    /// <param name="mode"></param>
    /// <param name="shareWrite"></param>
    /// <param name="neverMemoryMap"></param>
    /// <returns></returns>
    public bool Open(Mode mode, bool shareWrite, bool neverMemoryMap)
    {
      if (IsOpen())
      {
        // When the same settings are requested again, the headers are re-read instead of the files
        // being reopened.
        if (m_mode == mode && m_shareWrite == shareWrite && m_neverMemoryMap == neverMemoryMap)
        {
          return RefreshHeader();
        }
        Close();
      }

      m_mode = mode;
      m_shareWrite = shareWrite;
      m_neverMemoryMap = neverMemoryMap;

      // The data file is opened before the index, because ReadHeader needs m_dataFile.
      m_dataFile = new FileStream(m_path, FileMode.Open, FileAccess.Read, FileShare.Read);

      if (!ReadHeader()) 
        return false;

      m_index = new VFileNGIndex(m_path);     
      if (!m_index.Open(m_mode, m_shareWrite, m_neverMemoryMap)) 
        return false;

      // Only .bundle files carry a user header holding the tile range as four UInt32 values: start
      // row, end row, start column, end column.
      if (m_path.EndsWith(".bundle", StringComparison.CurrentCultureIgnoreCase))
      {
        // The user header length is also the buffer size, so ReadUserHeader's length check passes.
        int userHeaderLength = GetUserHeaderLength();
        byte[] userHeader;
        int buflen = userHeaderLength;

        // The return value is ignored; a missing user header leaves userHeader null, and
        // BitConverter then throws.
        ReadUserHeader(out userHeader, ref buflen);

        m_tileStartRow = m_tileEndRow = m_tileStartCol = m_tileEndCol = 0;
        m_tileStartRow = BitConverter.ToUInt32(userHeader, 0);
        m_tileEndRow = BitConverter.ToUInt32(userHeader, 4);
        m_tileStartCol = BitConverter.ToUInt32(userHeader, 8);
        m_tileEndCol = BitConverter.ToUInt32(userHeader, 12);
      }


      return true;
    }

    /// <summary>
    /// Changing the sharing of the files is not supported; always returns true.
    /// </summary>
    /// <param name="shareWrite"></param>
    /// <returns></returns>
    public bool SetSharing(bool shareWrite)
    {
      return true;
    }

    /// <summary>
    /// Read header in the file
    /// </summary>
    /// <returns></returns>
    public bool ReadHeader()
    {
      if (m_dataFile == null) 
        return false; 

      try
      {
        m_dataFile.Seek(0, SeekOrigin.Begin);

        BinaryReader reader = new BinaryReader(m_dataFile);
        // The fields are read in file order, with three Int32 values following the version and
        // three Int64 values after them.
        m_header.Version = reader.ReadUInt32();
        m_header.RecordCount = reader.ReadInt32();
        m_header.MaxRecordSize = reader.ReadInt32();
        m_header.FilePointerLength = reader.ReadInt32();
        m_header.FreespaceSize = reader.ReadInt64();
        m_header.FileSize = reader.ReadInt64();
        m_header.UserHeaderPos = reader.ReadInt64();
  
        m_recordHeaderLength = m_header.GetRecordHeaderLength();
        m_maxFileLength = GetMaxDatafileLength(m_header.FilePointerLength);
        // Free space in the file means that some records have been deleted.
        m_anyDeletes = m_header.FreespaceSize > 0;
      }
      catch (Exception)
      {
        return false; 
      }

      return true; 
    }

    /// <summary>
    /// Close
    /// </summary>
    /// <returns></returns>
    public bool Close()
    {
      if (IsOpen()) 
      {
        // Closing the data file also closes the index, so both files are closed together.
        m_dataFile.Close();
        m_dataFile = null;
        m_currentFilePos = 0;
        if (m_index != null)
          m_index.Close(); 
      }
      return true;
    }

    /// <summary>
    /// Does nothing
    /// </summary>
    public void Flush()
    {
    }

    /// <summary>
    /// Reread the header of the data and index files, to get the data if the files have changed
    /// since this reader was opened.
    /// </summary>
    /// <returns></returns>
    public bool RefreshHeader()
    {
      if (!ReadHeader())
        return false; 
      if (!m_index.RefreshHeader()) 
        return false; 

      return true; 
    }

    /// <summary>
    /// Tell user whether or not the file is opened
    /// </summary>
    /// <returns></returns>
    public bool IsOpen()
    {
      return m_dataFile != null;
    }

    // list interrogation functions

    /// <summary>
    /// Return file pointer length of non-index file.  Not taken from the header; always 0.
    /// </summary>
    /// <returns></returns>
    public int GetFilePointerLength()
    {
      return 0;
    }

    /// <summary>
    /// Return length of user header in bytes
    /// </summary>
    /// <returns></returns>
    public int GetUserHeaderLength()
    {
      // A user header position of zero means the file has no user header.
      if (m_header.UserHeaderPos == 0)  
        return 0;
      // Reading the header leaves the stream at the start of the user header data, which
      // ReadUserHeader then reads from.
      ReadRecordHeader(m_header.UserHeaderPos);
      return m_currentRecHeader.RecordLength;
    }

    /// <summary>
    /// Read user header
    /// </summary>
    /// <param name="userHeader"></param>
    /// <param name="buflen"></param>
    /// <returns></returns>
    public bool ReadUserHeader(out byte[] userHeader, ref int buflen)
    {
      userHeader = null;

      if (!IsOpen()) 
        return false; 

      int userHeaderLength = GetUserHeaderLength();

      // The buffer length must be at least the stored length, and a zero length means there is
      // nothing to read.
      if (userHeaderLength == 0 || buflen < userHeaderLength) 
        return false;

      try
      {
        userHeader = new byte[userHeaderLength];
        // buflen receives the count actually read, which can be less than requested at the end of
        // the file.
        buflen = m_dataFile.Read(userHeader, 0, userHeaderLength);
      }
      catch (Exception)
      {
        return false;
      }

      return true; 
    }

    /// <summary>
    /// Record number of lowest record
    /// This is not necessarily 1, but if records are deleted from the end of the file, this number will be lower.
    /// </summary>
    /// <returns></returns>
    public int GetMinRecordNumber()
    {
      return m_index.GetMinRecordNumber();
    }

    /// <summary>
    /// Record number of highest record
    /// This is not necessarily the count of records, and may be higher if any records are deleted
    /// </summary>
    /// <returns></returns>
    public int GetMaxRecordNumber()
    {
      return m_index.GetMaxRecordNumber();
    }

    /// <summary>
    /// Number of live records in file
    /// This may not be the same as GetMaxRecordNumber if any records are deleted
    /// </summary>
    /// <returns></returns>
    public int GetRecordCount()
    {
      return m_header.RecordCount;
    }

    /// <summary>
    /// Maximum length of any record
    /// </summary>
    /// <returns></returns>
    public int GetMaxRecordLength()
    {
      return m_header.MaxRecordSize;
    }

    /// <summary>
    /// Length of record, given record number
    /// </summary>
    /// <param name="recNum"></param>
    /// <returns></returns>
    public int GetRecordLength(int recNum)
    {
      if (!IsOpen()) 
        return 0;

      if (!m_index.IsValidRecordNumber(recNum)) 
        return 0; 

      // A position of 0 (deleted) or below (unknown) returns 0; any failure in ReadRecordHeader
      // returns 0.
      long filePos = m_index.GetFilePosition(recNum);

      if (filePos <= 0)
        return 0;

      if (!ReadRecordHeader(filePos)) 
        return 0; 
      
      return m_currentRecHeader.RecordLength;
    }

    /// <summary>
    /// Always reports the record as deleted.
    /// </summary>
    /// <param name="recNum"></param>
    /// <returns></returns>
    public bool IsRecordDeleted(int recNum)
    {
      return true;
    }

    /// <summary>
    /// Read a record, given its record number
    /// </summary>
    /// <param name="recNum"></param>
    /// <param name="buffer"></param>
    /// <param name="bufLen"></param>
    /// <returns></returns>
    public bool ReadRecord(int recNum, out byte[] buffer, int bufLen, ref int recLen)
    {
      // A buffer is always assigned, even on failure, so the out parameter is never null.
      buffer = new byte[bufLen];

      if (!IsOpen()) return false;

      try
      {    
        if (!m_index.IsValidRecordNumber(recNum)) 
          return false;

        long filePos = m_index.GetFilePosition(recNum);

        // A position of 0 marks a deleted record; -1 marks an unknown one.
        if (filePos <= 0) 
          return false;

        if (!ReadRecordHeader(filePos)) 
          return false;

        // A length above the header's maximum is treated as a corrupt record.
        if (m_currentRecHeader.RecordLength > m_header.MaxRecordSize) 
          return false;

        if (m_currentRecHeader.IsDeleted()) 
          return false; 

        recLen = m_currentRecHeader.RecordLength;
        if (bufLen < recLen) 
          return false; 

        // The buffer is reallocated at the exact record length, so callers should use recLen
        // rather than bufLen.
        buffer = new byte[recLen];

        m_dataFile.Read(buffer, 0, recLen);
      }
      catch(Exception)
      {
        return false;
      }

      return true;
    }

    /// <summary>
    /// Read the record header from the input stream
    /// </summary>
    /// <param name="filePos"></param>
    /// <returns></returns>
    public bool ReadRecordHeader(long filePos)
    {
      // When this position was the last one read, the cached header is reused and the stream is
      // moved just past it to the record data.
      if (m_currentFilePos == filePos)
      {
        m_dataFile.Seek(filePos + m_recordHeaderLength, SeekOrigin.Begin);
      }
      else
      {
        m_currentRecHeader = new RecordHeader();
        
        if (!ReadRecordHeader(filePos, m_currentRecHeader)) 
        {
          // The cache is cleared on failure, so a bad header is never reused.
          m_currentFilePos = 0;
          return false;
        }
        
        m_currentFilePos = filePos;
      }

      return true;
    }

    /// <summary>
    /// This is called internally by the other member functions.  It is the same as ReadRecordHeader(),
    /// except that it does NOT try to determine if the last read was the same file position.  Instead
    /// it just performs a seek to the file position, and reads the desired record header from the file.
    /// </summary>
    /// <param name="filePos"></param>
    /// <param name="header"></param>
    /// <returns></returns>
    public bool ReadRecordHeader(long filePos, RecordHeader header)
    {
      m_dataFile.Seek(filePos, SeekOrigin.Begin);

      if (!header.Read(m_dataFile, m_recordHeaderLength)) 
        return false; 

      return true;
    }

    /// <summary>
    /// Always reports the file position as valid.
    /// </summary>
    /// <param name="filePos"></param>
    /// <param name="bufLen"></param>
    /// <returns></returns>
    public bool IsValidFilePosition(long filePos, int bufLen)
    {
      return true;
    }

    /// <summary>
    /// Determines the max length of file based on file pointer length.
    /// This will determine the largest possible address for a position in the file, according
    /// to the following table:
    /// 4 ==>              2^32	   
    /// 5 ==>              2^40	   
    /// 6 ==>              2^48	   
    /// 7 ==>              2^56	   
    /// </summary>
    /// <param name="filePointerLength"></param>
    /// <returns></returns>
    private long GetMaxDatafileLength(int filePointerLength)
    {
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


  }
}
