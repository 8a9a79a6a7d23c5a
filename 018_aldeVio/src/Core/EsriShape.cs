/*
 * Converts shape-record byte buffers to geometries and back, and streams those conversions and
 * WKT/WKB import through cursors. Read decodes the type word, checks it against the requested type
 * and rebuilds a point, multipoint, polyline or polygon with Z and M when the record holds them;
 * Write first turns envelopes and segments into multipaths, then lays out header, coordinates and
 * attribute blocks in the order Read expects. Each cursor pulls one item from its inner cursor per
 * Next, converts it and forwards the inner ID. WKT and WKB input is parsed by NetTopologySuite and
 * mapped by Convert, which enforces the requested type.
 */
using System;
using System.Collections.Generic;
using NetTopologySuite.IO;

namespace aldeVio
{
    /// <summary>
    /// ESRI shape buffers: a little-endian shape type followed by the shape's content, as in a
    /// shapefile record. Point 1, polyline 3, polygon 5, multipoint 8; +10 adds Z (and M), +20
    /// adds M.
    /// </summary>
    internal static class EsriShape
    {
        internal const int Null = 0, PointType = 1, PolylineType = 3, PolygonType = 5, MultiPointType = 8;

        /// <summary>
        /// Every format error in this class goes through here, so all of them surface as
        /// invalid_argument.
        /// </summary>
        static void Fail()
        {
            if (GeometryException.m_assertOnException)
                System.Diagnostics.Debug.Assert(false);
            throw new GeometryException(GeometryException.Reason.invalid_argument);
        }

