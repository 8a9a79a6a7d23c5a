/*
 * Projects shape records from one coordinate reference to another with the ESRI projection engine,
 * and reports status as an int where 0 means success and negative codes mean failure. ProjectShape
 * takes one of three routes: a same-system route that writes each part back under the target
 * reference, a geographic-to-geographic route that goes through ApplyDatumShift, and a general
 * route that goes through a geographic intermediate shape, ProjectGeographicShape and
 * ProjectShapeToPlanar. The horizon helpers move horizon entries by one full turn of longitude,
 * append shifted copies to a growing list, and turn a horizon into a polygon. ShiftFalseOrigin
 * rewrites a shape's points and window under a moved false origin. Callers pass in the target
 * shapes, which these methods fill, and many error paths empty the target first.
 */
using System;
using System.Runtime.CompilerServices;
using ESRI.ArcGIS.PE;
using SolriRo;


internal partial class Module
{
    internal static int ProjectShape(SgShapeRecord srcShape, SgCoordRefRecord coordRef, PeGeogtran geogTran, SgShapeRecord tgtShape)
    {
        SgShapeRecord toGeogShape = default(SgShapeRecord);
        SgShapeRecord geogShape;
        int result = 0;
        SgShapeRecord fromGeogShape;
        int tranMode = 0;
        // The source shape and the requested reference must either both have a coordinate system
        // or both lack one; a mix is rejected with -2020 before the target is touched.
        if (null == srcShape.coord_ref.cs && null != coordRef.cs || null != srcShape.coord_ref.cs && null == coordRef.cs)
        {
            return -2020;
        }
        // The target is emptied and then given the source entity and the requested reference, so
        // every later exit sees a target that already carries coordRef.
        ShapeMakeEmpty(tgtShape);
        tgtShape.entity = srcShape.entity;
        CoordRefTarget(tgtShape.coord_ref, coordRef);
        // An entity of 0 returns success with the target left empty in the requested reference.
        if (0 == tgtShape.entity)
        {
            return 0;
        }
        // Type 2 is treated as a projected system whose geographic base is taken with getGeogcs,
        // and type 1 as geographic itself; any other type fails with -2023 and an empty target.
        // The same three-way rule is repeated below for the target.
        PeGeogcs srcGeogSys;
        if (null == srcShape.coord_ref.cs)
        {
            srcGeogSys = null;
        }
        else if (srcShape.coord_ref.cs.getType() == 2)
        {
            srcGeogSys = ((PeProjcs)srcShape.coord_ref.cs).getGeogcs();
        }
        else if (srcShape.coord_ref.cs.getType() == 1)
        {
            srcGeogSys = (PeGeogcs)srcShape.coord_ref.cs;
        }
        else
        {
            ShapeMakeEmpty(tgtShape);
            return -2023;
        }
        PeGeogcs tgtGeogSys;
        if (null == tgtShape.coord_ref.cs)
        {
            tgtGeogSys = null;
        }
        else if (tgtShape.coord_ref.cs.getType() == 2)
        {
            tgtGeogSys = ((PeProjcs)tgtShape.coord_ref.cs).getGeogcs();
        }
        else if (tgtShape.coord_ref.cs.getType() == 1)
        {
            tgtGeogSys = (PeGeogcs)tgtShape.coord_ref.cs;
        }
        else
        {
            ShapeMakeEmpty(tgtShape);
            return -2023;
        }
        // Any nonzero status from fu on the source ends the call before any conversion, with the
        // target still empty.
        result = fu(srcShape);
        if (0 != result)
        {
            return result;
        }
        // When neither side has a system, the || short-circuits before isEqual, so the source
        // system is only dereferenced when it is non-null, and by the check at the top the
        // target's is then non-null too.
        if 
        (
            (
            (null == srcShape.coord_ref.cs 
                && 
            null == tgtShape.coord_ref.cs) 
        || 
        srcShape.coord_ref.cs.isEqual(tgtShape.coord_ref.cs))
        )
        {
            result = gj(srcShape, tgtShape);
            if (0 != result)
            {
                ShapeMakeEmpty(tgtShape);
                return result;
            }
            result = ft(tgtShape);
            if (0 != result)
            {
                ShapeMakeEmpty(tgtShape);
                return result;
            }
            // The reference is set on the target again after gj and ft have filled it.
            CoordRefTarget(tgtShape.coord_ref, coordRef);
            int numParts = ShapeNumRingsPath(tgtShape);
            if (numParts < 1)
            {
                ShapeMakeEmpty(tgtShape);
                return -2008;
            }
            // Entities with bit 1 set give a step of 0 between parts; the others skip one extra
            // point after each part. For example, two parts of 5 and 4 points with the extra point
            // give part starts 0 and 6.
            int partOffset;
            if ((tgtShape.entity & 1) != 0)
            {
                partOffset = 0;
            }
            else
            {
                partOffset = 1;
            }
            int segStart = 0;
            for (int partIndex = 0; partIndex < numParts; ++partIndex)
            {
                // Part sizes are read from srcShape at the running start, so the part layout of
                // the source is walked while the coordinates are rewritten in tgtShape.
                int numSegs = ls(srcShape, segStart);
                if (numSegs < 1)
                {
                    ShapeMakeEmpty(tgtShape);
                    return -2008;
                }
                // The buffers are sized per part, and the z and m buffers exist only when the
                // target carries z or m arrays, so nj and ni get null for missing channels.
                SgSimpleShapePoint[] pointSegment = new SgSimpleShapePoint[numSegs];
                double[] zSegment;
                if (null != tgtShape.zpt)
                {
                    zSegment = new Double[numSegs];
                }
                else
                {
                    zSegment = null;
                }
                double[] mSegment;
                if (null != tgtShape.mval)
                {
                    mSegment = new Double[numSegs];
                }
                else
                {
                    mSegment = null;
                }
                nj(srcShape.coord_ref, numSegs, 0, segStart, tgtShape.pt, tgtShape.zpt, tgtShape.mval, 0, pointSegment, zSegment, mSegment);
                result = ni(tgtShape.coord_ref, numSegs, 0, pointSegment, zSegment, mSegment, segStart, tgtShape.pt, tgtShape.zpt, tgtShape.mval);
                if (0 != result)
                {
                    return result;
                }
                segStart = segStart + numSegs + partOffset;
            }
            // After all parts are written, a status of -2000 or -2008 from no is reported as
            // -2004; any other status is passed through unchanged.
            result = no(tgtShape);
            if (0 != result)
            {
                if (-2000 == result || -2008 == result)
                {
                    result = -2004;
                }
            }
            return result;
        }
        else
        {
            int srcIsProj;
            // A side counts as projected only when its geographic system was found and its own
            // type is 2.
            if (null != srcGeogSys && 2 == srcShape.coord_ref.cs.getType())
            {
                srcIsProj = 1;
            }
            else
            {
                srcIsProj = 0;
            }
            int tgtIsProj;
            if (null != tgtGeogSys && 2 == tgtShape.coord_ref.cs.getType())
            {
                tgtIsProj = 1;
            }
            else
            {
                tgtIsProj = 0;
            }
            // This route is taken only when both sides are plain geographic systems.
            if (null != srcGeogSys && 0 == srcIsProj && null != tgtGeogSys && 0 == tgtIsProj)
            {
                // Only a transformation whose getType() is 128 is used on this route; any other
                // transformation is handled as if none were given.
                int tranDirected = null != geogTran && geogTran.getType() == 128 ? 1 : 0;
                if (0 != tranDirected)
                {
                    // Mode 0 applies no shift, mode 3 runs the transformation forward (geogcs1 to
                    // geogcs2) and mode 4 runs it backward; a pair that matches neither direction
                    // fails with -2020.
                    if (srcShape.coord_ref.cs.isEqual(coordRef.cs))
                    {
                        tranMode = 0;
                    }
                    else if (srcShape.coord_ref.cs.isEqual(geogTran.getGeogcs1()) && coordRef.cs.isEqual(geogTran.getGeogcs2()))
                    {
                        tranMode = 3;
                    }
                    else if (srcShape.coord_ref.cs.isEqual(geogTran.getGeogcs2()) && coordRef.cs.isEqual(geogTran.getGeogcs1()))
                    {
                        tranMode = 4;
                    }
                    else
                    {
                        return -2020;
                    }
                }
                else if (!srcShape.coord_ref.cs.isEqual(coordRef.cs))
                {
                    return -2020;
                }
                // The source is copied into an intermediate shape created with the source
                // reference, and only this copy is shifted. The target is written only by the
                // final az call.
                result = ShapeCreate(srcShape.coord_ref, out fromGeogShape);
                if (0 != result)
                {
                    return result;
                }
                result = gj(srcShape, fromGeogShape);
                if (0 != result)
                {
                    return result;
                }
                result = ft(fromGeogShape);
                if (0 != result)
                {
                    return result;
                }
                // The intermediate is given the requested reference before ApplyDatumShift, which
                // reads it back after clipping.
                CoordRefTarget(fromGeogShape.coord_ref, coordRef);
                result = ApplyDatumShift(srcShape.coord_ref, fromGeogShape, geogTran, tranMode);
                if (0 != result)
                {
                    return result;
                }
                // A nonzero result from ShapeIsEmpty stops here and returns success, without running az into
                // tgtShape.
                if (ShapeIsEmpty(fromGeogShape) != 0)
                {
                    return 0;
                }
                result = no(fromGeogShape);
                if (0 != result)
                {
                    return result;
                }
                result = az(fromGeogShape, tgtShape);
                if (0 != result)
                {
                    return result;
                }
                return 0;
            }
            else
            {
                // With no transformation, differing geographic bases on the two sides fail with
                // -2020; if either side has no base, the check is skipped.
                if (null == geogTran)
                {
                    tranMode = 0;
                    if (null != srcGeogSys && null != tgtGeogSys && !srcGeogSys.isEqual(tgtGeogSys))
                    {
                        return -2020;
                    }
                }
                else if (srcGeogSys.isEqual(geogTran.getGeogcs1()) && tgtGeogSys.isEqual(geogTran.getGeogcs2()))
                {
                    tranMode = 3;
                }
                else if (srcGeogSys.isEqual(geogTran.getGeogcs2()) && tgtGeogSys.isEqual(geogTran.getGeogcs1()))
                {
                    tranMode = 4;
                }
                else
                {
                    return -2020;
                }
                // geogShape holds the source in its geographic form: a projected source goes
                // through ay, and any other source is copied with gj and ft.
                result = ShapeCreate(srcShape.coord_ref, out geogShape);
                if (0 != result)
                {
                    return result;
                }
                if (srcIsProj != 0)
                {
                    result = ay(srcShape, geogShape);
                    if (0 != result)
                    {
                        return result;
                    }
                }
                else
                {
                    result = gj(srcShape, geogShape);
                    if (0 != result)
                    {
                        return result;
                    }
                    result = ft(geogShape);
                    if (0 != result)
                    {
                        return result;
                    }
                }
                // fromGeogShape starts with a null reference and receives the output of
                // ProjectGeographicShape for the requested reference and transformation mode.
                result = ShapeCreate(null, out fromGeogShape);
                if (0 != result)
                {
                    return result;
                }
                result = ProjectGeographicShape(geogShape, coordRef, geogTran, tranMode, fromGeogShape);
                // Status -9999 from ProjectGeographicShape is passed to ShapeFromHorizon(tgtShape) and its result is returned,
                // without the usual error cleanup.
                if (-9999 == result)
                {
                    result = ShapeFromHorizon(tgtShape);
                    return result;
                }
                if (0 != result)
                {
                    ShapeMakeEmpty(tgtShape);
                    return result;
                }
                // For a projected target, the result of az goes into a separate shape that carries
                // fromGeogShape's reference and is projected afterwards; otherwise az writes
                // straight into tgtShape, which is the final result.
                if (tgtIsProj != 0)
                {
                    result = ShapeCreate(fromGeogShape.coord_ref, out toGeogShape);
                    if (0 != result)
                    {
                        ShapeMakeEmpty(tgtShape);
                        return result;
                    }
                }
                SgShapeRecord tmpShape;
                if (tgtIsProj != 0)
                {
                    tmpShape = toGeogShape;
                }
                else
                {
                    tmpShape = tgtShape;
                }
                result = az(fromGeogShape, tmpShape);
                if (0 != result)
                {
                    ShapeMakeEmpty(tgtShape);
                    return result;
                }
                SgShapeRecord projSrcShape;
                int projSrcProject;
                // With no datum shift, and when ShapesNearlyEqual on the two geographic shapes reports nonzero,
                // the target is projected directly from the unprojected source, flagged by
                // projSrcProject = 1.
                if (tgtIsProj != 0 && srcIsProj != 0 && (0 == tranMode && ShapesNearlyEqual(fromGeogShape, toGeogShape) != 0))
                {
                    projSrcShape = geogShape;
                    projSrcProject = 1;
                }
                else
                {
                    projSrcShape = toGeogShape;
                    projSrcProject = 0;
                }
                if (tgtIsProj != 0)
                {
                    // A -2021 from the direct projection of geogShape is retried once from
                    // toGeogShape with the flag cleared. Any status still nonzero after that
                    // empties the target.
                    result = ProjectShapeToPlanar(projSrcShape, coordRef, projSrcProject, tgtShape);
                    if (0 != result)
                    {
                        if (-2021 == result && 0 != projSrcProject)
                        {
                            result = ProjectShapeToPlanar(toGeogShape, coordRef, 0, tgtShape);
                        }
                        if (0 != result)
                        {
                            ShapeMakeEmpty(tgtShape);
                        }
                        return result;
                    }
                }
                // Reached with 0 for a geographic target, or for a projected target once
                // ProjectShapeToPlanar has succeeded.
                return result;
            }
        }
    }

