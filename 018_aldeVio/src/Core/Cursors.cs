/*
 * Pull-style sequences of geometries, strings and byte buffers, each read by calling Next until it
 * returns null, with an ID that reports the position of the item last returned. The list-backed
 * cursors copy their input up front and start before the first item. The wrapping cursors pull one
 * item from an inner cursor per call, transform it and forward the inner cursor's ID, so a chain
 * of them reads lazily from its source. ByteBuffer wraps a byte array with bounds-checked reads
 * for the shape and WKB readers, and MapGeometry pairs a geometry with a spatial reference.
 */
using System;
using System.Collections.Generic;

namespace aldeVio
{
    /// <summary>
    /// A sequence of geometries read one at a time; Next returns null at the end.
    /// </summary>
    public abstract class GeometryCursor
    {
        public abstract Geometry Next();

        public abstract int GetGeometryID();
    }

    public class SimpleGeometryCursor : GeometryCursor
    {
        /// <summary>
        /// A new list built from the constructor argument, so adding to or removing from the
        /// caller's collection later does not change the sequence; the geometries themselves are
        /// the same objects.
        /// </summary>
        IList<Geometry> m_geoms;
        /// <summary>
        /// Index of the item last returned; -1 until the first Next, so GetGeometryID reports -1
        /// before reading starts.
        /// </summary>
        int m_index = -1;

        public SimpleGeometryCursor(Geometry geom)
        {
            m_geoms = new List<Geometry> { geom };
        }

        public SimpleGeometryCursor(IEnumerable<Geometry> geoms)
        {
            m_geoms = new List<Geometry>(geoms);
        }

        public override Geometry Next()
        {
            // At the end the index is not advanced, so GetGeometryID keeps reporting the last real
            // item: with two geometries, the third and later calls return null and the ID stays 1.
            if (m_index + 1 >= m_geoms.Count)
                return null;
            m_index++;
            return m_geoms[m_index];
        }

        public override int GetGeometryID()
        {
            return m_index;
        }
    }

    /// <summary>
    /// Hands the input geometries on unchanged, turning a segment into a one-segment polyline and
    /// an envelope into a polygon, so the cursors behind it see multipaths only.
    /// </summary>
    internal class ConverterGeometryCursor : GeometryCursor
    {
        GeometryCursor m_input;

        public ConverterGeometryCursor(GeometryCursor input)
        {
            m_input = input;
        }

        public override Geometry Next()
        {
            Geometry g = m_input.Next();
            if (g == null)
                return null;
            // The new polygon or polyline takes the input's vertex description, so it declares the
            // same attributes, but AddEnvelope and AddSegment supply only x and y and any Z or M
            // takes its default. An empty envelope yields an empty polygon because AddEnvelope
            // adds nothing for it.
            if (g.GetGeometryType() == Geometry.GeometryType.enumEnvelope)
            {
                Polygon poly = new Polygon(g.GetDescription());
                poly.AddEnvelope((Envelope)g, false);
                return poly;
            }
            if (Geometry.IsSegment(g.GetGeometryType()))
            {
                Polyline line = new Polyline(g.GetDescription());
                // Starting a fresh path gives a polyline of exactly the segment's two end points.
                line.AddSegment((Segment)g, true);
                return line;
            }
            return g;
        }

        public override int GetGeometryID()
        {
            return m_input.GetGeometryID();
        }
    }

    /// <summary>
    /// Applies one function to each geometry of the input.
    /// </summary>
    internal class FunctionGeometryCursor : GeometryCursor
    {
        GeometryCursor m_input;
        Func<Geometry, Geometry> m_function;

        public FunctionGeometryCursor(GeometryCursor input, Func<Geometry, Geometry> function)
        {
            m_input = input;
            m_function = function;
        }

        public override Geometry Next()
        {
            Geometry g = m_input.Next();
            // The end marker is passed on without calling the function.
            return g == null ? null : m_function(g);
        }

        public override int GetGeometryID()
        {
            return m_input.GetGeometryID();
        }
    }

    public abstract class StringCursor
    {
        public abstract string Next();