        public static Geometry Read(ByteBuffer buffer, Geometry.GeometryType type)
        {
            // A buffer under 4 bytes already fails in ReadInt32's bounds check. Example: 13 gives
            // base 3 (polyline) with hasZ and hasM, 28 gives base 8 (multipoint) with M only, 5 a
            // plain polygon. A tens digit of 3 (30 or 31) passes the range check below but sets
            // neither flag.
            int shapeType = buffer.ReadInt32(0);
            int baseType = shapeType % 10;
            bool hasZ = shapeType / 10 == 1, hasM = shapeType / 10 == 2 || hasZ;
            if (shapeType < 0 || shapeType > 31 || (baseType != Null && baseType != PointType && baseType != PolylineType && baseType != PolygonType && baseType != MultiPointType))
                Fail();
            // A null shape takes the requested type here, so it never fails the type check that
            // follows.
            Geometry.GeometryType shapeGeomType = baseType == PointType ? Geometry.GeometryType.enumPoint
                : baseType == MultiPointType ? Geometry.GeometryType.enumMultiPoint
                : baseType == PolylineType ? Geometry.GeometryType.enumPolyline
                : baseType == PolygonType ? Geometry.GeometryType.enumPolygon : type;
            // enumUnknown accepts any record; any other requested type must match, so a polygon
            // record read as enumPolyline fails.
            if (type != Geometry.GeometryType.enumUnknown && shapeGeomType != type)
                Fail();
            switch (baseType)
            {
                case Null:
                    // With no requested type a null shape reads as null; otherwise it becomes an
                    // empty geometry of that type, and CreateEmpty fails for a type it cannot
                    // build, such as enumLine.
                    return type == Geometry.GeometryType.enumUnknown ? null : CreateEmpty(type);
                case PointType:
                    {
                        // Point layout: type at 0, x at 4, y at 12, Z at 20 when the tens digit is
                        // 1, then M. M is read only if 8 more bytes remain, so a 28-byte Z record
                        // loads without M.
                        Point p = new Point(buffer.ReadDouble(4), buffer.ReadDouble(12));
                        int offset = 20;
                        if (shapeType / 10 == 1)
                        {
                            p.SetZ(buffer.ReadDouble(offset));
                            offset += 8;
                        }
                        if (hasM && buffer.Size() >= offset + 8)
                            p.SetM(buffer.ReadDouble(offset));
                        // A NaN x marks an empty point; SetEmpty also clears any Z or M just read.
                        if (double.IsNaN(p.GetX()))
                            p.SetEmpty();
                        return p;
                    }
                case MultiPointType:
                    {
                        // Multipoint layout: type (4 bytes), bounding box (32), count at 36, x/y
                        // pairs from 40. The stored box is not read; envelopes are later
                        // recomputed from the vertices.
                        int count = buffer.ReadInt32(36);
                        if (count < 0)
                            Fail();
                        MultiPoint mp = new MultiPoint();
                        // The Z block begins with a 16-byte min/max range that is skipped. With
                        // count 2, x/y fill bytes 40 to 71, the range 72 to 87, and Z values sit
                        // at 88 and 96.
                        int zOffset = 40 + 16 * count + 16;
                        for (int i = 0; i < count; i++)
                        {
                            Point p = new Point(buffer.ReadDouble(40 + 16 * i), buffer.ReadDouble(48 + 16 * i));
                            if (hasZ)
                                p.SetZ(buffer.ReadDouble(zOffset + 8 * i));
                            mp.Add(p);
                        }
                        // The M block follows the Z block when there is one, else the x/y block.
                        // With count 2 and Z, its range starts at 104 and values sit at 120 and
                        // 128; without Z the values sit at 88 and 96.
                        ReadMs(buffer, mp, hasZ ? zOffset + 8 * count : 40 + 16 * count, count, hasM);
                        return mp;
                    }
                default:
                    {
                        // Polyline and polygon layout: part count at 36, point count at 40, part
                        // start indices from 44, then x/y pairs.
                        int parts = buffer.ReadInt32(36), count = buffer.ReadInt32(40);
                        // Zero parts with zero points passes and yields an empty multipath; more
                        // parts than points is rejected.
                        if (parts < 0 || count < 0 || parts > count)
                            Fail();
                        int[] starts = new int[parts + 1];
                        for (int i = 0; i < parts; i++)
                        {
                            starts[i] = buffer.ReadInt32(44 + 4 * i);
                            // Starts must lie within 0..count and never decrease; two equal starts
                            // make an empty part, for which the loop below adds no vertex.
                            if (starts[i] < 0 || starts[i] > count || (i > 0 && starts[i] < starts[i - 1]))
                                Fail();
                        }
                        // The sentinel lets part p end at starts[p + 1], so the last part runs to
                        // the point count.
                        starts[parts] = count;
                        // Example: 2 parts and 7 points put the starts at 44 and 48, x/y pairs
                        // from 52 to 163, the Z range at 164 and Z values from 180.
                        int xyOffset = 44 + 4 * parts;
                        int zOffset = xyOffset + 16 * count + 16;
                        bool polygon = baseType == PolygonType;
                        MultiPath mpath = polygon ? (MultiPath)new Polygon() : new Polyline();
                        for (int part = 0; part < parts; part++)
                        {
                            int end = starts[part + 1];
                            // A polygon ring stored with its first point repeated at the end loses
                            // that copy, since Polygon closes rings by itself: a 5-point square
                            // ring keeps 4 vertices. Only x and y are compared.
                            if (polygon && end - starts[part] > 1 && buffer.ReadDouble(xyOffset + 16 * starts[part]) == buffer.ReadDouble(xyOffset + 16 * (end - 1)) && buffer.ReadDouble(xyOffset + 16 * starts[part] + 8) == buffer.ReadDouble(xyOffset + 16 * (end - 1) + 8))
                                end--;
                            for (int i = starts[part]; i < end; i++)
                            {
                                Point p = new Point(buffer.ReadDouble(xyOffset + 16 * i), buffer.ReadDouble(xyOffset + 16 * i + 8));
                                if (hasZ)
                                    p.SetZ(buffer.ReadDouble(zOffset + 8 * i));
                                // The first vertex of each part opens a path; passing a Point with
                                // Z declares Z on the multipath before the vertex is stored.
                                if (i == starts[part]) mpath.StartPath(p); else mpath.LineTo(p);
                            }
                        }
                        // M is loaded only if the buffer holds the 16-byte range plus one value
                        // per record point; otherwise the multipath stays without M.
                        if (hasM && buffer.Size() >= (hasZ ? zOffset + 8 * count : xyOffset + 16 * count) + 16 + 8 * count)
                        {
                            int mOffset = (hasZ ? zOffset + 8 * count : xyOffset + 16 * count) + 16;
                            mpath.AddAttribute(VertexDescription.Semantics.M);
                            // AddAttribute has created the M stream at the current vertex count,
                            // filled with NaN, so writing by index stays in range.
                            AttributeStreamOfDbl ms = (AttributeStreamOfDbl)mpath.m_impl.GetAttributeStreamRef(VertexDescription.Semantics.M);
                            // v counts stored vertices while i walks the record, so the M of a
                            // dropped closing point is skipped: a 5-point ring kept as 4 vertices
                            // reads the M values of its first 4 record points.
                            int v = 0;
                            for (int part = 0; part < parts; part++)
                                for (int i = starts[part]; i < starts[part] + mpath.GetPathSize(part); i++)
                                    ms.Write(v++, buffer.ReadDouble(mOffset + 8 * i));
                        }
                        return mpath;
                    }
            }
        }