    /// <summary>
    /// Applies the geographic transformation in tranMode (3 forward, 4 backward, 0 none) to
    /// tgtShape in place, after clipping it to the world extent of the source geographic system.
    /// srcCoordRef must hold a PeGeogcs, because it is cast without a check to read its unit.
    /// </summary>
    internal static int ApplyDatumShift(SgCoordRefRecord srcCoordRef, SgShapeRecord tgtShape, PeGeogtran geogTran, int tranMode)
    {
        int result;
        int numParts;
        int partStart;
        int partCount;
        int partOffset;
        SgSimpleShapePoint[] points;
        double unitFactor;
        double[] zValues = null;
        double[] mValues = null;
        SgShapeRecord clipShape;
        SgCoordRefRecord savedCoordRef;
        double margin = 0.00001;
        SgShapeEnvelope extent = default(SgShapeEnvelope);
        // clipShape keeps an unclipped copy of tgtShape under the source reference, and ShapeClip
        // then writes the clipped result back into tgtShape.
        result = ShapeCreate(srcCoordRef, out clipShape);
        if (0 != result)
        {
            return result;
        }
        result = gj(tgtShape, clipShape);
        if (0 != result)
        {
            return result;
        }
        result = ft(clipShape);
        if (0 != result)
        {
            return result;
        }
        CoordRefTarget(clipShape.coord_ref, srcCoordRef);
        result = CoordRefCreate(out savedCoordRef);
        if (0 != result)
        {
            return result;
        }
        // tgtShape's reference is saved and replaced by the source reference only for the length
        // of the clip, then restored. Points read afterwards with the source reference are
        // therefore written back under the saved reference.
        CoordRefTarget(savedCoordRef, tgtShape.coord_ref);
        CoordRefTarget(tgtShape.coord_ref, srcCoordRef);
        unitFactor = ((PeGeogcs)srcCoordRef.cs).getUnit().getUnitFactor();
        // The extent is built in radians and then divided by the unit's radians-per-unit factor.
        // For degrees (factor about 0.0174533), x becomes plus or minus 179.9982 and y plus or
        // minus 90; the 0.00001 margin keeps x just inside the antimeridian.
        extent.maxx = 3.141592653589793 * (1.0 - margin);
        extent.minx = -extent.maxx;
        extent.maxy = 1.5707963267948966;
        extent.miny = -extent.maxy;
        extent.maxx = extent.maxx / unitFactor;
        extent.minx = extent.minx / unitFactor;
        extent.maxy = extent.maxy / unitFactor;
        extent.miny = extent.miny / unitFactor;
        result = ShapeClip(clipShape, ref extent, tgtShape);
        CoordRefTarget(tgtShape.coord_ref, savedCoordRef);
        if (0 != result)
        {
            return result;
        }
        numParts = ShapeNumRingsPath(tgtShape);
        // A shape clipped away to nothing is emptied and counts as success; a negative part count
        // is reported as -2008.
        if (numParts == 0)
        {
            ShapeMakeEmpty(tgtShape);
            return 0;
        }
        if (numParts < 0)
        {
            return -2008;
        }
        // The buffers are sized to the whole shape but are reused for each part, starting at index
        // 0.
        points = new SgSimpleShapePoint[tgtShape.numofpts];
        if (null != tgtShape.zpt)
        {
            zValues = new Double[tgtShape.numofpts];
        }
        if (null != tgtShape.mval)
        {
            mValues = new Double[tgtShape.numofpts];
        }
        if ((tgtShape.entity & 1) != 0)
        {
            partOffset = 0;
        }
        else
        {
            partOffset = 1;
        }
        partStart = 0;
        for (int partIndex = 0; partIndex < numParts; partIndex++)
        {
            // A part of fewer than one point stops with -2008. Parts already transformed stay in
            // tgtShape.
            partCount = ls(tgtShape, partStart);
            if (partCount < 1)
            {
                return -2008;
            }
            result = nj(srcCoordRef, partCount, 0, partStart, tgtShape.pt, tgtShape.zpt, tgtShape.mval, 0, points, zValues, mValues);
            if (0 != result)
            {
                return result;
            }
            using (PePointsBuffer pointsBuffer = new PePointsBuffer(points))
            {
                if (3 == tranMode)
                {
                    // The static PePointsBuffer.s_Points array is passed to the engine, and the
                    // transformed values are then read back through pointsBuffer.GetSgPoints. A
                    // return equal to partCount or to 0 counts as success; any other count becomes
                    // -2026.
                    result = PeGTTransformations.geog1ToGeog2(geogTran, partCount, PePointsBuffer.s_Points, (double[])null);
                    if (result != partCount && result != 0)
                    {
                        result = -2026;
                    }
                    else
                    {
                        result = 0;
                    }
                }
                if (4 == tranMode)
                {
                    result = PeGTTransformations.geog2ToGeog1(geogTran, partCount, PePointsBuffer.s_Points, (double[])null);
                    if (result != partCount && result != 0)
                    {
                        result = -2026;
                    }
                    else
                    {
                        result = 0;
                    }
                }
                // In mode 0 neither branch runs, so result is still the 0 from the previous step
                // and the points are written back with no shift.
                if (0 != result)
                {
                    return result;
                }
                pointsBuffer.GetSgPoints(points);
                result = ni(tgtShape.coord_ref, partCount, 0, points, zValues, mValues, partStart, tgtShape.pt, tgtShape.zpt, tgtShape.mval);
                if (0 != result)
                {
                    return result;
                }
                // The running start is advanced past this part and, for entities without bit 1,
                // past one more point, the same as in ProjectShape.
                partStart = partStart + partCount + partOffset;
            }
        }
        return 0;
    }