        public abstract int GetStringID();
    }

    public class SimpleStringCursor : StringCursor
    {
        IList<string> m_strings;
        int m_index = -1;

        public SimpleStringCursor(string s)
        {
            m_strings = new List<string> { s };
        }

        public SimpleStringCursor(IEnumerable<string> strings)
        {
            m_strings = new List<string>(strings);
        }

        public override string Next()
        {
            if (m_index + 1 >= m_strings.Count)
                return null;
            // Pre-increment advances before reading, so the first call returns item 0 and the ID
            // then reads 0.
            return m_strings[++m_index];
        }

        public override int GetStringID()
        {
            return m_index;
        }
    }

    /// <summary>
    /// A little-endian byte buffer, used for ESRI shape and WKB data.
    /// </summary>
    public class ByteBuffer : IDisposable
    {
        /// <summary>
        /// Reachable internally so the WKB reader can hand the array to its parser without the copy
        /// that ToArray makes.
        /// </summary>
        internal byte[] m_bytes;

        /// <summary>
        /// The array is kept as given, so writes through this buffer change the caller's array.
        /// </summary>
        public ByteBuffer(byte[] bytes)
        {
            m_bytes = bytes;
        }

        public ByteBuffer(int size)
        {
            m_bytes = new byte[size];
        }

        public int Size()
        {
            return m_bytes.Length;
        }

        public byte ReadByte(int index)
        {
            return m_bytes[index];
        }

        public byte[] ToArray()
        {
            return (byte[])m_bytes.Clone();
        }

        internal int ReadInt32(int offset)
        {
            Check(offset, 4);
            return BitConverter.ToInt32(m_bytes, offset);
        }

        internal double ReadDouble(int offset)
        {
            Check(offset, 8);
            return BitConverter.ToDouble(m_bytes, offset);
        }

        internal void WriteInt32(int offset, int value)
        {
            // No Check runs here; an offset out of range ends in the exception Array.Copy throws
            // rather than a GeometryException.
            Array.Copy(BitConverter.GetBytes(value), 0, m_bytes, offset, 4);
        }

        internal void WriteDouble(int offset, double value)
        {
            Array.Copy(BitConverter.GetBytes(value), 0, m_bytes, offset, 8);
        }

        void Check(int offset, int size)
        {
            // Example: a 20-byte buffer accepts ReadDouble at offsets 0 to 12; offset 13 would
            // need bytes 13 to 20 and fails.
            if (offset < 0 || offset + size > m_bytes.Length)
            {
                // With the assert flag set, a debug build stops here before the exception is
                // thrown.
                if (GeometryException.m_assertOnException)
                    System.Diagnostics.Debug.Assert(false);
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            }
        }

        /// <summary>
        /// Holds only a managed array, so there is nothing to release.
        /// </summary>
        public void Dispose()
        {
        }
    }

    public abstract class ByteBufferCursor
    {
        public abstract ByteBuffer Next();

        public abstract int GetByteBufferID();
    }

    public class SimpleByteBufferCursor : ByteBufferCursor
    {
        IList<ByteBuffer> m_buffers;
        int m_index = -1;

        public SimpleByteBufferCursor(ByteBuffer buffer)
        {
            // Built from one buffer, so the cursor yields it once and then null.
            m_buffers = new List<ByteBuffer> { buffer };
        }

        public override ByteBuffer Next()
        {
            if (m_index + 1 >= m_buffers.Count)
                return null;
            return m_buffers[++m_index];
        }

        public override int GetByteBufferID()
        {
            return m_index;
        }
    }

    /// <summary>
    /// A geometry together with its spatial reference.
    /// </summary>
    public class MapGeometry
    {
        Geometry m_geometry;
        SpatialReference m_spatialReference;

        public MapGeometry(Geometry geometry, SpatialReference spatialReference)
        {
            m_geometry = geometry;
            m_spatialReference = spatialReference;
        }

        public Geometry GetGeometry()
        {
            return m_geometry;
        }

        public SpatialReference GetSpatialReference()
        {
            return m_spatialReference;
        }
    }
}