        static void ReadMs(ByteBuffer buffer, MultiPoint mp, int rangeOffset, int count, bool hasM)
        {
            // Returns without M when the record declares none or is too short for the range and
            // one value per point.
            if (!hasM || buffer.Size() < rangeOffset + 16 + 8 * count)
                return;
            mp.AddAttribute(VertexDescription.Semantics.M);
            AttributeStreamOfDbl ms = (AttributeStreamOfDbl)mp.m_impl.GetAttributeStreamRef(VertexDescription.Semantics.M);
            for (int i = 0; i < count; i++)
                ms.Write(i, buffer.ReadDouble(rangeOffset + 16 + 8 * i));
        }

        static Geometry CreateEmpty(Geometry.GeometryType type)
        {
            switch (type)
            {
                case Geometry.GeometryType.enumPoint: return new Point();
                case Geometry.GeometryType.enumMultiPoint: return new MultiPoint();
                case Geometry.GeometryType.enumPolyline: return new Polyline();
                case Geometry.GeometryType.enumPolygon: return new Polygon();
                case Geometry.GeometryType.enumEnvelope: return new Envelope();
            }
            Fail();
            return null;
        }

        /// <summary>
        /// Writes the geometry; envelopes and segments are written as polygons and polylines,
        /// polygon rings are closed explicitly.
        /// </summary>
        public static ByteBuffer Write(Geometry geom)
        {
            // The converted polygon or polyline starts with an x/y-only description, so an
            // envelope's or segment's Z and M are not written.
            if (geom.GetGeometryType() == Geometry.GeometryType.enumEnvelope)
            {
                Polygon poly = new Polygon();
                poly.AddEnvelope((Envelope)geom, false);
                geom = poly;
            }
            else if (Geometry.IsSegment(geom.GetGeometryType()))
            {
                Polyline line = new Polyline();
                line.AddSegment((Segment)geom, true);
                geom = line;
            }
            bool hasZ = geom.HasAttribute(VertexDescription.Semantics.Z), hasM = geom.HasAttribute(VertexDescription.Semantics.M);
            // Z always brings M along as type offset 10, M alone uses 20: a polygon with Z is
            // written as type 15, one with only M as 25.
            int flavour = hasZ ? 10 : (hasM ? 20 : 0);
            List<byte> bytes = new List<byte>();
            Action<int> putInt = v => bytes.AddRange(BitConverter.GetBytes(v));
            Action<double> putDbl = v => bytes.AddRange(BitConverter.GetBytes(v));
            Envelope2D env = new Envelope2D();
            // The bounding box is taken before any closing vertex is repeated; point records do
            // not store it.
            geom.QueryEnvelope(ref env);
            if (geom.GetGeometryType() == Geometry.GeometryType.enumPoint)
            {
                Point p = (Point)geom;
                // Point record: type, x, y, Z if present, then M whenever Z or M is present; a
                // point with only M takes 28 bytes, one with Z 36.
                putInt(PointType + flavour);
                putDbl(p.GetX());
                putDbl(p.GetY());
                if (hasZ) putDbl(p.GetZ());
                if (hasZ || hasM) putDbl(p.GetM());
                return new ByteBuffer(bytes.ToArray());
            }
            MultiVertexGeometry mv = (MultiVertexGeometry)geom;
            // Maps each written point, in output order, to its source vertex, so one source vertex
            // can appear twice.
            List<int> vertexIndex = new List<int>();
            List<int> partStarts = new List<int>();
            int baseType;
            if (geom.GetGeometryType() == Geometry.GeometryType.enumMultiPoint)
            {
                baseType = MultiPointType;
                for (int i = 0; i < mv.GetPointCount(); i++)
                    vertexIndex.Add(i);
            }
            else
            {
                MultiPath mp = (MultiPath)geom;
                baseType = geom.GetGeometryType() == Geometry.GeometryType.enumPolygon ? PolygonType : PolylineType;
                for (int part = 0; part < mp.GetPathCount(); part++)
                {
                    // Part starts are output indices, so they count the repeated closing points of
                    // earlier paths.
                    partStarts.Add(vertexIndex.Count);
                    for (int i = mp.GetPathStart(part); i < mp.GetPathEnd(part); i++)
                        vertexIndex.Add(i);
                    // A closed path (every polygon ring, and polyline paths flagged closed) whose
                    // last x/y differs from its first gets the first vertex written again, so a
                    // 4-vertex ring is written as 5 points. A closed polyline read back by Read
                    // becomes an open path that ends on its start point.
                    if (mp.IsClosedPath(part) && mp.GetPathSize(part) > 0 && !mp.GetXY(mp.GetPathStart(part)).IsEqual(mp.GetXY(mp.GetPathEnd(part) - 1)))
                        vertexIndex.Add(mp.GetPathStart(part));
                }
            }
            putInt(baseType + flavour);
            putDbl(env.xmin); putDbl(env.ymin); putDbl(env.xmax); putDbl(env.ymax);
            // Multipoint records carry no part count or part array; partStarts stays empty for
            // them.
            if (baseType != MultiPointType)
                putInt(partStarts.Count);
            putInt(vertexIndex.Count);
            foreach (int start in partStarts)
                putInt(start);
            foreach (int i in vertexIndex)
            {
                Point2D xy = mv.GetXY(i);
                putDbl(xy.x);
                putDbl(xy.y);
            }
            // The Z and M blocks follow the x/y pairs in the order Read expects; M is written even
            // without M data, each vertex giving its M or the NaN default.
            if (hasZ)
                PutAttribute(mv, vertexIndex, VertexDescription.Semantics.Z, putDbl);
            if (hasZ || hasM)
                PutAttribute(mv, vertexIndex, VertexDescription.Semantics.M, putDbl);
            return new ByteBuffer(bytes.ToArray());
        }