    /// <summary>
    /// Moves one horizon entry a full turn of longitude in the geographic unit. For degrees the
    /// shift is 360: replicate 1 adds it and replicate 2 subtracts it, and any other value returns
    /// -2003 with nothing changed.
    /// </summary>
    internal static int ShiftHorizon(ref SgHorizonList[] horizonList, int horizon, int replicate, double geogUnitFactor)
    {
        double shift;
        switch (replicate)
        {
            case 2:
                shift = -6.283185307179586 / geogUnitFactor;
                break;
            case 1:
                shift = 6.283185307179586 / geogUnitFactor;
                break;
            default:
                return -2003;
        }
        horizonList[horizon].envelope.minx = horizonList[horizon].envelope.minx + shift;
        horizonList[horizon].envelope.maxx = horizonList[horizon].envelope.maxx + shift;
        // The envelope is always moved. The horizon's own coordinates are moved only for kind 0,
        // where rows 0 and 1 hold the two corner x values, and kind 1, where every row's x is
        // moved; other kinds keep their coordinates.
        switch (horizonList[horizon].horizon.getKind())
        {
            case 0:
            {
                double[,] minCoords = horizonList[horizon].horizon.getCoord();
                minCoords[0, 0] = minCoords[0, 0] + shift;
                double[,] maxCoords = horizonList[horizon].horizon.getCoord();
                maxCoords[1, 0] = maxCoords[1, 0] + shift;
                break;
            }
            case 1:
            {
                double[,] coords = horizonList[horizon].horizon.getCoord();
                for (int pointIndex = 0; pointIndex < horizonList[horizon].horizon.getSize(); pointIndex++)
                {
                    coords[pointIndex, 0] = coords[pointIndex, 0] + shift;
                }
                break;
            }
        }
        // The replicate flag is cleared so the entry is marked as already placed.
        horizonList[horizon].horizon.setReplicate(0);
        return 0;
    }

