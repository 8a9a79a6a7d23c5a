/*
 * Projects shape records between coordinate systems using the ESRI.ArcGIS.PE library, and rebuilds
 * or compares shape records. The two projection methods follow the same path. They take the
 * shape's parts in turn, moving a running vertex offset. Each part's XY values go into the static
 * PePointsBuffer.s_Points array and are transformed there, then copied back and rebuilt by entity
 * type into a scratch record that is handed to mi with the target. At the end they call no on the
 * target and rebuild through ShapeUnion when it returns -2034, -2035 or -2027. CleanAreaShape
 * passes one OVDATA object through a fixed sequence of calls, so that object is the state those
 * steps share.
 */
using System;
using ESRI.ArcGIS.PE;
using SolriRo;
using SolriRo.clean;

internal partial class Module {
    /// <summary>
    /// Value of getType() that marks a projected system; each cast to PeProjcs below follows a
    /// check against it or against a coordinate reference the caller supplies.
    /// </summary>
    private const Int32 ProjectedCsType = 2;
    /// <summary>
    /// Kinds returned by PeHorizon.getKind(): an envelope horizon holds two corner rows, while a
    /// polygon horizon holds getSize() vertex rows.
    /// </summary>
    private const Int32 HorizonKindEnvelope = 0;
    private const Int32 HorizonKindPolygon = 1;

    /// <summary> Project the shape </summary>

