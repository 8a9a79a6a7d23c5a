/*
 * Converts shape records to and from a binary layout of envelope, counts, part offsets and
 * coordinate doubles, with the byte order chosen per call. The readers pull doubles from a
 * BinaryReader, turn them into scaled integer values using the record's coordinate reference, and
 * fill arrays that ShapeAllocate has sized on the SgShapeRecord. WriteWkbShape emits the same
 * layout that ReadWkbShape consumes, and GetWkbSize predicts its byte length through
 * ComputeWkbSize. Big-endian values are built or reversed byte by byte, while little-endian values
 * go straight through BinaryReader and BinaryWriter. sgcompile turns an uppercased expression into
 * a zero-terminated byte array.
 */
using System;

using System.IO;

using SolriRo;



internal partial class Module {

/// <summary>
/// Error codes returned by the methods below; zero means success, so every caller tests for
/// nonzero.
/// </summary>
private const int SgErrSyntax = -2000;
private const int SgErrBadShape = -2001;
private const int SgErrNullArgument = -2002;
private const int SgErrBadPartOffset = -2019;
private const int SgErrNaNValue = -2021;
private const int SgErrNoPoints = -2028;
private const int SgErrNoParts = -2038;

/// <summary>
/// Entity codes stamped on point and multipoint results, and used by ComputeWkbSize to pick a size
/// formula.
/// </summary>
private const int SgEntityPoint = 1;
private const int SgEntityMultipoint = 257;

#region check wkb

// check a shape and compute the size of its wkb representation.
internal static int GetWkbSize(SolriRo.SgShapeRecord shape, ref int size) {




    int return_code = 0;

    int num_points;
    int num_parts = 0;
    int point_count = 0;
    int has_z;
    int has_m;

    // A record that sg_IsShape rejects returns SgErrBadShape before fu or any counting runs.
    if (0 == Module.sg_IsShape(shape)) {
        return SgErrBadShape;
    } else {

        // check shape

        return_code = Module.fu(shape);
        if (0 != return_code) {
            return return_code;
        }

        // check numpts
        Module.ShapeCountPartsAndSubParts(shape, ref point_count, ref num_parts);
        // num_parts comes from the ShapeCountPartsAndSubParts call above. size is assigned only
        // when ShapeGetNumPoints returns 0; otherwise it keeps its old value and that error code
        // is returned.
        return_code = Module.ShapeGetNumPoints(shape, 0, 0, out num_points);

        if (0 == return_code) {
            // compute size of shape
            if (null != shape.mval) {
                has_m = 1;
            } else {
                has_m = 0;
            }
            if (null != shape.zpt) {
                has_z = 1;
            } else {
                has_z = 0;
            }
            // Z and M are counted only when the zpt or mval arrays exist. For example, a record
            // with zpt but no mval is sized at three doubles per point.
            Module.ComputeWkbSize(shape.entity, num_points, num_parts, has_z, has_m, ref size);
        }
        return return_code;
    }
}
#endregion

#region read wkb
// parse a multipart shape from wkb using shape entity & has_z/m
internal static int ReadWkbShape(int has_z, int has_m, int add_separators, System.IO.BinaryReader cp, SolriRo.SgShapeRecord shape, SgByteOrder byte_order, int stuff_invalid) {

    SgShapeRecord new_shape;
    SgShapeRecord old_shape;

    int return_code = 0;
    int numpts;

    uint num_points_check = 0, num_parts_check = 0;
    uint[] part_offsets;
    int iz, im;
    uint i;
    int destination_offset;   // position in destination arrays
    bool was_invalid;

    int total_numpts = 0;	// number of points added or removed by the sub-shape checks

    int points_count;
    int xycount;
    int min_xycount;
    int min_pts;

    int plen;

    BinaryReader cp_pt_read;
    BinaryReader cp_pt_z = null;
    BinaryReader cp_pt_m = null;

     new_shape = new SolriRo.SgShapeRecord();

     old_shape = new SolriRo.SgShapeRecord();

    // add_separators is zero when the parts are read as separate
    // sub-shapes; those sub-shapes get entity type 8.

    if (0 == add_separators) {
        new_shape.entity = 8;
    }
    // Skips the four envelope doubles that WriteWkbShape writes first; the envelope is not used by
    // the reader.
    cp.ReadDouble();
    cp.ReadDouble();
    cp.ReadDouble();
    cp.ReadDouble();

    Module.ReadWkbUInt(cp, byte_order, ref num_parts_check);

    if (num_parts_check <= 0) { // shape must have at least one part
        return SgErrNoParts;
    }

    Module.ReadWkbUInt(cp, byte_order, ref num_points_check);

    if (num_points_check <= 0) { // shape must have at least one point
        return SgErrNoPoints;
    }

    // the part offsets and point coordinates must be present in the input
    if (!Module.WkbDataAvailable(cp, (long)num_parts_check * sizeof(uint) + (long)num_points_check * sizeof(double) * (2 + (0 != has_z ? 1 : 0) + (0 != has_m ? 1 : 0)))) {
        // Example: 2 parts and 5 points with Z and no M need 2*4 + 5*8*3 = 128 bytes. The long
        // casts keep this product from overflowing, and a non-seekable stream always passes the
        // check.
        return SgErrBadShape;
    }

    part_offsets = new uint[num_parts_check];

    // 
    // part_offsets are merely array indexes of shp points in each part
    //
    Module.ReadWkbUInt(cp, byte_order, (int)num_parts_check, part_offsets);

    // validate part_offsets; the first part starts at zero and every part
    // has at least two points

    uint prevoffset;

    // Example: offsets {0,2,5} with 7 points pass, since 2 >= 0+2, 5 >= 2+2 and 7 >= 5+2. A first
    // offset other than 0, or {0,1}, returns SgErrBadPartOffset before anything is allocated.
    prevoffset = 0;
    if (0 != part_offsets[0]) {
        return SgErrBadPartOffset;
    }
    for (i = 1; i < num_parts_check; i++) {
        if (part_offsets[i] < prevoffset + 2) {
            return SgErrBadPartOffset;
        }
        prevoffset = part_offsets[i];
    }

    if (num_points_check < prevoffset + 2) {
        return SgErrBadPartOffset;
    }

    if (0 == has_z) {
        shape.zpt = null;
    }
    if (0 == has_m) {
        shape.mval = null;
    }

    // See if we need to do a resource preallocation
    min_pts = ((int)(num_points_check / 3) + 1) * 4;
    // xycount leaves one spare slot per part for separator points. min_pts gives a floor; for 10
    // points it is (10/3+1)*4 = 16. Allocation uses the larger of the two and happens whenever
    // capacity is short or Z or M is present.
    xycount = (int)(num_points_check + num_parts_check);
    if (xycount > shape.alloc_size || min_pts > shape.alloc_size || 0 != has_z || 0 != has_m) {
        if (xycount > min_pts) {
            min_xycount = xycount;
        }
        else {
           min_xycount = min_pts;
        }

        return_code = Module.ShapeAllocate(shape, min_xycount, has_z, has_m);
        if (0 != return_code) {
            return return_code;
        }
    }

    // The x/y block is copied into its own reader so the part loop can consume coordinates in
    // order. Z and M come from their own blocks later in the input, each preceded by a two-double
    // range that is skipped.
    cp_pt_read = new BinaryReader(new MemoryStream(cp.ReadBytes((int)num_points_check * sizeof(double) * 2)));


    if (0 != has_z) {
        // Skip Z envelope
        cp.ReadBytes(2 * sizeof(double));

        cp_pt_z = new BinaryReader(new MemoryStream(cp.ReadBytes((int)num_points_check * sizeof(double))));
    }

    if (0 != has_m) {
        // Skip M envelope
        cp.ReadBytes(2 * sizeof(double));

        cp_pt_m = new BinaryReader(new MemoryStream(cp.ReadBytes((int)num_points_check * sizeof(double))));
    }

    destination_offset = 0;
    iz = 0;
    im = 0;

    //
    // each iteration reads the points of one part
    //

    for (i = 0; i < num_parts_check && 0 == return_code; ++i) {
        // Part length is the next offset minus this one, and the last part runs to the total. With
        // offsets {0,2,5} and 7 points the lengths are 2, 3 and 2.
        if (i == num_parts_check - 1) { // last part
            numpts = (int)(num_points_check - part_offsets[i]);
        }
        else {
            numpts = (int)(part_offsets[i + 1] - part_offsets[i]);
        }

        return_code = Module.ReadWkbPoints(cp_pt_read, byte_order, shape.coord_ref, numpts, shape.pt, destination_offset);
        if (0 != return_code) {
            return return_code;
        }

        // if add_separators, mark the end of the part with a separator point
        if (0 != add_separators) {
            // In separator mode each part is followed by a point with x = -1 and y = 0.
            // destination_offset therefore moves numpts+1 per part, and numofpts gains num_parts
            // at the end.
            destination_offset = destination_offset + numpts;
            shape.pt[destination_offset].x = -1;
            shape.pt[destination_offset].y = 0;
            ++destination_offset;
        }
        else {
            // In sub-shape mode the part is copied into new_shape with spare room of numpts +
            // numpts/3 + 4 slots, for example 16 slots for 9 points. destination_offset still
            // moves only numpts.
            new_shape.numofpts = numpts;
            new_shape.pt = new SgSimpleIntPoint[numpts + numpts / 3 + 4];
            Array.Copy(shape.pt, destination_offset, new_shape.pt, 0, numpts);
            new_shape.alloc_size = new_shape.pt.Length;
            destination_offset = destination_offset + numpts;
        }
        if (0 != has_z) {
            // Z forbids NaN, so a NaN here ends the read with SgErrNaNValue. In separator mode iz
            // moves numpts+1, which keeps the Z index aligned with the point index that includes
            // the separator slot.
            return_code = Module.ReadWkbScaledValues(cp_pt_z, byte_order, shape.coord_ref.falseZ, shape.coord_ref.zUnits, numpts, 0, shape.zpt, iz);
            if (0 != add_separators) {
                ++iz;
            }
            else {
                new_shape.zpt = new long[numpts + numpts / 3 + 4];
                Array.Copy(shape.zpt, iz, new_shape.zpt, 0, numpts);
            }
            iz = iz + numpts;
        } // convert z

        if (0 != return_code) {
            return return_code;
        }

        if (0 != has_m) {
            // M allows NaN, which ReadWkbScaledValues stores as -1. im follows the same alignment
            // rules as iz.
            return_code = Module.ReadWkbScaledValues(cp_pt_m, byte_order, shape.coord_ref.falseM, shape.coord_ref.mUnits, numpts, 1, shape.mval, im);
            if (0 != add_separators) {
                ++im;
            }
            else {
                new_shape.mval = new long[numpts + numpts / 3 + 4];
                Array.Copy(shape.mval, im, new_shape.mval, 0, numpts);
            }
            im = im + numpts;
        } // convert m
        if (0 != return_code) {
            return return_code;
        }

        // check the sub-shape if not separating Sub-Shapes
        if (0 == add_separators) {
            // The sub-shape goes through NormalizeFeature and then om. When the point count
            // changed, the result is copied back over the part's slot in shape, and plen shifts
            // destination_offset, iz, im and total_numpts. For example, a 5-point part that
            // becomes 6 places the next part one slot later.
            points_count = new_shape.numofpts;
            return_code = Module.NormalizeFeature(new_shape);
            was_invalid = new_shape.numofpts != points_count;

            // When stuff_invalid is set, new_shape after NormalizeFeature is held in old_shape so
            // the end of the method can restore from it on failure.
            if (0 != stuff_invalid) {
                old_shape = new_shape;
            }

            if (0 == return_code) {
                return_code = Module.om(new_shape);
                if (0 == return_code) {
                    plen = new_shape.numofpts - points_count;
                    if (was_invalid || 0 != plen) {
                        // copy the checked sub-shape points back

                        Array.Copy(new_shape.pt, 0, shape.pt, destination_offset - numpts, new_shape.numofpts);
                        if (0 != has_z) {
                            Array.Copy(new_shape.zpt, 0, shape.zpt, destination_offset - numpts, new_shape.numofpts);
                            iz = iz + plen;
                        }
                        if (0 != has_m) {
                            Array.Copy(new_shape.mval, 0, shape.mval, destination_offset - numpts, new_shape.numofpts);
                            im = im + plen;
                        }
                        total_numpts = total_numpts + plen;
                        destination_offset = destination_offset + plen;
                    }
                }
            }
        }
    } // for each part


    // The stored count is the declared point total adjusted by the sub-shape size changes, plus
    // one separator per part when separators were added.
    shape.numofpts = (int)num_points_check + total_numpts;
    if (0 != add_separators) {
        shape.numofpts += (int)num_parts_check;
    }

    // On failure with stuff_invalid set, the shape takes old_shape's count and window, and its
    // points are overwritten from old_shape.pt.
    if (0 != return_code && 0 != stuff_invalid) {
        shape.numofpts = old_shape.numofpts;
        shape.win = old_shape.win;
        Array.Copy(old_shape.pt, shape.pt, old_shape.pt.Length);
    }
    return return_code;
}

// parse multipoint from wkb of specified dimensionality
internal static int ReadWkbMultipoint(int has_z, int has_m, System.IO.BinaryReader cp, SolriRo.SgShapeRecord shape, SgByteOrder byte_order, int stuff_invalid) {
    int return_code = 0;
    int p0;

    uint num_points_check = 0;
    // Skips the four envelope doubles that come before the point count.
    cp.ReadDouble();
    cp.ReadDouble();
    cp.ReadDouble();
    cp.ReadDouble();

    Module.ReadWkbUInt(cp, byte_order, ref num_points_check);

    if (num_points_check <= 0) {
        return_code = SgErrNoPoints;
    } // if
    else if (!Module.WkbDataAvailable(cp, (long)num_points_check * sizeof(double) * (2 + (0 != has_z ? 1 : 0) + (0 != has_m ? 1 : 0)))) {
        return SgErrBadShape;
    }
    else {

        // Dropping zpt and mval when a dimension is absent means ShapeAllocate is not asked to
        // fill them.
        if (0 == has_z) {
            shape.zpt = null;
        }
        if (0 == has_m) {
            shape.mval = null;
        }

        // check and preallocate

        if (0 == return_code) {
            // A multipoint needs no separators, so it allocates exactly one slot per point.
            return_code = Module.ShapeAllocate(shape, (int)num_points_check, has_z, has_m);

            if (0 == return_code) {
                p0 = 0;

                // doubles are scaled

                return_code = Module.ReadWkbPoints(cp, byte_order, shape.coord_ref, (int)num_points_check, shape.pt, p0);

                if (0 == return_code) {
                    // skip over z envelope to get to z values
                    if (0 != has_z) {
                        p0 = 0;
                        // Skips the Z range, two doubles, that comes before the Z values; M below
                        // is handled the same way.
                        cp.ReadDouble();
                        cp.ReadDouble();

                        return_code = Module.ReadWkbScaledValues(cp, byte_order, shape.coord_ref.falseZ, shape.coord_ref.zUnits, (int)num_points_check, 0, shape.zpt, p0);
                    } // convert z

                    if (0 == return_code && 0 != has_m) {
                        p0 = 0;
                        cp.ReadDouble();
                        cp.ReadDouble();

                        return_code = Module.ReadWkbScaledValues(cp, byte_order, shape.coord_ref.falseM, shape.coord_ref.mUnits, (int)num_points_check, 1, shape.mval, p0);
                    }
                }
            }
        }
    }
    // The count and entity are set on success, and also on failure when stuff_invalid is set, so a
    // partly filled record can still be used.
    if (0 == return_code) {
        shape.numofpts = (int)num_points_check;
        shape.entity = SgEntityMultipoint;
    }
    else if (0 != return_code && 0 != stuff_invalid) {
        shape.numofpts = (int)num_points_check;
        shape.entity = SgEntityMultipoint;
    }
    return return_code;
}

// parse point from wkb of specified dimensionality
internal static int ReadWkbPoint(int has_z, int has_m, System.IO.BinaryReader cp, SolriRo.SgShapeRecord shape, SgByteOrder byte_order, int stuff_invalid) {
    int return_code = 0;
    int p0;

    // A point has no envelope, so reading starts directly at its coordinates.
    if (0 == has_z) {
        shape.zpt = null;
    }
    if (0 == has_m) {
        shape.mval = null;
    }
    // Allocates a single slot; Z and M arrays are requested only when present.
    return_code = Module.ShapeAllocate(shape, 1, has_z, has_m);

    if (0 == return_code) {
        p0 = 0;

        // doubles are scaled
        return_code = Module.ReadWkbPoints(cp, byte_order, shape.coord_ref, 1, shape.pt, p0);

        if (0 == return_code) {
            // Z read
            if (0 != has_z) {
                p0 = 0;

                return_code = Module.ReadWkbScaledValues(cp, byte_order, shape.coord_ref.falseZ, shape.coord_ref.zUnits, 1, 0, shape.zpt, p0);
            }

            // M read
            if (0 == return_code && 0 != has_m) {
                p0 = 0;

                return_code = Module.ReadWkbScaledValues(cp, byte_order, shape.coord_ref.falseM, shape.coord_ref.mUnits, 1, 1, shape.mval, p0);
            }
            if (0 == return_code) {
                shape.numofpts = 1;
                shape.entity = SgEntityPoint;
                // The window of one point has zero size, with min equal to max on both axes.
                shape.win.maxx = shape.pt[0].x;
                shape.win.minx = shape.win.maxx;
                shape.win.maxy = shape.pt[0].y;
                shape.win.miny = shape.win.maxy;
            }
        }
        else if (0 != return_code && 0 != stuff_invalid) {
            // Reached only when the x/y read fails; with stuff_invalid set, the record is still
            // tagged as one point.
            shape.numofpts = 1;
            shape.entity = SgEntityPoint;
        }
    }
    return return_code;
}
#endregion






#region write wkb

// write wkb components - to write a wkb, just issue these calls with
// appropriate cp and byte_order.


internal static void WriteWkbShape(int num_points, int num_parts, int[] part_offsets, SolriRo.SgSimpleShapePoint[] env_pt, double zmin, double zmax, double mmin, double mmax, SolriRo.SgSimpleShapePoint[] points, double[] z, double[] m, System.IO.BinaryWriter cp, SgByteOrder byte_order) {

    // Layout: envelope as two x/y points, part count, point count, part offsets, then x/y pairs.
    // When z or m is non-null, its range and values follow. This is the order ReadWkbShape expects
    // after its own start.
    Module.WriteWkbPoints(cp, byte_order, 2, env_pt, 0);
    Module.WriteWkbInt(cp, byte_order, (int)num_parts);
    Module.WriteWkbInt(cp, byte_order, (int)num_points);
    Module.WriteWkbInt(cp, byte_order, (int)num_parts, part_offsets, (int)0);
    Module.WriteWkbPoints(cp, byte_order, (int)num_points, points, (int)0);

    if (null != z) {
        Module.WriteWkbDouble(cp, byte_order, (double)zmin);
        Module.WriteWkbDouble(cp, byte_order, (double)zmax);
        Module.WriteWkbDouble(cp, byte_order, (int)num_points, z, (int)0);
    }
    if (null != m) {
        Module.WriteWkbDouble(cp, byte_order, (double)mmin);
        Module.WriteWkbDouble(cp, byte_order, (double)mmax);
        Module.WriteWkbDouble(cp, byte_order, (int)num_points, m, (int)0);
    }
}
#endregion

#region wkb size

// compute the number of bytes of the wkb of a shape of the given entity type
internal static void ComputeWkbSize(int type, int num_points, int num_parts, int has_z, int has_m, ref int size) {
    // Example: a multipart shape with 7 points, 2 parts and no Z or M gives 4 + 9*2*8 + 4*4 = 164
    // bytes. An XYZ point gives 4 + 3*8 = 28. Unlisted types leave size at 4.
    int doubles_per_point;

    size = 4;

    if (0 != has_z && 0 != has_m) {
        doubles_per_point = 4;
    }
    else if (0 != has_z || 0 != has_m) {
        doubles_per_point = 3;
    }
    else {
        doubles_per_point = 2;
    }

    switch (type) {
        case SgEntityPoint:
            size = size + doubles_per_point * 8;
            break;
        case SgEntityMultipoint:
            // points plus envelope, and the point count
            size = size + (num_points + 2) * doubles_per_point * 8 + 4;
            break;
        case 2:
        case 4:
        case 8:
        case 258:
        case 260:
        case 264:
            // points plus envelope, part and point counts and part offsets
            size = size + (num_points + 2) * doubles_per_point * 8 + (num_parts + 2) * 4;
            break;
    }
}

#endregion

#region wkb readers

// read an unsigned integer in the given byte order
internal static int ReadWkbUInt(System.IO.BinaryReader buf_ptr, SgByteOrder byte_order, ref uint int_val) {
    // In the little-endian branch BinaryReader reads little-endian by itself, and the signed value
    // is reinterpreted as unsigned.
    if (null == buf_ptr) {
        return SgErrNullArgument;
    }

    if (SgByteOrder.eSgBigEndian == byte_order) {
        int_val = Module.ReadUIntBigEndian(buf_ptr);
    }
    else {
        int_val = (uint)buf_ptr.ReadInt32();
    }
    return 0;
}

// read num_ints unsigned integers in the given byte order
internal static int ReadWkbUInt(System.IO.BinaryReader buf_ptr, SgByteOrder byte_order, int num_ints, uint[] int_vals) {
    // A non-positive count is reported as SgErrNullArgument, and int_vals is not touched in that
    // case.
    if (null == buf_ptr || null == int_vals || num_ints <= 0) {
        return SgErrNullArgument;
    }

    for (int k = 0; k < num_ints; k++) {
        if (SgByteOrder.eSgBigEndian == byte_order) {
            int_vals[k] = Module.ReadUIntBigEndian(buf_ptr);
        }
        else {
            int_vals[k] = (uint)buf_ptr.ReadInt32();
        }
    }
    return 0;
}

// read doubles and store them as scaled integers; NaN is stored as -1
// where allowed
internal static int ReadWkbScaledValues(System.IO.BinaryReader buf_ptr, SgByteOrder byte_order, double offset, double scale, int num_doubles, int allowNaNs, long[] values, int iValue) {
    int return_code = 0;
    double value;

    // The loop stops at the first error, so later values stay unwritten. Results go to values
    // starting at index iValue.
    for (int k = 0; k < num_doubles && 0 == return_code; k++) {
        if (SgByteOrder.eSgBigEndian == byte_order) {
            value = Module.ReadDoubleBigEndian(buf_ptr);
        }
        else {
            value = buf_ptr.ReadDouble();
        }

        if (double.IsNaN(value)) {
            if (0 == allowNaNs) {
                return_code = SgErrNaNValue;
            }
            else {
                values[k + iValue] = -1;
            }
        }
        else {
            // Non-NaN values are passed to nf with offset and scale, and the result is stored in
            // place.
            return_code = Module.nf(offset, scale, value, ref values[k + iValue]);
        }
    }
    return return_code;
}

// read x/y pairs and store them as scaled integer points
internal static int ReadWkbPoints(System.IO.BinaryReader buf_ptr, SgByteOrder byte_order, SolriRo.SgCoordRefRecord coordref, int num_points, SolriRo.SgSimpleIntPoint[] points, int iPt) {
    int return_code = 0;
    SgSimpleShapePoint point = new SgSimpleShapePoint();

    for (int k = 0; k < num_points && 0 == return_code; k++) {
        if (SgByteOrder.eSgBigEndian == byte_order) {
            point.x = Module.ReadDoubleBigEndian(buf_ptr);
            point.y = Module.ReadDoubleBigEndian(buf_ptr);
        }
        else {
            point.x = buf_ptr.ReadDouble();
            point.y = buf_ptr.ReadDouble();
        }

        // x and y use their own false origins but share xyUnits. A failure on x returns before y
        // is read.
        return_code = Module.nf(coordref.falseX, coordref.xyUnits, point.x, ref points[k + iPt].x);
        if (0 != return_code) {
            return return_code;
        }
        return_code = Module.nf(coordref.falseY, coordref.xyUnits, point.y, ref points[k + iPt].y);
    }
    return return_code;
}

// check that byte_count bytes can still be read from the input
private static bool WkbDataAvailable(System.IO.BinaryReader buf_ptr, long byte_count) {
    // Counts above int.MaxValue are refused because ReadBytes takes an int count.
    if (byte_count < 0 || byte_count > int.MaxValue) {
        return false;
    }
    Stream stream = buf_ptr.BaseStream;
    return !stream.CanSeek || byte_count <= stream.Length - stream.Position;
}

// read a big endian unsigned integer
private static uint ReadUIntBigEndian(System.IO.BinaryReader buf_ptr) {
    uint value = 0;
    for (int k = 0; k < 4; k++) {
        // Each byte shifts in from the right; bytes 00 00 01 02 give 258.
        value = (value << 8) | buf_ptr.ReadByte();
    }
    return value;
}

// read a big endian double
private static double ReadDoubleBigEndian(System.IO.BinaryReader buf_ptr) {
    ulong bits = 0;
    for (int k = 0; k < 8; k++) {
        bits = (bits << 8) | buf_ptr.ReadByte();
    }
    // The eight bytes are assembled most significant first, and the resulting bits are
    // reinterpreted as a double.
    return BitConverter.Int64BitsToDouble((long)bits);
}

#endregion

#region wkb writers

// write an integer in the given byte order
internal static void WriteWkbInt(System.IO.BinaryWriter buf_ptr, SgByteOrder byte_order, int i) {
    if (SgByteOrder.eSgBigEndian == byte_order) {
        S4 source = new S4();
        S4 swapped = new S4();
        source.L = i;
        // The four byte fields are copied in reverse order, so writing swapped.L through the
        // little-endian BinaryWriter gives big-endian output.
        swapped.b4.b0 = source.b4.b3;
        swapped.b4.b1 = source.b4.b2;
        swapped.b4.b2 = source.b4.b1;
        swapped.b4.b3 = source.b4.b0;
        buf_ptr.Write(swapped.L);
    }
    else {
        buf_ptr.Write(i);
    }
}

// write num_ints integers starting at int_vals[i0]
internal static void WriteWkbInt(System.IO.BinaryWriter buf_ptr, SgByteOrder byte_order, int num_ints, int[] int_vals, int i0) {
    // Writes int_vals from index i0, one call per value, all in the same byte order.
    for (int k = 0; k < num_ints; k++) {
        Module.WriteWkbInt(buf_ptr, byte_order, int_vals[i0 + k]);
    }
}

// write a double in the given byte order
internal static void WriteWkbDouble(System.IO.BinaryWriter buf_ptr, SgByteOrder byte_order, double d) {
    if (SgByteOrder.eSgBigEndian == byte_order) {
        S8 source = new S8();
        S8 swapped = new S8();
        source.D = d;
        // Same reversal as WriteWkbInt, applied to eight bytes.
        swapped.b8.b0 = source.b8.b7;
        swapped.b8.b1 = source.b8.b6;
        swapped.b8.b2 = source.b8.b5;
        swapped.b8.b3 = source.b8.b4;
        swapped.b8.b4 = source.b8.b3;
        swapped.b8.b5 = source.b8.b2;
        swapped.b8.b6 = source.b8.b1;
        swapped.b8.b7 = source.b8.b0;
        buf_ptr.Write(swapped.D);
    }
    else {
        buf_ptr.Write(d);
    }
}

// write num_doubles doubles starting at double_vals[i0]
internal static void WriteWkbDouble(System.IO.BinaryWriter buf_ptr, SgByteOrder byte_order, int num_doubles, double[] double_vals, int i0) {
    // Writes the values at indices i0 through i0+num_doubles-1, which the caller must keep within
    // the array.
    for (int k = i0; k < i0 + num_doubles; k++) {
        Module.WriteWkbDouble(buf_ptr, byte_order, double_vals[k]);
    }
}

// write num_points x/y pairs starting at points[i0]
internal static void WriteWkbPoints(System.IO.BinaryWriter buf_ptr, SgByteOrder byte_order, int num_points, SolriRo.SgSimpleShapePoint[] points, int i0) {
    // Each point gives x then y, matching the order ReadWkbPoints reads.
    for (int k = i0; k < i0 + num_points; k++) {
        Module.WriteWkbDouble(buf_ptr, byte_order, points[k].x);
        Module.WriteWkbDouble(buf_ptr, byte_order, points[k].y);
    }
}

#endregion

#region compiler
// compile an expression into interpreter code
internal static int sgcompile(string expression, ref byte[] code) {

    COMPILER_INFO info = new COMPILER_INFO();

    int n;

    // check for NULL expression
    if (null == expression) {
        return SgErrNullArgument;
    }

    // create an uppercase copy of the expression
    string uppercaseexpression = new string(expression.ToCharArray());

    uppercaseexpression = uppercaseexpression.ToUpper();

    // The length check happens after uppercasing, and a zero-length expression returns
    // SgErrSyntax.
    info.exprsize = uppercaseexpression.Length;

    // return a syntax error if expression is empty
    if (info.exprsize < 1) {
        return SgErrSyntax;
    }

    // Both token and code buffers get 256 bytes beyond the expression length.
    n = info.exprsize + 256;
    info.tokbase = new byte[n];
    info.codebase = new byte[n];

    info.icodebuffer = 0;
    info.itok = 0;
    info.iccp = 0;

    // A nonzero result from either jx or jz is reported as SgErrSyntax, and code is left
    // unchanged.
    if (Module.jx(uppercaseexpression, ref info) != 0) {
        return SgErrSyntax;
    }

    if (Module.jz(ref info) != 0) {
        return SgErrSyntax;
    }

    // terminate the code with a zero byte

    info.codebase[info.iccp++] = 0;

    code = info.codebase;
    // The zero terminator is included in the final length. For example, iccp 12 with icodebuffer 0
    // passes 12 to ResizeBytes.
    n = info.iccp - info.icodebuffer;

    Module.ResizeBytes(ref code, n);

    return 0;
}
#endregion
}