    internal static int AppendShiftedHorizon(int horizon, int replicate, double geogUnitFactor, ref SgHorizonList[] horizonList, ref int endOfHorizonList)
    {
        // The list grows by one, and the new last slot gets a copy of the chosen horizon and its
        // envelope with fromPe set to 0. Only this copy is shifted.
        ResizeHorizonList(ref horizonList, endOfHorizonList + 1);
        horizonList[endOfHorizonList].horizon = new PeHorizon();
        horizonList[horizon].horizon.copyTo(horizonList[endOfHorizonList].horizon);
        horizonList[endOfHorizonList].fromPe = 0;
        ref SgShapeEnvelope newEnvelope = ref horizonList[endOfHorizonList].envelope;
        newEnvelope = horizonList[horizon].envelope;
        int result;
        int status = ShiftHorizon(ref horizonList, endOfHorizonList, replicate, geogUnitFactor);
        if (0 != status)
        {
            result = status;
        }
        else
        {
            // The end index advances only after the shift succeeds. On failure the slot has still
            // been added, but it lies beyond the counted end.
            endOfHorizonList = endOfHorizonList + 1;
            result = 0;
        }
        return result;
    }

    /// <summary>
    /// Builds a closed ring around the envelope, with extra points one degree apart along each
    /// side, expressed in the geographic unit.
    /// </summary>
    internal static int DensifyEnvelopeRing(ref SgShapeEnvelope envelope, double geogUnitFactor, ref SgSimpleShapePoint[] polyPoints, ref int pointCount)
    {
        int pointIndex;
        int xSteps;
        double step;
        double halfStep;
        double height;
        double width = envelope.maxx - envelope.minx;
        height = envelope.maxy - envelope.miny;
        // The step is one degree converted into the unit. For degrees geogUnitFactor is π/180, so
        // step is 1 and halfStep is 0.5.
        step = 3.141592653589793 / (180.0 * geogUnitFactor);
        halfStep = step / 2.0;
        // The number of inner points per side is width/step minus one, truncated. For a width of
        // 10.6 degrees this gives 9, and the 0.6 remainder raises it to 10. For a width of 0.7,
        // (int)(-0.3) is 0 and the width of more than half a step raises it to 1.
        xSteps = (int)(width / step - 1.0);
        if (xSteps > 0)
        {
            // One more inner point is added when ModPositive reports a remainder greater than half a step.
            // For a span narrower than one step, one inner point is added when the span is greater
            // than half a step.
            if (ModPositive(width, step) > halfStep)
            {
                xSteps++;
            }
        }
        else
        {
            if (width > halfStep)
            {
                xSteps++;
            }
        }
        int ySteps = (int)(height / step - 1.0);
        if (ySteps > 0)
        {
            if (ModPositive(height, step) > halfStep)
            {
                ySteps++;
            }
        }
        else
        {
            if (height > halfStep)
            {
                ySteps++;
            }
        }
        // The ring has one corner point, then the inner points of each side, then the next corner,
        // four times, plus a closing copy of the first point. That gives 2*xSteps + 2*ySteps + 5
        // points; for example, 10 and 3 inner points give 31.
        pointCount = xSteps * 2 + ySteps * 2 + 5;
        polyPoints = new SgSimpleShapePoint[pointCount];
        pointIndex = 0;
        polyPoints[pointIndex].x = envelope.minx;
        polyPoints[pointIndex].y = envelope.miny;
        // Inner points are placed by repeated addition from the previous point, so they sit at
        // whole steps from the corner, and the last gap before the next corner holds the
        // remainder.
        for (int stepIndex = 0; stepIndex < xSteps; stepIndex++)
        {
            pointIndex = pointIndex + 1;
            polyPoints[pointIndex].x = polyPoints[pointIndex - 1].x + step;
            polyPoints[pointIndex].y = envelope.miny;
        }
        pointIndex = pointIndex + 1;
        polyPoints[pointIndex].x = envelope.maxx;
        polyPoints[pointIndex].y = envelope.miny;
        for (int stepIndex = 0; stepIndex < ySteps; stepIndex++)
        {
            pointIndex = pointIndex + 1;
            polyPoints[pointIndex].x = envelope.maxx;
            polyPoints[pointIndex].y = polyPoints[pointIndex - 1].y + step;
        }
        pointIndex = pointIndex + 1;
        polyPoints[pointIndex].x = envelope.maxx;
        polyPoints[pointIndex].y = envelope.maxy;
        for (int stepIndex = 0; stepIndex < xSteps; stepIndex++)
        {
            pointIndex = pointIndex + 1;
            polyPoints[pointIndex].x = polyPoints[pointIndex - 1].x - step;
            polyPoints[pointIndex].y = envelope.maxy;
        }
        pointIndex = pointIndex + 1;
        polyPoints[pointIndex].x = envelope.minx;
        polyPoints[pointIndex].y = envelope.maxy;
        for (int stepIndex = 0; stepIndex < ySteps; stepIndex++)
        {
            pointIndex = pointIndex + 1;
            polyPoints[pointIndex].x = envelope.minx;
            polyPoints[pointIndex].y = polyPoints[pointIndex - 1].y - step;
        }
        // The ring closes on its first point, minx and miny, and the final index equals pointCount
        // - 1.
        pointIndex = pointIndex + 1;
        polyPoints[pointIndex].x = envelope.minx;
        polyPoints[pointIndex].y = envelope.miny;
        return 0;
    }