    internal static Int32 ProjectGeographicShape(SgShapeRecord srcShape, SgCoordRefRecord coordRef, ESRI.ArcGIS.PE.PeGeogtran geogTran, Int32 tranMode, SgShapeRecord tgtShape) {
        PePointsBuffer tmpPtsBuf;
        Int32 duplicateShift;
        SgShapeRecord iShapeRec;
        // pcsInfo stays null unless the source system is projected, and ba receives it only in
        // that case.
        ESRI.ArcGIS.PE.PePCSInfo pcsInfo = null;
        double duplicatedShiftValue = 0;
        SgDuplicateShift duplicateDir = 0;
        double fullDomainValue = 0;
        double unitFactor;
        Int32 fromGeog;
        Int32 status;
        Int32 envelopePos;
        Int32 i;
        Int32 j;
        SgShapeRecord shpRecPnt;
        SgSimpleShapePoint[] pt;
        double[] zpnt;
        double[] mval;
        double[,] duplicatedPts = null;
        double[,] inPts;
        Int32 s;
        Int32 pntsCnt;
        Int32 iStat;
        Int32 entity = 0;
        SgShapeEnvelope pcsDomain;
        SgShapeEnvelope srcRec;
        SgShapeEnvelope tgtRec;
        pcsDomain = new SgShapeEnvelope();
    srcRec = new SgShapeEnvelope();
    tgtRec = new SgShapeEnvelope();
        // Get the map unit factor of the coordinate system
        if (((ESRI.ArcGIS.PE.PeObject)coordRef.cs).getType() == ProjectedCsType) {
            // The unit factor comes from the target system's geographic unit, so the fixed domains
            // below and the 2π shift are all scaled by it. fromGeog is 1 exactly when the target
            // is projected.
            unitFactor = ((ESRI.ArcGIS.PE.PeProjcs)coordRef.cs).getGeogcs().getUnit().getUnitFactor();
            fromGeog = 1;
        } else {
            unitFactor = ((ESRI.ArcGIS.PE.PeGeogcs)coordRef.cs).getUnit().getUnitFactor();
            fromGeog = 0;
        }

        // shpRecPnt is the working record in the source's coordinate reference, and the part loop
        // reads from it rather than from srcShape.
        status = ShapeCreate(srcShape.coord_ref, out shpRecPnt);
        if (status != 0) {
            return status;
        }

        // Copy the shape to the temp shape
        status = gj(srcShape, shpRecPnt);
        if (status != 0) {
            return status;
        }

        // Do an additional domain check when projecting from geogcs to projcs
        if (((ESRI.ArcGIS.PE.PeObject)coordRef.cs).getType() == ProjectedCsType
        && ((ESRI.ArcGIS.PE.PeObject)srcShape.coord_ref.cs).getType() != ProjectedCsType) {
            // This check runs only when the target is projected and the source is not.
            pcsDomain.minx = -3.159045946109736;
            pcsDomain.miny = -1.5882496193148399;
            pcsDomain.maxx = 3.159045946109736;
            pcsDomain.maxy = 1.5882496193148399;

            // convert domain to current unit factor
            pcsDomain.minx = pcsDomain.minx / unitFactor;
            pcsDomain.miny = pcsDomain.miny / unitFactor;
            pcsDomain.maxx = pcsDomain.maxx / unitFactor;
            pcsDomain.maxy = pcsDomain.maxy / unitFactor;

            // The extent is taken from srcShape itself, not from the working record.
            status = ShapeGetExtent(srcShape, 0, ref srcRec);
            if (0 != status) return status;

            status = gl(srcShape, ref entity);
            if (0 != status) return status;

            // Returns -9999 only when the extent passes the domain on all four sides, the target
            // is projected and the low byte of entity is 8. With unitFactor 1, a polygon spanning
            // x -4..4 and y -2..2 is rejected this way.
            if (srcRec.minx < pcsDomain.minx && srcRec.miny < pcsDomain.miny && srcRec.maxx > pcsDomain.maxx && srcRec.maxy > pcsDomain.maxy
            && 0 != fromGeog && (8 == (entity & 0xFF))) {
                return -9999;
            }

            // Passing the domain on any one side is enough to clip, against ±π by ±π/2 scaled by
            // unitFactor. With unitFactor 1, an extent reaching x 3.2 is past 3.159… and so is
            // clipped.
            if (srcRec.minx < pcsDomain.minx || srcRec.miny < pcsDomain.miny || srcRec.maxx > pcsDomain.maxx || srcRec.maxy > pcsDomain.maxy) {
                tgtRec.minx = -System.Math.PI;
                tgtRec.miny = -System.Math.PI / 2.0;
                tgtRec.maxx = System.Math.PI;
                tgtRec.maxy = System.Math.PI / 2.0;

                // convert domain to current unit factor
                tgtRec.minx = tgtRec.minx / unitFactor;
                tgtRec.miny = tgtRec.miny / unitFactor;
                tgtRec.maxx = tgtRec.maxx / unitFactor;
                tgtRec.maxy = tgtRec.maxy / unitFactor;

                ShapeMakeEmpty(tgtShape);

                // ShapeClip receives srcShape, the envelope and shpRecPnt, which is the record the
                // loop below walks.
                status = ShapeClip(srcShape, ref tgtRec, shpRecPnt);
                if (0 != status) return status;
            }
        }

        // A projected target gets a freshly created coordinate reference. Its XY extent comes from
        // the wider domain below, its Z, M and cluster settings are copied from the working
        // record, and only after that is the system set. A geographic target goes through
        // CoordRefTarget with the caller's reference instead.
        if (((ESRI.ArcGIS.PE.PeObject)coordRef.cs).getType() == ProjectedCsType) {
            status = CoordRefCreate(out tgtShape.coord_ref);
            if (status != 0) return status;

            tgtShape.coord_ref.object_flags = 1;

            // setting these pcs limits ensure that the wgs84 world is in the coord_ref, which is vital if most points are outside the planar extent
            pcsDomain.minx = -9.442231253289323;
            pcsDomain.miny = -1.5882496193148399;
            pcsDomain.maxx = 9.442231253289323;
            pcsDomain.maxy = 1.5882496193148399;

            // convert domain to current unit factor
            pcsDomain.minx = pcsDomain.minx / unitFactor;
            pcsDomain.miny = pcsDomain.miny / unitFactor;
            pcsDomain.maxx = pcsDomain.maxx / unitFactor;
            pcsDomain.maxy = pcsDomain.maxy / unitFactor;

            status = LocalCoordRefRubberSheetFrom(tgtShape.coord_ref, ref pcsDomain);
            if (0 != status) return status;

            // The Z and M offsets, units and rounding fields, along with the three cluster
            // tolerances, are carried over from the source-side record unchanged.
            tgtShape.coord_ref.falseZ = shpRecPnt.coord_ref.falseZ;
            tgtShape.coord_ref.zUnits = shpRecPnt.coord_ref.zUnits;
            tgtShape.coord_ref.zCRound = shpRecPnt.coord_ref.zCRound;
            tgtShape.coord_ref.zHalfSU = shpRecPnt.coord_ref.zHalfSU;
            tgtShape.coord_ref.falseM = shpRecPnt.coord_ref.falseM;
            tgtShape.coord_ref.mUnits = shpRecPnt.coord_ref.mUnits;
            tgtShape.coord_ref.mCRound = shpRecPnt.coord_ref.mCRound;
            tgtShape.coord_ref.mHalfSU = shpRecPnt.coord_ref.mHalfSU;

            tgtShape.coord_ref.xyClusterTol = shpRecPnt.coord_ref.xyClusterTol;
            tgtShape.coord_ref.zClusterTol = shpRecPnt.coord_ref.zClusterTol;
            tgtShape.coord_ref.mClusterTol = shpRecPnt.coord_ref.mClusterTol;

            status = CoordRefSetCoordSys(tgtShape.coord_ref, coordRef.cs);
            if (0 != status) return status;
        } else {
            CoordRefTarget(tgtShape.coord_ref, coordRef);
        }

        // A projected source requires a PePCSInfo that has a domain, otherwise the method returns
        // -2000. fullDomainValue is one full turn in target units, for example 6.2832 when
        // unitFactor is 1.
        if (((ESRI.ArcGIS.PE.PeObject)srcShape.coord_ref.cs).getType() == ProjectedCsType) {
            pcsInfo = ESRI.ArcGIS.PE.PePCSInfo.generate((ESRI.ArcGIS.PE.PeProjcs)srcShape.coord_ref.cs);
            if (pcsInfo == null || !pcsInfo.isDomainPresent()) {
                return -2000;
            }
            fullDomainValue = (2.0 * System.Math.PI) / unitFactor;
            duplicateShift = 1;
        }
        else {
            duplicateShift = 0;
        }

        // The vertex, Z and M arrays are sized for the whole shape, so any single part fits. Z and
        // M stay null when the source lacks them, and the generators are then given null.
        pt = new SgSimpleShapePoint[shpRecPnt.numofpts];
        if (shpRecPnt.zpt != null) {
            zpnt = new double[shpRecPnt.numofpts];
        } else {
            zpnt = null;
        }
        if (shpRecPnt.mval != null) {
            mval = new double[shpRecPnt.numofpts];
        } else {
            mval = null;
        }

        // The using block disposes the buffer on every return inside it, including the early error
        // returns. inPts is the static s_Points array and is reused for every part.
        using (tmpPtsBuf = new PePointsBuffer(shpRecPnt.numofpts)) {
            inPts = PePointsBuffer.s_Points;

            // A shape with no rings or paths empties the target and returns -2008.
            pntsCnt = ShapeNumRingsPath(shpRecPnt);
            if (pntsCnt < 1) {
                ShapeMakeEmpty(tgtShape);
                return -2008;
            }

            // entity is passed to gl by reference. The switches below use its full value: each
            // case pair differs by 256, so they share the same low byte.
            status = gl(shpRecPnt, ref entity);
            if (status != 0) {
                ShapeMakeEmpty(tgtShape);
                return status;
            }

            status = ShapeCreate(tgtShape.coord_ref, out iShapeRec);
            if (status != 0) {
                ShapeMakeEmpty(tgtShape);
                return status;
            }

            // When bit 1 of the record's entity is clear, the offset skips one extra position
            // after each part. For example, parts of 5 and 4 vertices start at offsets 0 and 6.
            if ((shpRecPnt.entity & 1) != 0) {
                iStat = 0;
            } else {
                iStat = 1;
            }

            envelopePos = 0;
            for (j = 0; j < pntsCnt; j += 1) {
                // s must be at least 1. It serves as the part's vertex count in every later call
                // of this iteration.
                s = ls(shpRecPnt, envelopePos);
                if (s < 1) {
                    ShapeMakeEmpty(tgtShape);
                    return -2008;
                }

                // pt, zpnt and mval are filled through nj for the part at envelopePos and are then
                // read as that part's vertices.
                nj(shpRecPnt.coord_ref, s, 0, envelopePos, shpRecPnt.pt, shpRecPnt.zpt, shpRecPnt.mval, 0, pt, zpnt, mval);

                // Reset for each part, so only a part whose own call sets duplicateDir gets the
                // second emission.
                duplicatedPts = null;
                if (1 == duplicateShift) {
                    // This branch does not copy pt into inPts itself. The copy-back after it reads
                    // inPts as ba left it, and duplicateDir is set by reference.
                    status = ba(srcShape.coord_ref, geogTran, tranMode, pcsInfo, entity, s, pt, inPts, ref duplicateDir);
                    if (status != 0) {
                        ShapeMakeEmpty(tgtShape);
                        return status;
                    }

                    // The duplicate is made only for a geographic target. For example, with
                    // Positive360 and unitFactor 1, x 3.0 becomes 9.2832 while y stays unchanged.
                    if (0 == fromGeog && duplicateDir != 0) {
                        // The array is sized for the whole shape and is cleared before each
                        // part, so only a part that wraps is emitted twice.
                        duplicatedPts = new double[shpRecPnt.numofpts, 2];
                        if (duplicateDir == SgDuplicateShift.SgDuplicateAndShiftPositive360) {
                            duplicatedShiftValue = fullDomainValue;
                        } else if (duplicateDir == SgDuplicateShift.SgDuplicateAndShiftNegative360) {
                            duplicatedShiftValue = -fullDomainValue;
                        }
                        for (i = 0; i < s; i += 1) {
                            duplicatedPts[i, 0] = inPts[i, 0] + duplicatedShiftValue;
                            duplicatedPts[i, 1] = inPts[i, 1];
                        }
                    }
                } else {
                    // Without a duplicate shift, the XY values are copied into the buffer and
                    // transformed in place. tranMode 0 skips the datum step, 4 runs geog2ToGeog1,
                    // and any other value runs geog1ToGeog2.
                    for (i = 0; i < s; i += 1) {
                        inPts[i, 0] = pt[i].x;
                        inPts[i, 1] = pt[i].y;
                    } // inPts is used here

                    if (0 != tranMode) {
                        if (4 == tranMode) {
                            status = ESRI.ArcGIS.PE.PeGTTransformations.geog2ToGeog1(geogTran, s, inPts, null);
                        } else {
                            status = ESRI.ArcGIS.PE.PeGTTransformations.geog1ToGeog2(geogTran, s, inPts, null);
                        }
                        // A result of s or of 0 is accepted. Any other count empties the target
                        // and returns -2026.
                        if (s != status && 0 != status) {
                            ShapeMakeEmpty(tgtShape);
                            return -2026;
                        }
                    }
                } // duplicate shift

                // inPts is used here
                for (i = 0; i < s; i += 1) {
                    // Writes the transformed XY values back into pt. Z and M are not transformed.
                    pt[i].x = inPts[i, 0];
                    pt[i].y = inPts[i, 1];
                }

                status = 0;
                // Rebuilds the part by entity. A simple line or polygon that fails with -2035 is
                // retried through the clean generator. A clean polygon failing with -2000 leaves
                // the scratch record empty with status 0, so that part is dropped. Unknown
                // entities also give an empty scratch record.
                switch (entity) {
                    case 1:
                    case 257:
                        status = ShapeGeneratePoint(s, pt, zpnt, mval, iShapeRec);
                        break;
                    case 2:
                    case 258:
                        status = ShapeGenerateLine(s, 1, null, pt, zpnt, mval, iShapeRec);
                        break;
                    case 4:
                    case 260:
                        status = ShapeGenerateSimpleLine(s, 1, null, pt, zpnt, mval, iShapeRec);
                        if (-2035 == status) {
                            status = ShapeGenerateCleanSimpleLine(s, 1, null, pt, zpnt, mval, iShapeRec);
                        }
                        break;
                    case 8:
                    case 264:
                        status = ShapeGeneratePolygon(s, 1, null, pt, zpnt, mval, iShapeRec);
                        if (-2035 == status) {
                            status = ShapeGenerateCleanPolygon(s, 1, null, pt, zpnt, mval, iShapeRec);
                            if (-2000 == status) {
                                ShapeMakeEmpty(iShapeRec);
                                status = 0;
                            }
                        }
                        break;
                    default:
                        ShapeMakeEmpty(iShapeRec);
                        status = 0;
                        break;
                }
                if (status != 0) {
                    ShapeMakeEmpty(tgtShape);
                    return status;
                }

                // Each part's scratch record is passed to mi together with the target. A nonzero
                // status empties the target.
                status = mi(iShapeRec, tgtShape);
                if (status != 0) {
                    ShapeMakeEmpty(tgtShape);
                    return status;
                }

                // The second emission reuses the same Z and M arrays, replacing only XY with the
                // shifted copy.
                if (duplicatedPts != null) {
                    for (i = 0; i < s; i += 1) {
                        pt[i].x = duplicatedPts[i, 0];
                        pt[i].y = duplicatedPts[i, 1];
                    }

                    status = 0;
                    switch (entity) {
                        case 1:
                        case 257:
                            status = ShapeGeneratePoint(s, pt, zpnt, mval, iShapeRec);
                            break;
                        case 2:
                        case 258:
                            status = ShapeGenerateLine(s, 1, null, pt, zpnt, mval, iShapeRec);
                            break;
                        case 4:
                        case 260:
                            status = ShapeGenerateSimpleLine(s, 1, null, pt, zpnt, mval, iShapeRec);
                            if (-2035 == status) {
                                status = ShapeGenerateCleanSimpleLine(s, 1, null, pt, zpnt, mval, iShapeRec);
                            }
                            break;
                        case 8:
                        case 264:
                            status = ShapeGeneratePolygon(s, 1, null, pt, zpnt, mval, iShapeRec);
                            if (-2035 == status) {
                                status = ShapeGenerateCleanPolygon(s, 1, null, pt, zpnt, mval, iShapeRec);
                                if (-2000 == status) {
                                    ShapeMakeEmpty(iShapeRec);
                                    status = 0;
                                }
                            }
                            break;
                        default:
                            ShapeMakeEmpty(iShapeRec);
                            status = 0;
                            break;
                    }
                    if (status != 0) {
                        ShapeMakeEmpty(tgtShape);
                        return status;
                    }

                    status = mi(iShapeRec, tgtShape);
                    if (status != 0) {
                        ShapeMakeEmpty(tgtShape);
                        return status;
                    }
                }

                // Moves past this part's s vertices plus the extra position decided by iStat.
                envelopePos += s + iStat;
            }

            // -2034, -2035 and -2027 from the final check trigger a rebuild. The target is copied,
            // rebuilt through ShapeUnion into a fresh record, and copied back.
            status = no(tgtShape);
            // Statuses other than the three listed pass straight through. In the rebuild chain
            // each step runs only if the previous one returned 0.
            switch (status) {
                case -2034:
                case -2035:
                case -2027:
                    status = ShapeCreate(tgtShape.coord_ref, out iShapeRec);
                    if (status == 0) {
                        status = ShapeCreate(tgtShape.coord_ref, out shpRecPnt);
                    } else {
                        iShapeRec = null;
                    }
                    if (status == 0) {
                        status = gj(tgtShape, shpRecPnt);
                    } else {
                        shpRecPnt = null;
                    }
                    if (status == 0) {
                        status = ShapeUnion(tgtShape, shpRecPnt, iShapeRec);
                    }
                    if (status == 0) {
                        status = gj(iShapeRec, tgtShape);
                    }
                    break;
            }
            // -2000 and -2008 are reported as -2004 once the target has been emptied. Any other
            // nonzero status is returned unchanged.
            if (status != 0) {
                ShapeMakeEmpty(tgtShape);
                if ((-2000 == status) || (-2008 == status)) status = -2004;
            }
            return status ;
        }
    }