        static void PutAttribute(MultiVertexGeometry mv, List<int> vertexIndex, VertexDescription.Semantics semantics, Action<double> putDbl)
        {
            // The range covers every written point, repeated closing points included, and precedes
            // the values.
            Envelope1D range = new Envelope1D();
            range.SetEmpty();
            foreach (int i in vertexIndex)
                range.Merge(mv.VertexImpl.GetAttributeAsDbl(semantics, i, 0));
            putDbl(range.vmin);
            putDbl(range.vmax);
            foreach (int i in vertexIndex)
                putDbl(mv.VertexImpl.GetAttributeAsDbl(semantics, i, 0));
        }
    }

    class OperatorImportFromESRIShapeCursor : GeometryCursor
    {
        Geometry.GeometryType m_type;
        ByteBufferCursor m_buffers;

        public OperatorImportFromESRIShapeCursor(int importFlags, Geometry.GeometryType type, ByteBufferCursor shapeBuffers, ProgressTracker progressTracker)
        {
            // A null source is rejected here, so Next reads from it without checking.
            if (shapeBuffers == null)
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            m_type = type;
            m_buffers = shapeBuffers;
        }

        public override Geometry Next()
        {
            ByteBuffer buffer = m_buffers.Next();
            // Each buffer is decoded on its own; a malformed one throws from this call.
            return buffer == null ? null : EsriShape.Read(buffer, m_type);
        }

        public override int GetGeometryID()
        {
            return m_buffers.GetByteBufferID();
        }
    }