    /// <summary>
    /// Turns a horizon into a polygon shape in coordRef. When the box kind (0) is used with shape
    /// type 8, the box is densified through DensifyEnvelopeRing instead of being stored as a bare envelope.
    /// </summary>
    internal static int HorizonToShape(ref SgHorizonList horizonEntry, SgCoordRefRecord coordRef, int shapeType, double geogUnitFactor, ref SgShapeRecord horizonShape)
    {
        SgSimpleShapePoint[] points = default(SgSimpleShapePoint[]);
        int numPoints = default(int);
        // horizonShape is replaced by a new shape with coordRef before any polygon is built, even
        // when a later step fails.
        int result = ShapeCreate(coordRef, out horizonShape);
        if (0 != result)
        {
            return result;
        }
        int kind;
        // 1001 is an internal case value for a kind 0 box whose shape type is 8. It sends that box
        // through the densified ring instead of the plain rectangle.
        if (0 == horizonEntry.horizon.getKind() && 8 == shapeType)
        {
            kind = 1001;
        }
        else
        {
            kind = horizonEntry.horizon.getKind();
        }
        // For a kind that matches no case, the status from ShapeCreate is returned and no polygon is built.
        switch (kind)
        {
            case 0:
            {
                // The envelope is copied into a local, so ShapeGenerateRectangle gets a ref to the
                // copy and not to the list entry.
                SgShapeEnvelope extent = horizonEntry.envelope;
                result = ShapeGenerateRectangle(ref extent, horizonShape);
                break;
            }
            case 1:
            {
                // For kind 1, each row of getCoord gives one vertex, with column 0 as x and column
                // 1 as y. All getSize() vertices go into a single part.
                points = new SgSimpleShapePoint[horizonEntry.horizon.getSize()];
                int size = horizonEntry.horizon.getSize();
                double[,] coords = horizonEntry.horizon.getCoord();
                for (int pointIndex = 0; pointIndex < size; pointIndex++)
                {
                    points[pointIndex].x = coords[pointIndex, 0];
                    points[pointIndex].y = coords[pointIndex, 1];
                }
                result = ShapeGeneratePolygon(size, 1, null, points, null, null, horizonShape);
                break;
            }
            case 1001:
            {
                // The entry's envelope is passed by ref only to be read. points and numPoints
                // receive the ring that becomes the single part of the polygon.
                result = DensifyEnvelopeRing(ref horizonEntry.envelope, geogUnitFactor, ref points, ref numPoints);
                if (0 != result)
                {
                    return result;
                }
                result = ShapeGeneratePolygon(numPoints, 1, null, points, null, null, horizonShape);
                break;
            }
        }
        return result;
    }