    /// <summary> Project a shape to the planar coordinate system of the target shape </summary>

    internal static Int32 ProjectShapeToPlanar(SgShapeRecord srcShape, SgCoordRefRecord coordRef, Int32 fromPCS, SgShapeRecord tgtShape) {

        PePointsBuffer tmpPtsBuf;
        SgShapeRecord newf;
        Int32 status;
        Int32 i;
        Int32 j;
        Int32 s;
        Int32 iStat;
        Int32 pntsCnt;
        Int32 envelopePos;
        Int32 entity = 0;
        SgShapeRecord shpRecPnt = null;
        SgSimpleShapePoint[] pt;
        double[] zpt;
        double[] mval;
        double[,] ptBuf;

        // When ShapeIsEmpty reports a nonzero result, the target is cleared and success is returned without
        // projecting anything.
        if (0 != ShapeIsEmpty(srcShape)) {
            ShapeMakeEmpty(tgtShape);
            return 0;
        }

        // Z and M arrays are allocated only when the source carries them, and are sized for the
        // whole shape.
        pt = new SgSimpleShapePoint[srcShape.numofpts];
        if (srcShape.zpt != null) {
            zpt = new double[srcShape.numofpts];
        } else {
            zpt = null;
        }

        if (srcShape.mval != null) {
            mval = new double[srcShape.numofpts];
        } else {
            mval = null;
        }
        using (tmpPtsBuf = new PePointsBuffer(srcShape.numofpts)) {
            // ptBuf is the shared static buffer, valid while tmpPtsBuf is alive in this block.
            ptBuf = PePointsBuffer.s_Points;

            // With fewer than one ring or path, the target is emptied and -2008 is returned.
            pntsCnt = ShapeNumRingsPath(srcShape);
            if (pntsCnt < 1) {
                ShapeMakeEmpty(tgtShape);
                return -2008;
            }

            status = gl(srcShape, ref entity);
            if (status != 0) {
                ShapeMakeEmpty(tgtShape);
                return status;
            }

            status = ShapeCreate(tgtShape.coord_ref, out newf);
            if (status != 0) {
                ShapeMakeEmpty(tgtShape);
                return status;
            }

            // Same offset rule as in ProjectGeographicShape: clear bit 1 adds one position after
            // each part.
            if ((srcShape.entity & 1) != 0) {
                iStat = 0;
            } else {
                iStat = 1;
            }

            envelopePos = 0;
            for (j = 0; j < pntsCnt; j += 1) {
                s = ls(srcShape, envelopePos);
                if (s < 1) {
                    ShapeMakeEmpty(tgtShape);
                    return -2008;
                }

                // Fills pt, zpt and mval for the part starting at envelopePos. Only XY is then
                // copied into the buffer for transformation.
                nj(srcShape.coord_ref, s, 0, envelopePos, srcShape.pt, srcShape.zpt, srcShape.mval, 0, pt, zpt, mval);
                for (i = 0; i < s; i++) {
                    ptBuf[i, 0] = pt[i].x;
                    ptBuf[i, 1] = pt[i].y;
                }

                // A nonzero fromPCS first takes the part back to geographic through the source's
                // projected system. Here the status has to equal s exactly; 0 counts as failure.
                if (0 != fromPCS) {
                    status = ESRI.ArcGIS.PE.PeCSTransformations.projToGeog((ESRI.ArcGIS.PE.PeProjcs)srcShape.coord_ref.cs, s, ptBuf);
                    if (s != status) {
                        ShapeMakeEmpty(tgtShape);
                        return -2026;
                    }
                }

                // The target's system is cast to PeProjcs, so a target coordinate reference whose
                // system is not projected throws here.
                status = ESRI.ArcGIS.PE.PeCSTransformations.geogToProj((ESRI.ArcGIS.PE.PeProjcs)tgtShape.coord_ref.cs, s, ptBuf);
                if (s != status) {
                    ShapeMakeEmpty(tgtShape);
                    return -2026;
                }

                for (i = 0; i < s; i++) {
                    pt[i].x = ptBuf[i, 0];
                    pt[i].y = ptBuf[i, 1];
                }

                // Uses the same entity switch and clean-generator fallbacks as
                // ProjectGeographicShape, with no duplicate emission.
                status = 0;
                switch (entity) {
                    case 1:
                    case 257:
                        status = ShapeGeneratePoint(s, pt, zpt, mval, newf);
                        break;
                    case 2:
                    case 258:
                        status = ShapeGenerateLine(s, 1, null, pt, zpt, mval, newf);
                        break;
                    case 4:
                    case 260:
                        status = ShapeGenerateSimpleLine(s, 1, null, pt, zpt, mval, newf);
                        if (-2035 == status) {
                            status = ShapeGenerateCleanSimpleLine(s, 1, null, pt, zpt, mval, newf);
                        }
                        break;
                    case 8:
                    case 264:
                        status = ShapeGeneratePolygon(s, 1, null, pt, zpt, mval, newf);
                        if (-2035 == status) {
                            status = ShapeGenerateCleanPolygon(s, 1, null, pt, zpt, mval, newf);
                            if (-2000 == status) {
                                ShapeMakeEmpty(newf);
                                status = 0;
                            }
                        }
                        break;
                    default:
                        ShapeMakeEmpty(newf);
                        status = 0;
                        break;
                } // switch
                if (status != 0) {
                    ShapeMakeEmpty(tgtShape);
                    return status;
                }

                // Passes the part to mi with the target. A failure empties the target and returns
                // its status.
                status = mi(newf, tgtShape);
                if (status != 0) {
                    ShapeMakeEmpty(tgtShape);
                    return status;
                }

                envelopePos += s + iStat;
            }

            // Rebuilds through ShapeUnion for -2034, -2035 and -2027. Otherwise the status is
            // returned after the -2000 and -2008 to -2004 mapping below.
            status = no(tgtShape);
            switch (status) {
                case -2034:
                case -2035:
                case -2027:
                    status = ShapeCreate(tgtShape.coord_ref, out newf);
                    if (status == 0) {
                        status = ShapeCreate(tgtShape.coord_ref, out shpRecPnt);
                    } else {
                        newf = null;
                    }
                    if (status == 0) {
                        status = gj(tgtShape, shpRecPnt);
                    } else {
                        shpRecPnt = null;
                    }
                    // The target is copied into the work record a second time before ShapeUnion runs.
                    if (status == 0) {
                        status = gj(tgtShape, shpRecPnt);
                    }
                    if (status == 0) {
                        status = ShapeUnion(tgtShape, shpRecPnt, newf);
                    }
                    if (status == 0) {
                        status = gj(newf, tgtShape);
                    }
                    break;
            }
            if (status != 0) {
                ShapeMakeEmpty(tgtShape);
                if ((-2000 == status) || (-2008 == status)) status = -2004;
            }

            return status;
        }
    }

