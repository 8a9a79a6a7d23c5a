/*
 * Reads files out of a ZIP-format tile package without extracting it. The constructor opens the
 * file for shared reading and indexes the central directory once. Each Read then finds the file's
 * data behind its local header and caches that offset in the entry. A stored file is read by
 * seeking straight to the range, and a deflated one is inflated from its start, discarding bytes
 * up to the offset. Reads after construction run under a lock on this object because they all move
 * one shared stream position.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Text;
using ESRI.ArcGIS.Mobile.Exceptions;

namespace ESRI.ArcGIS.Mobile.DataProducts.RasterData
{
  /// <summary>
  /// Reads the files of a tile package (.tpk), which is a ZIP archive: the names come from the
  /// archive's central directory, and a stored (uncompressed) file such as a bundle is read at any
  /// offset without unpacking it. Names are compared with '/' and '\' alike and without regard
  /// to case.
  /// </summary>
  internal class TilePackageBinaryReader
  {
    /// <summary>
    /// Record signatures checked before each parsed header; a mismatch means the file is damaged or
    /// not a package.
    /// </summary>
    private const uint EndOfCentralDirectorySignature = 0x06054b50;
    private const uint CentralDirectorySignature = 0x02014b50;
    private const uint LocalHeaderSignature = 0x04034b50;
    /// <summary>
    /// Compression method codes from the central directory; any other method makes Read throw.
    /// </summary>
    private const ushort Stored = 0;
    private const ushort Deflated = 8;

    private class Entry
    {
      public string Name;
      public ushort Method;
      public long CompressedSize;
      public long Size;
      public long LocalHeaderOffset;
      /// <summary>
      /// -1 until GetDataOffset parses the local header; the result is kept so later reads skip
      /// that step.
      /// </summary>
      public long DataOffset = -1;
    }

    private readonly string _path;
    private FileStream _stream;
    /// <summary>
    /// Keys are normalized names, so "a\b" and "/A/B" find the same entry. A later entry with the
    /// same key replaces the earlier one, while _names keeps both.
    /// </summary>
    private readonly Dictionary<string, Entry> _entries = new Dictionary<string, Entry>(StringComparer.OrdinalIgnoreCase);
    private readonly List<string> _names = new List<string>();

    /// <exception cref="TilePackageException">The file is missing or is not a readable tile package.</exception>
    public TilePackageBinaryReader(string path)
    {
      _path = path;
      try
      {
        // FileShare.Read lets other readers open the package while this one holds it.
        _stream = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read);
        ReadCentralDirectory();
      }
      catch (IOException ex)
      {
        // Closing before rethrowing releases the file, since a failed constructor returns no
        // object for the caller to close.
        Close();
        // IO failures are wrapped here, including the EndOfStreamException that BinaryReader
        // raises on a truncated directory.
        throw new TilePackageException("Failed to read the tile package " + path, ex);
      }
      catch (TilePackageException)
      {
        Close();
        throw;
      }
    }

    /// <summary>
    /// The names of the files in the package, as the archive gives them.
    /// </summary>
    public IEnumerable<string> Filenames
    {
      get { return _names; }
    }

    public bool FileExists(string name)
    {
      // A null name is reported as absent, whereas Read throws for it.
      return name != null && _entries.ContainsKey(Normalize(name));
    }

    /// <summary>
    /// The whole file.
    /// </summary>
    public byte[] Read(string name)
    {
      Entry entry = GetEntry(name);
      // checked makes a file over int.MaxValue bytes throw OverflowException instead of wrapping
      // to a negative count.
      return Read(entry, 0, checked((int)entry.Size));
    }

    /// <summary>
    /// count bytes of the file from offset; fewer when the file ends before.
    /// </summary>
    public byte[] Read(string name, long offset, int count)
    {
      return Read(GetEntry(name), offset, count);
    }

    public void Close()
    {
      if (_stream != null)
      {
        // Nulling the stream makes later reads throw ObjectDisposedException through GetEntry, and
        // a second Close does nothing.
        _stream.Dispose();
        _stream = null;
      }
    }

    private static string Normalize(string name)
    {
      // Only separators and leading slashes change, and case is left to the dictionary comparer;
      // "\dir\x.bin" becomes "dir/x.bin".
      return name.Replace('\\', '/').TrimStart('/');
    }

    private Entry GetEntry(string name)
    {
      if (_stream == null)
      {
        throw new ObjectDisposedException("TilePackageBinaryReader");
      }
      Entry entry;
      if (name == null || !_entries.TryGetValue(Normalize(name), out entry))
      {
        throw new TilePackageException("The tile package " + _path + " has no file " + name);
      }
      return entry;
    }

    private byte[] Read(Entry entry, long offset, int count)
    {
      if (offset < 0 || count < 0)
      {
        throw new ArgumentOutOfRangeException(offset < 0 ? "offset" : "count");
      }
      // Clamps the count to what remains after offset, never below zero. For a 100-byte file,
      // offset 90 and count 50 give a 10-byte buffer, and offset 120 gives an empty one.
      count = (int)Math.Max(0, Math.Min(count, entry.Size - offset));
      byte[] buffer = new byte[count];
      // Locating and reading share the lock because both move the one stream position.
      lock (this)
      {
        long dataOffset = GetDataOffset(entry);
        if (entry.Method == Stored)
        {
          // Stored data is the file's bytes as they are, so the range is read directly at its
          // position.
          _stream.Seek(dataOffset + offset, SeekOrigin.Begin);
          ReadFully(_stream, buffer, count);
        }
        else if (entry.Method == Deflated)
        {
          _stream.Seek(dataOffset, SeekOrigin.Begin);
          // The SubStream ends inflation at the end of this file's compressed bytes, so the
          // inflater cannot read on into the next record.
          using (DeflateStream inflater = new DeflateStream(new SubStream(_stream, entry.CompressedSize), CompressionMode.Decompress, true))
          {
            byte[] skip = new byte[8192];
            long toSkip = offset;
            // Deflate data cannot be entered midway, so reaching offset means inflating and
            // discarding every earlier byte, 8 KB at a time.
            while (toSkip > 0)
            {
              int read = inflater.Read(skip, 0, (int)Math.Min(skip.Length, toSkip));
              if (read <= 0)
              {
                // This also fires for an offset past the end of a deflated file, because the skip
                // is not clamped to the size.
                throw new TilePackageException("The tile package " + _path + " is damaged");
              }
              toSkip -= read;
            }
            ReadFully(inflater, buffer, count);
          }
        }
        else
        {
          throw new TilePackageException("The tile package " + _path + " uses an unsupported compression for " + entry.Name);
        }
      }
      return buffer;
    }

    private void ReadFully(Stream stream, byte[] buffer, int count)
    {
      int total = 0;
      while (total < count)
      {
        // Stream.Read may return fewer bytes than asked, so the loop repeats until count is
        // reached; a zero read before then means the data ends early.
        int read = stream.Read(buffer, total, count - total);
        if (read <= 0)
        {
          throw new TilePackageException("The tile package " + _path + " is damaged");
        }
        total += read;
      }
    }

    private long GetDataOffset(Entry entry)
    {
      if (entry.DataOffset >= 0)
      {
        return entry.DataOffset;
      }
      // The reader is left undisposed because disposing it would close the shared stream.
      BinaryReader reader = new BinaryReader(_stream);
      _stream.Seek(entry.LocalHeaderOffset, SeekOrigin.Begin);
      if (reader.ReadUInt32() != LocalHeaderSignature)
      {
        throw new TilePackageException("The tile package " + _path + " is damaged");
      }
      // The name and extra lengths sit at offsets 26 and 28 of the 30-byte local header. The local
      // extra field can differ in length from the central one, so it is read here.
      _stream.Seek(entry.LocalHeaderOffset + 26, SeekOrigin.Begin);
      int nameLength = reader.ReadUInt16();
      int extraLength = reader.ReadUInt16();
      // For a header at 1000 with a 14-byte name and no extra field, data starts at 1000 + 30 + 14
      // = 1044.
      entry.DataOffset = entry.LocalHeaderOffset + 30 + nameLength + extraLength;
      return entry.DataOffset;
    }

    private void ReadCentralDirectory()
    {
      long length = _stream.Length;
      // 22 bytes is an end record with no comment, the smallest possible archive.
      if (length < 22)
      {
        throw new TilePackageException("The file " + _path + " is not a tile package");
      }

      // The end record is the last 22 bytes plus a comment of up to 64 KB.
      int tailLength = (int)Math.Min(length, 22 + 0xFFFF);
      byte[] tail = new byte[tailLength];
      _stream.Seek(length - tailLength, SeekOrigin.Begin);
      ReadFully(_stream, tail, tailLength);
      int end = -1;
      // Scanning backward from the last place a full end record fits means the occurrence nearest
      // the file's end is taken.
      for (int i = tailLength - 22; i >= 0; i--)
      {
        if (BitConverter.ToUInt32(tail, i) == EndOfCentralDirectorySignature)
        {
          end = i;
          break;
        }
      }
      if (end < 0)
      {
        throw new TilePackageException("The file " + _path + " is not a tile package");
      }
      // Offset 10 of the end record holds the total entry count, and offset 16 holds the central
      // directory's start.
      int entryCount = BitConverter.ToUInt16(tail, end + 10);
      long directoryOffset = BitConverter.ToUInt32(tail, end + 16);
      if (directoryOffset >= length)
      {
        throw new TilePackageException("The tile package " + _path + " is damaged");
      }

      BinaryReader reader = new BinaryReader(_stream);
      _stream.Seek(directoryOffset, SeekOrigin.Begin);
      for (int i = 0; i < entryCount; i++)
      {
        if (reader.ReadUInt32() != CentralDirectorySignature)
        {
          throw new TilePackageException("The tile package " + _path + " is damaged");
        }
        reader.ReadBytes(6);                       // versions, flags
        ushort method = reader.ReadUInt16();
        reader.ReadBytes(8);                       // time, date, crc
        long compressedSize = reader.ReadUInt32();
        long size = reader.ReadUInt32();
        int nameLength = reader.ReadUInt16();
        int extraLength = reader.ReadUInt16();
        int commentLength = reader.ReadUInt16();
        reader.ReadBytes(8);                       // disk, attributes
        long localHeaderOffset = reader.ReadUInt32();
        string name = Encoding.UTF8.GetString(reader.ReadBytes(nameLength));
        reader.ReadBytes(extraLength + commentLength);
        // Folder entries, whose names end in '/', are skipped, so they appear neither in Filenames
        // nor as readable files.
        if (name.EndsWith("/", StringComparison.Ordinal))
        {
          continue;
        }
        _names.Add(name);
        _entries[Normalize(name)] = new Entry
        {
          Name = name,
          Method = method,
          CompressedSize = compressedSize,
          Size = size,
          LocalHeaderOffset = localHeaderOffset,
        };
      }
    }

    /// <summary>
    /// A window of another stream, so that inflating stops at the end of one file.
    /// </summary>
    private sealed class SubStream : Stream
    {
      private readonly Stream _inner;
      /// <summary>
      /// Bytes of the window still unread; Read never asks the inner stream for more.
      /// </summary>
      private long _remaining;

      public SubStream(Stream inner, long length)
      {
        _inner = inner;
        _remaining = length;
      }

      public override bool CanRead { get { return true; } }
      public override bool CanSeek { get { return false; } }
      public override bool CanWrite { get { return false; } }
      public override long Length { get { throw new NotSupportedException(); } }
      public override long Position { get { throw new NotSupportedException(); } set { throw new NotSupportedException(); } }
      public override void Flush() { }
      public override long Seek(long offset, SeekOrigin origin) { throw new NotSupportedException(); }
      public override void SetLength(long value) { throw new NotSupportedException(); }
      public override void Write(byte[] buffer, int offset, int count) { throw new NotSupportedException(); }

      public override int Read(byte[] buffer, int offset, int count)
      {
        if (_remaining <= 0)
        {
          return 0;
        }
        // Reads start wherever the inner stream is, so the caller must seek to the window's start
        // first. With 5000 bytes left, an 8192-byte request asks for only 5000.
        int read = _inner.Read(buffer, offset, (int)Math.Min(count, _remaining));
        _remaining -= read;
        return read;
      }
    }
  }
}
