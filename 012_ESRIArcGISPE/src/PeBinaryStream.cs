using System;
using System.IO;

namespace ESRI.ArcGIS.PE {

	/// <summary>
	/// Wrapper class for binary file input
	/// </summary>
	internal class PeBinaryStream {
		/// <summary>
		/// The flip flag applies only to the *Flip read methods. The plain read methods never swap
		/// bytes.
		/// </summary>
		private FileStream fs;
		private BinaryReader ds;
		private bool mustFlip;

		internal PeBinaryStream(FileStream fstr) {
			fs = fstr;
			ds = new BinaryReader(fs);
			// Reads are not swapped until setFlip(true) is called.
			mustFlip = false;
		}

		internal void setFlip(bool flip) {
			mustFlip = flip;
		}

		internal bool getFlip() {
			return mustFlip;
		}

		/// <summary>
		/// Close the stream and destroy resources
		/// </summary>
		internal void close() {
			if (fs != null) {
				fs.Close();
				// Clearing fs makes a second close() do nothing. Any read after close throws
				// NullReferenceException because ds is null.
				fs = null;
				ds = null;
			}
		}

		/// <summary>
		/// Skip a number of bytes
		/// </summary>
		/// <param name="offset">the number of bytes to skip over in the stream</param>
		internal void skip(long offset) {
			// The offset is relative to the current position, so a negative value moves backwards.
			fs.Seek(offset, SeekOrigin.Current);
		}

		/// <summary>
		/// Read a fixed length (non null terminated) string of chars from the stream.
		/// The bytes are converted to chars, then to a string.
		/// </summary>
		/// <param name="numBytes">total number of bytes to read from the stream</param>
		/// <returns></returns>
		internal string readString(int numBytes) {
			byte[] buf = new byte[numBytes];
			char[] buf2=new char[numBytes];
			// A short read returns null, but the bytes it read stay consumed.
			if(ds.Read(buf, 0, numBytes) != numBytes) return null;
			// Each byte becomes the char with the same code, 0 to 255, with no decoding. For
			// example, 0x41 becomes 'A'.
			for(int i=0; i<numBytes; i++) buf2[i] = (char)buf[i];
			return new string(buf2);
		}

		/// <summary>
		/// Read a single byte from the stream.
		/// </summary>
		/// <returns>the byte read</returns>
		internal int readByte() {
			// BinaryReader.ReadByte throws EndOfStreamException at end of stream instead of
			// returning -1.
			return ds.ReadByte();
		}

		/// <summary>
		/// Read a fixed length byte array.
		/// Return 0 on success, non-zero on failure.
		/// Caller must allocate the buf[].
		/// </summary>
		/// <param name="buf">buffer that holds the data read</param>
		/// <param name="numBytes">number of bytes to read</param>
		/// <returns></returns>
		internal int readByteArray(Byte[] buf, int numBytes) {
			// buf must hold at least numBytes. A short read returns -1.
			if(ds.Read(buf, 0, numBytes) != numBytes) return -1;
			return 0;
		}

		/// <summary>
		/// Read an integer from the stream WITHOUT byte order considerations.
		/// </summary>
		/// <returns></returns>
		internal int readInt() {
			// BinaryReader always reads little-endian, whatever the flip flag says.
			int data= ds.ReadInt32();
			return data;
		}

		/// <summary>
		/// Read an integer from the stream WITH byte order considerations.
		/// </summary>
		/// <returns></returns>
		internal int readIntFlip() {
			int data = ds.ReadInt32();
			// The swap happens only when the file's byte order was flagged as opposite via
			// setFlip(true).
			if(mustFlip) {
				data = PeSwap.pe_swap4_int(data);
			}
			return data;
		}

		/// <summary>
		/// Read a float from the stream WITHOUT byte order considerations.
		/// </summary>
		/// <returns></returns>
		internal float readFloat() {
			float data = ds.ReadSingle();
			return data;
		}

		/// <summary>
		/// Read a float from the stream WITH byte order considerations.
		/// </summary>
		/// <returns></returns>
		internal float readFloatFlip() {
			float data = ds.ReadSingle();
			if(mustFlip) {
				data = PeSwap.pe_swap4_flt(data);
			}
			return data;
		}

		/// <summary>
		/// Read a double from the stream WITHOUT byte order considerations.
		/// </summary>
		/// <returns></returns>
		internal double readDouble() {
			double data = ds.ReadDouble();
			return data;
		}
		/// <summary>
		/// Read a double from the stream WITH byte order considerations.
		/// </summary>
		/// <returns></returns>
		internal double readDoubleFlip() {
			double data = ds.ReadDouble();
			if(mustFlip) {
				data = PeSwap.pe_swap8_dbl(data);
			}
			return data;
		}

	}

}