    /// <summary> Compare two shapes to see if the entity, vertex count and envelope are identical and 
    /// the areas are close.</summary>
    /// <param name="primaryShape"> First shape to be compared </param>
    /// <param name="secondaryShape"> Second shape to be compared </param>
    /// <returns> 1 if shapes have the same extent and same vertex count </returns>

    internal static Int32 ShapesNearlyEqual(SgShapeRecord primaryShape, SgShapeRecord secondaryShape) {
        Int32 retVal;

        // A differing entity or vertex count returns 0 before the envelopes are compared.
        if ((primaryShape.entity != secondaryShape.entity) || (primaryShape.numofpts != secondaryShape.numofpts)) {
            retVal = 0;
        } else if ((primaryShape.win.minx != secondaryShape.win.minx)
        || (primaryShape.win.miny != secondaryShape.win.miny)
        || (primaryShape.win.maxx != secondaryShape.win.maxx)
        || (primaryShape.win.maxy != secondaryShape.win.maxy)) {
            // Envelope corners are compared exactly, with no tolerance.
            retVal = 0;
        } else {
            retVal = 1;
            // Only a polygon, meaning low byte 8, has its area compared. Other entities return 1
            // once count and envelope match.
            if (8 == (primaryShape.entity & 0xFF) && (primaryShape.area != secondaryShape.area)) {
                // Areas may differ slightly, so compare them with a relative tolerance.
                double diff;

                if (primaryShape.area > secondaryShape.area) {
                    diff = primaryShape.area - secondaryShape.area;
                } else {
                    diff = secondaryShape.area - primaryShape.area;
                }

                // The difference is measured relative to the primary area. For areas 100 and
                // 100.000005 the ratio is 5e-8, so 1 is returned; for 100 and 100.001 the ratio is
                // 1e-5, so 0 is returned.
                if (diff / primaryShape.area > 0.0000001) {
                    retVal = 0;
                }
            }
        }

        return retVal;
    }

