/*
 * Sequential binary reader over a single file. open must succeed before any read, seek or skip,
 * and close releases the file. Scalar reads come straight from BinaryReader in little-endian
 * order, and the Flip variants then swap the bytes when the flag from setFlip is true. That one
 * flag, set at any time, governs every later Flip read. Array readers fill the first num slots by
 * repeated scalar reads.
 */
namespace ESRI.ArcGIS.PE
{
    using System;
    using System.IO;


// Reads binary values from a file, optionally reversing the byte order
// of what it reads.
internal class PeXdrDataInputStream
{
    private FileStream fs = null;
    private BinaryReader rfp = null;
    private bool mustFlip = false;
    
    
    internal PeXdrDataInputStream()
    {
        fs  = null;
        rfp = null;
        mustFlip = false;
    }
    
    internal void setFlip(bool flip)
    {
        mustFlip = flip;
    }
    
    internal int open(string path)
    {
        // Only a missing file is turned into -1; other failures, such as a missing directory or
        // denied access, propagate as exceptions.
        try
        {
            fs  = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read);
            rfp = new BinaryReader(fs);
        }
        catch (FileNotFoundException)
        {
            fs  = null;
            rfp = null;
        }
        
        if (rfp == null) {return -1;}
        
        return 0;
    }
    
    
    internal void close()
    {
        // Closes the underlying stream; later reads, seeks and skips then fail with exceptions.
        fs.Close();
    }
    
    internal void seek(long offset)
    {
        // seek is absolute from the start of the file, while skip below moves relative to the
        // current position and accepts negative offsets.
        fs.Seek(offset, SeekOrigin.Begin);
    }
    
    internal void skip(long offset)
    {
        fs.Seek(offset, SeekOrigin.Current);
    }
    
    internal string readString(int numBytes)
    {
        byte[] b = new byte[numBytes];
        
        if (rfp.Read(b, 0, numBytes) != numBytes) { return null; }
        
        // BitConverter.ToString renders the bytes as hyphen-separated hex pairs, for example bytes
        // 0x01 0x02 give "01-02"; a short read returns null instead.
        return BitConverter.ToString(b);
    }
    
    internal int readByte()
    {
        return rfp.ReadByte();
    }
    
    
    //readByteArray() --
    internal int readByteArray(byte[] buf, int numBytes)
    {
        // A short read returns -1; buf must hold at least numBytes bytes.
        if (rfp.Read(buf, 0, numBytes) != numBytes)
        {
            return -1;
        }
        
        return 0;
    }
    
    
    internal int readInt()
    {
        // Past the end of the file, ReadInt32 throws EndOfStreamException rather than returning a
        // code.
        return rfp.ReadInt32();
    }
    
    
    internal int readIntFlip()
    {
        int a = readInt();
        if (mustFlip)
        {
            a = PeSwap.pe_swap4_int(a);
        }
        return a;
    }
    
    
    //readIntArray() --
    internal int readIntArray(int[] array, int num)
    {
        // Returns 0 whenever it returns; array needs at least num slots, and running out of data
        // throws from the scalar read.
        for (int i=0; i<num; ++i)
        {
            array[i] = readInt();
        }
        
        return 0;
    }
    
    //readIntArrayFlip() --
    internal int readIntArrayFlip(int[] array, int num)
    {
        for (int i=0; i<num; ++i)
        {
            array[i] = readIntFlip();
        }
        
        return 0;
    }
    
    internal float readFloat()
    {
        return rfp.ReadSingle();
    }
    
    internal float readFloatFlip()
    {
        float f = readFloat();
        if (mustFlip)
        {
            f = PeSwap.pe_swap4_flt(f);
        }
        return f;
    }
    
    //readFloatArray() --
    internal int readFloatArray(float[] array, int num)
    {
        for (int i=0; i<num; ++i)
        {
            array[i] = readFloat();
        }
        return 0;
    }
    
    //readFloatArrayFlip() --
    internal int readFloatArrayFlip(float[] array, int num)
    {
        for (int i=0; i<num; ++i)
        {
            array[i] = readFloatFlip();
        }
        return 0;
    }
    
    internal double readDouble()
    {
        return rfp.ReadDouble();
    }
    
    internal double readDoubleFlip()
    {
        double f = readDouble();
        if (mustFlip)
        {
            f = PeSwap.pe_swap8_dbl(f);
        }
        return f;
    }
    
    //readDoubleArray() --
    internal int readDoubleArray(double[] array, int num)
    {
        for (int i=0; i<num; ++i)
        {
            array[i] = readDouble();
        }
        return 0;
    }
    
    //readDoubleArrayFlip() --
    internal int readDoubleArrayFlip(double[] array, int num)
    {
        for (int i=0; i<num; ++i)
        {
            array[i] = readDoubleFlip();
        }
        return 0;
    }
}

}