    /// <summary>
    /// Re-encodes srcShape into shiftedShape under a reference whose false origin is moved by whole
    /// units.
    /// </summary>
    internal static int ShiftFalseOrigin(SgShapeRecord srcShape, SgShapeRecord shiftedShape, double xShift, double yShift)
    {
        int result, partEnd, partStart;
        SgSimpleShapePoint[] srcPoints;
        double xOffset, yOffset;
        SgShapeEnvelope extent;
        extent = default(SgShapeEnvelope);
        // The shifts are rounded up to whole numbers before use: 12.3 becomes 13 and -12.3 becomes
        // -12.
        xOffset = Math.Ceiling(xShift);
        yOffset = Math.Ceiling(yShift);
        result = gj(srcShape, shiftedShape);
        if (0 != result)
        {
            return result;
        }
        result = ft(shiftedShape);
        if (0 != result)
        {
            return result;
        }
        // The rounded offsets are subtracted from the copy's false origin. The source reference is
        // left as it was, and the calls below read values through it.
        shiftedShape.coord_ref.falseX = shiftedShape.coord_ref.falseX - xOffset;
        shiftedShape.coord_ref.falseY = shiftedShape.coord_ref.falseY - yOffset;
        // The window goes through nl with the source reference into a local envelope, and then
        // through nk with the shifted reference back into shiftedShape.win.
        result = nl(srcShape.coord_ref, shiftedShape.win, ref extent);
        if (0 != result)
        {
            return result;
        }
        result = nk(shiftedShape.coord_ref, extent, ref shiftedShape.win);
        if (0 != result)
        {
            return result;
        }
        srcPoints = new SgSimpleShapePoint[shiftedShape.numofpts];
        // When ShapeIsMultipart is nonzero and gt is zero, parts are split at separator points with x -1 and y
        // 0, and the separators themselves are never re-encoded.
        if (ShapeIsMultipart(srcShape) != 0 && gt(srcShape) == 0)
        {
            partStart = 0;
            do
            {
                // The scan starts one point after the part start, so a part always holds at least
                // one point, even when a separator comes right after its first point.
                partEnd = partStart + 1;
                while (partEnd < shiftedShape.numofpts && (shiftedShape.pt[partEnd].x != -1L || shiftedShape.pt[partEnd].y != 0L))
                {
                    partEnd++;
                }
                // nj with the source reference and ni with the shifted reference are called for
                // the same range of this part, with no z or m channels.
                result = nj(srcShape.coord_ref, partEnd - partStart, 0, partStart, shiftedShape.pt, null, null, partStart, srcPoints, null, null);
                if (0 != result)
                {
                    return result;
                }
                result = ni(shiftedShape.coord_ref, partEnd - partStart, partStart, srcPoints, null, null, partStart, shiftedShape.pt, null, null);
                if (0 != result)
                {
                    return result;
                }
                // The next part starts one past the separator. The loop stops once the scan
                // reaches numofpts.
                partStart = partEnd + 1;
            } while (partEnd < shiftedShape.numofpts);
        }
        else
        {
            // For single-part shapes, or when gt is nonzero, all numofpts points are passed in one
            // call each to nj and ni, separators included.
            result = nj(srcShape.coord_ref, shiftedShape.numofpts, 0, 0, shiftedShape.pt, null, null, 0, srcPoints, null, null);
            if (0 != result)
            {
                return result;
            }
            result = ni(shiftedShape.coord_ref, shiftedShape.numofpts, 0, srcPoints, null, null, 0, shiftedShape.pt, null, null);
            if (0 != result)
            {
                return result;
            }
        }
        return 0;
    }
}