    /// <summary> Create a shape record from a spatial reference horizon </summary>

    internal static Int32 ShapeFromHorizon(SgShapeRecord tgtShape) {

        PeHorizon[] tmp;
        Int32 status;
        Int32 i;
        SgSimpleShapePoint[] ptBuf;
        double[,] tmp4d;
        SgShapeEnvelope tgtLimits;

        tgtLimits = new SgShapeEnvelope();
        // The target's system is cast to PeProjcs. A null horizon list empties the target and
        // returns -2018.
        tmp = ((ESRI.ArcGIS.PE.PeProjcs)tgtShape.coord_ref.cs).horizonPcsGenerate();
        if (tmp == null) {
            ShapeMakeEmpty(tgtShape);
            return -2018;
        }

        // Only the first horizon is used.
        switch (tmp[0].getKind()) {
            case HorizonKindEnvelope:
                // Row 0 of the coordinates is read as the minimum corner and row 1 as the maximum
                // corner.
                tgtLimits.minx = tmp[0].getCoord()[0, 0];
                tgtLimits.miny = tmp[0].getCoord()[0, 1];
                tgtLimits.maxx = tmp[0].getCoord()[1, 0];
                tgtLimits.maxy = tmp[0].getCoord()[1, 1];
                status = ShapeGenerateRectangle(ref tgtLimits, tgtShape);
                break;

            case HorizonKindPolygon:
                // Every horizon vertex becomes one polygon vertex, with no Z or M values.
                ptBuf = new SgSimpleShapePoint[tmp[0].getSize()];
                tmp4d = tmp[0].getCoord();
                for (i = 0; i < tmp[0].getSize(); i += 1) {
                    ptBuf[i].x = tmp4d[i, 0];
                    ptBuf[i].y = tmp4d[i, 1];
                }
                status = ShapeGeneratePolygon(tmp[0].getSize(), 1, null, ptBuf, null, null, tgtShape);
                break;

            // An unrecognized kind leaves tgtShape as it was.
            default:
                break;
        }

        // The return is always 0, even when ShapeGenerateRectangle or ShapeGeneratePolygon fails or the horizon kind is not recognized.
        return 0;
    }