    class OperatorExportToESRIShapeLocal : OperatorExportToESRIShape
    {
        internal OperatorExportToESRIShapeLocal(OperatorFactory engine) : base(engine) { }

        public override ByteBufferCursor Execute(int exportFlags, GeometryCursor geometryCursor)
        {
            return new OperatorExportToESRIShapeCursor(geometryCursor);
        }
    }

    class OperatorExportToESRIShapeCursor : ByteBufferCursor
    {
        GeometryCursor m_geoms;

        public OperatorExportToESRIShapeCursor(GeometryCursor geoms)
        {
            if (geoms == null)
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            m_geoms = geoms;
        }

        public override ByteBuffer Next()
        {
            Geometry g = m_geoms.Next();
            return g == null ? null : EsriShape.Write(g);
        }

        public override int GetByteBufferID()
        {
            return m_geoms.GetGeometryID();
        }
    }

    class OperatorImportFromWKBCursor : GeometryCursor
    {
        Geometry.GeometryType m_type;
        ByteBufferCursor m_buffers;

        public OperatorImportFromWKBCursor(int importFlags, Geometry.GeometryType type, ByteBufferCursor wkbBuffers, ProgressTracker progressTracker)
        {
            m_type = type;
            m_buffers = wkbBuffers;
        }

        public override Geometry Next()
        {
            ByteBuffer buffer = m_buffers.Next();
            if (buffer == null)
                return null;
            NetTopologySuite.Geometries.Geometry g;
            try
            {
                // The buffer's own array goes to NetTopologySuite's WKBReader, without the copy
                // ToArray would make.
                g = new WKBReader().Read(buffer.m_bytes);
            }
            catch (Exception)
            {
                // Any parser exception becomes invalid_argument; the original exception is not
                // kept.
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            }
            return OperatorImportFromWKTCursor.Convert(g, m_type);
        }

        public override int GetGeometryID()
        {
            return m_buffers.GetByteBufferID();
        }
    }

    /// <summary>
    /// Holds the well-known text that OperatorImportFromWKTCursor reads.
    /// </summary>
    class WKTParser
    {
        internal string m_text;

        public void ResetParser(string text)
        {
            m_text = text;
        }
    }

    class OperatorImportFromWKTCursor : GeometryCursor
    {
        int m_flags;
        Geometry.GeometryType m_type;
        StringCursor m_strings;

        public OperatorImportFromWKTCursor(int importFlags, Geometry.GeometryType type, StringCursor wktStrings, ProgressTracker progressTracker)
        {
            m_flags = importFlags;
            m_type = type;
            m_strings = wktStrings;
        }

        public override Geometry Next()
        {
            string s = m_strings.Next();
            if (s == null)
                return null;
            // A fresh parser per string, so strings share no parsing state.
            WKTParser parser = new WKTParser();
            parser.ResetParser(s);
            return ImportFromWKT(m_flags, m_type, parser);
        }

        public override int GetGeometryID()
        {
            return m_strings.GetStringID();
        }

        public static Geometry ImportFromWKT(int importFlags, Geometry.GeometryType type, WKTParser parser)
        {
            NetTopologySuite.Geometries.Geometry g;
            try
            {
                g = new WKTReader().Read(parser.m_text);
            }
            catch (Exception)
            {
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            }
            return Convert(g, type);
        }

        internal static Geometry Convert(NetTopologySuite.Geometries.Geometry g, Geometry.GeometryType type)
        {
            Geometry result;
            // A NetTopologySuite point maps to a Point from its X and Y only, so any Z or M it
            // carries is not read; an empty one gives an empty Point. Every other kind goes
            // through NtsBridge.FromNts.
            if (g is NetTopologySuite.Geometries.Point p)
                result = p.IsEmpty ? new Point() : new Point(p.X, p.Y);
            else
                result = NtsBridge.FromNts(g, -1);
            // The type check runs after conversion, so POINT text requested as enumPolygon fails
            // with invalid_argument.
            if (type != Geometry.GeometryType.enumUnknown && result.GetGeometryType() != type)
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            return result;
        }
    }
}