    internal static void ResizeHorizonList(ref SgHorizonList[] horizons, int newSize) {

        // On WinCE a new array is allocated and copied by hand; elsewhere Array.Resize is used. In
        // both cases the caller's reference is replaced. Shrinking keeps the leading entries, so
        // going from 4 to 2 keeps the first two.
        if (System.Environment.OSVersion.Platform == System.PlatformID.WinCE)
        {
            SgHorizonList[] newArray = new SgHorizonList[newSize];
            Array.Copy(horizons, newArray, Math.Min(newSize, horizons.Length));
            horizons = newArray;
        }
        else
        {
            ArrayResizeHorizons(ref horizons, newSize);
        }
    }

    internal static void ArrayResizeHorizons(ref SgHorizonList[] horizons, int newSize) {
        // Array.Resize allocates a new array and copies the overlapping entries into it.
        System.Array.Resize(ref horizons, newSize);
    }

    /// <summary> Build a new shape from the original shape </summary>

    internal static Int32 CleanAreaShape(SgShapeRecord primary, SgShapeRecord newf) {

        Int32 status = 0;
        OVDATA ovData = new OVDATA();

        // Null records or null vertex arrays give -2002.
        if (primary == null || newf == null) {
            return -2002;
        } else if (primary.pt == null || newf.pt == null) {
            return -2002;
        } else if ((primary.entity & 8) == 0) {
            // The test uses bit 8, not low-byte equality, so entity 264 also passes.
            return -2006;
        } else {

            // Determine whether or not the shape is touching
            status = ol(primary);
            // Only -2018 from ol stops the method. Any other status is overwritten by the next
            // call.
            if (-2018 == status) return status;

            // ovData is passed to bi, and its touching field decides which path runs next.
            status = bi(primary, ovData);
            if (status != 0) {
                return status;
            }

            // A shape that is not touching skips the shell-splitting steps. Its shell base is
            // reset before clean_loadshells runs.
            if (ovData.touching == 0) {

                ovData.shellbase = null;

                status = clean_loadshells(ovData);
                if (status != 0) {
                    return status;
                }

                // The non-touching path passes false to clean_findholes; the touching path passes
                // true.
                clean_findholes(ovData, false);
            } else 
            {
                // The touching path runs bk, bo and clean_buildworkspec in order, returning at the
                // first nonzero status.
                status = bk(ovData);
                if (status != 0) {
                    return status;
                }

                status = bo(ovData);
                // If bo succeeds but ishelltop is 0, the method returns 0 without reaching
                // clean_stitchshells, so newf is left as it was.
                if (status != 0 || ovData.ishelltop == 0) {
                    return status;
                }

                status = clean_buildworkspec(ovData);
                if (status != 0) {
                    return status;
                }

                clean_findholes(ovData, true);
            }

            // Both paths end by stitching into newf, and its status is the result.
            status = clean_stitchshells(newf, ovData);

            return status;
        }
    }
}
