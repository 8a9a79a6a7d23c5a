/*
 * Implements buffering, clipping, emptying, equality, relation tests and overlays for
 * SgShapeRecord values, each reporting a status code where 0 is success and negative values are
 * errors. The relation tests return 1 or 0 instead. Most operations check their shapes with
 * sg_IsShape and, for a target, ShapeIsReadOnly, and then run fu on each input, passing any
 * nonzero status straight back. Operations that write a target empty it first. Buffer, clip and
 * symmetric difference then check the result with no; if it fails they clear the target again and
 * turn -2000 or -2008 into -2004. ShapeDifference and ShapeSymmetricalDifference change the
 * callers' entity codes for the length of one sg_Combine call and then restore them, and
 * ShapeIsEqual can write into the callers' z and m arrays.
 */
using SolriRo;

internal partial class Module {
    /// <summary>
    /// Buffers srcShape by distance into tgtShape, which is given room for maxPoints points. A zero
    /// distance goes through gj. Any other distance is converted by nf and tried up to five times,
    /// with the value raised by 50.0 after each retryable failure. If all five tries end that way,
    /// the source's envelope rectangle is buffered instead. The status is returned, and the
    /// source's coordinate reference is copied to the target only when the buffer path succeeds.
    /// </summary>
    internal static int ShapeGenerateBuffer(SgShapeRecord srcShape, double distance, int maxPoints, SgShapeRecord tgtShape) {
        long workFactor = 0;
        int e;
        SgShapeRecord circle = new SgShapeRecord();
        int r;
        // Both shapes must pass sg_IsShape before anything else is read; either failing yields -2001.
        if (sg_IsShape(srcShape) == 0 || sg_IsShape(tgtShape) == 0) {
            r = -2001;
        } else if (maxPoints < 1) {
            r = -2003;
        } else if (ShapeIsReadOnly(tgtShape) != 0) {
            // A read-only target is reported without being emptied.
            r = -2036;
        } else {
            // The target is emptied before the source is checked, so every failure after this
            // point leaves it empty.
            ShapeMakeEmpty(tgtShape);
            e = fu(srcShape);
            if (0 != e) {
                r = e;
            } else {
                // The z and m arrays are dropped before ShapeAllocate is called with 0, 0, so the
                // target is rebuilt with room for x and y only, up to maxPoints points.
                tgtShape.zpt = null;
                tgtShape.mval = null;
                e = ShapeAllocate(tgtShape, maxPoints, 0, 0);
                if (0 != e) {
                    r = e;
                } else {
                    // When ly reports 0, the source is normalized in place and then marked with
                    // lu(srcShape, 1), so the caller's shape is changed. A normalization failure
                    // returns at once, with the target already emptied and allocated, and -2000 is
                    // reported as -2008.
                    if (ly(srcShape) == 0) {
                        e = NormalizeFeature(srcShape);
                        if (0 == e) {
                            lu(srcShape, 1);
                        } else {
                            if (-2000 == e) {
                                e = -2008;
                            }
                            return e;
                        }
                    }
                    // The zero-distance path ends with gj's status and never reaches the
                    // CoordRefTarget call further down.
                    if (distance == 0.0) {
                        e = gj(srcShape, tgtShape);
                        r = e;
                    } else {
                        // nf always receives a non-negative distance, and the sign is put back on
                        // workFactor below. For example, a distance of -3 gives nf the value 3,
                        // and a workFactor of W becomes c = -W.
                        if (distance < 0.0) {
                            e = nf(0.0, srcShape.coord_ref.xyUnits, distance * -1.0, ref workFactor);
                        } else {
                            e = nf(0.0, srcShape.coord_ref.xyUnits, distance, ref workFactor);
                        }
                        if (0 != e) {
                            r = e;
                        } else {
                            double c;
                            if (distance < 0.0) {
                                c = workFactor * -1.0;
                            } else {
                                c = workFactor;
                            }
                            // Each pass buffers with c. A loop that ends by break leaves a below
                            // 5, and that is how the fallback below is skipped.
                            int a = 0;
                            for (; a < 5; a++) {
                                e = BufferFeature(srcShape, c, tgtShape, maxPoints);
                                // A status of -666 or -777 skips every check in this block and
                                // goes straight to the retry step.
                                if (-666 != e && -777 != e) {
                                    // Any other nonzero status, or a successful buffer that
                                    // produced an empty target (entity 0), ends the loop with that
                                    // status.
                                    if (e != 0 || tgtShape.entity == 0) {
                                        break;
                                    }
                                    // A nonzero status from no, other than -2004 or -2000, clears
                                    // the target and stops. -2004 and -2000 fall through to a
                                    // retry.
                                    e = no(tgtShape);
                                    if (e == 0) {
                                        break;
                                    }
                                    if (e != -2004 && e != -2000) {
                                        ShapeMakeEmpty(tgtShape);
                                        break;
                                    }
                                }
                                // The value grows by 50.0 on each retry whatever its sign. A start
                                // of 100 is tried as 100, 150, 200, 250 and 300. A start of -100
                                // is tried as -100, -50, 0, 50 and 100.
                                c += 50.0;
                            }
                            // The fallback runs only when all five passes ended in a retry and the
                            // last status was not -666 or -777. It builds a closed ring of five
                            // points with entity code 8. The corners follow the source envelope
                            // from (minx, miny) to (maxx, miny), (maxx, maxy) and (minx, maxy),
                            // and the ring closes back on the first corner.
                            if (a >= 5 && -666 != e && -777 != e) {
                                circle.pt = new SgSimpleIntPoint[5];
                                circle.numofpts = 5;
                                circle.entity = 8;
                                circle.pt[0].x = srcShape.win.minx;
                                circle.pt[0].y = srcShape.win.miny;
                                circle.pt[1].x = srcShape.win.maxx;
                                circle.pt[1].y = srcShape.win.miny;
                                circle.pt[2].x = srcShape.win.maxx;
                                circle.pt[2].y = srcShape.win.maxy;
                                circle.pt[3].x = srcShape.win.minx;
                                circle.pt[3].y = srcShape.win.maxy;
                                circle.pt[4].x = srcShape.win.minx;
                                circle.pt[4].y = srcShape.win.miny;
                                e = no(circle);
                                if (e == 0) {
                                    // This buffer call uses the raw distance rather than the value
                                    // from nf that the retry loop used.
                                    e = BufferFeature(circle, distance, tgtShape, maxPoints);
                                    if (e == 0) {
                                        e = no(tgtShape);
                                    }
                                    if (0 != e) {
                                        ShapeMakeEmpty(tgtShape);
                                        // A -2000 or -2008 from the fallback is reported as -2004,
                                        // the same mapping used after the target is cleared
                                        // elsewhere in the file.
                                        if (-2000 == e || -2008 == e) {
                                            e = -2004;
                                        }
                                    }
                                } else if (-2000 == e || -2008 == e) {
                                    e = -2004;
                                }
                                // The ring's point array is dropped on every fallback path,
                                // whether it succeeded or not.
                                circle.pt = null;
                            }
                            // On any failure the target keeps the coordinate reference it had
                            // before the call.
                            if (0 == e) {
                                CoordRefTarget(tgtShape.coord_ref, srcShape.coord_ref);
                            }
                            r = e;
                        }
                    }
                }
            }
        }
        return r;
    }
    /// <summary>
    /// Clears shape to empty after the same checks the other routines use: -2001 if sg_IsShape fails, -2036
    /// if ShapeIsReadOnly is nonzero.
    /// </summary>
    internal static int ShapeSetEmpty(SgShapeRecord shape) {
        int e;
        int r = 0;
        if (sg_IsShape(shape) == 0) {
            e = -2001;
        } else if (ShapeIsReadOnly(shape) != 0) {
            e = -2036;
        } else {
            ShapeMakeEmpty(shape);
            // r is still 0 here, so a successful clear returns 0.
            e = r;
        }
        return e;
    }
    /// <summary>
    /// Fills sectdims and rMask from mh once both shapes pass sg_IsShape and fu. mh's status is returned
    /// unchanged.
    /// </summary>
    internal static int ShapeGetIntersectionMatrix(SgShapeRecord primaryShape, SgShapeRecord secondaryShape, int[,] sectdims, ref int rMask) {
        int e;
        int r;
        if (sg_IsShape(primaryShape) == 0 || sg_IsShape(secondaryShape) == 0) {
            r = -2001;
        } else {
            e = fu(primaryShape);
            if (0 != e) {
                r = e;
            } else {
                e = fu(secondaryShape);
                if (0 != e) {
                    r = e;
                } else {
                    // sectdims and rMask are written only on this path. The -2001 and fu failure
                    // returns above leave them as the caller passed them. Every other caller in
                    // this file passes a 3 by 3 array.
                    r = mh(primaryShape, secondaryShape, sectdims, ref rMask);
                }
            }
        }
        return r;
    }
    /// <summary>
    /// Returns 1 when both shapes are equal and 0 otherwise, never an error code. Two shapes that
    /// both fail sg_IsShape, or that are both empty, count as equal.
    /// </summary>
    internal static int ShapeIsEqual(SgShapeRecord primaryShape, SgShapeRecord secondaryShape) {
        int r;
        if (sg_IsShape(primaryShape) == 0 && sg_IsShape(secondaryShape) == 0) {
            // Two shapes that both fail sg_IsShape count as equal, so this test can return 1 for
            // two invalid inputs.
            r = 1;
        } else if (sg_IsShape(primaryShape) == 0 || sg_IsShape(secondaryShape) == 0) {
            r = 0;
        } else if (primaryShape.entity == 0 && secondaryShape.entity == 0) {
            r = 1;
        } else if (primaryShape.entity == 0 || secondaryShape.entity == 0) {
            r = 0;
        } else if (CoordRefIsEqual(primaryShape.coord_ref, secondaryShape.coord_ref) == 0) {
            // Shapes on different coordinate references are unequal even when their points match.
            r = 0;
        } else {
            int b = fu(primaryShape);
            if (0 != b) {
                // A fu failure on either shape counts as unequal; the error code is not passed
                // back.
                r = 0;
            } else {
                b = fu(secondaryShape);
                if (0 != b) {
                    r = 0;
                } else if (primaryShape.entity != secondaryShape.entity || primaryShape.numofpts != secondaryShape.numofpts) {
                    r = 0;
                } else {
                    // g, n, g2 and i are 0 when the array is present and 1 when it is null.
                    // Requiring them to match means both shapes have z (and m) or neither does.
                    // That is what lets the loops below index the secondary's arrays whenever the
                    // primary's are present.
                    int g = null != primaryShape.zpt ? 0 : 1;
                    int a, i, n;
                    if (null == secondaryShape.zpt) {
                        n = 1;
                    } else {
                        n = 0;
                    }
                    if (g != n) {
                        return 0;
                    }
                    int g2 = null != primaryShape.mval ? 0 : 1;
                    if (null == secondaryShape.mval) {
                        i = 1;
                    } else {
                        i = 0;
                    }
                    if (g2 != i) {
                        return 0;
                    }
                    // The envelope and the z and m ranges are compared only when ly is nonzero for
                    // both shapes. Otherwise the point-by-point comparison below settles the
                    // result on its own.
                    if (ly(primaryShape) != 0 && ly(secondaryShape) != 0) {
                        if (primaryShape.win.minx != secondaryShape.win.minx || primaryShape.win.miny != secondaryShape.win.miny || primaryShape.win.maxx != secondaryShape.win.maxx || primaryShape.win.maxy != secondaryShape.win.maxy) {
                            return 0;
                        }
                        if (null != primaryShape.zpt) {
                            if (primaryShape.minz != secondaryShape.minz || primaryShape.maxz != secondaryShape.maxz) {
                                return 0;
                            }
                        }
                        if (null != primaryShape.mval) {
                            if (primaryShape.min_measure != secondaryShape.min_measure || primaryShape.max_measure != secondaryShape.max_measure) {
                                return 0;
                            }
                        }
                    }
                    if (primaryShape.zpt == null && primaryShape.mval == null) {
                        a = 0;
                    } else {
                        a = 1;
                    }
                    // x is 1 when either z or m data exists. Only then can the point fix-up in the
                    // loop below happen.
                    int x = a;
                    for (int o = 0; o < primaryShape.numofpts; o++) {
                        if (primaryShape.pt[o].x != secondaryShape.pt[o].x || primaryShape.pt[o].y != secondaryShape.pt[o].y) {
                            return 0;
                        }
                        // A point at (-1, 0) has its z set to 0 and its m set to -1 in both shapes
                        // before the z and m loops run, so those slots always compare equal. For
                        // example, z values of 5 and 9 at such a point both become 0. These writes
                        // go into the callers' arrays and stay after the call returns.
                        if (x != 0 && primaryShape.pt[o].x == -1L && primaryShape.pt[o].y == 0L) {
                            if (primaryShape.zpt != null) {
                                secondaryShape.zpt[o] = 0;
                                primaryShape.zpt[o] = 0;
                            }
                            if (primaryShape.mval != null) {
                                secondaryShape.mval[o] = -1L;
                                primaryShape.mval[o] = -1L;
                            }
                        }
                    }
                    // The z and m arrays are compared only after every x and y pair has matched,
                    // so an x or y mismatch returns 0 before any z or m value is read.
                    if (null != primaryShape.zpt) {
                        for (int m = 0; m < primaryShape.numofpts; m++) {
                            if (primaryShape.zpt[m] != secondaryShape.zpt[m]) {
                                return 0;
                            }
                        }
                    }
                    if (null != primaryShape.mval) {
                        for (int y = 0; y < primaryShape.numofpts; y++) {
                            if (primaryShape.mval[y] != secondaryShape.mval[y]) {
                                return 0;
                            }
                        }
                    }
                    r = 1;
                }
            }
        }
        return r;
    }
    /// <summary>
    /// Tests whether the two shapes touch, using the relation "G1 TOUCH G2". There is no sg_IsShape
    /// check. The result is 1 or 0, but a fu failure on either shape is returned as its own status.
    /// </summary>
    internal static int ShapeIsTouching(SgShapeRecord primaryShape, SgShapeRecord secondaryShape) {
        int e;
        int r;
        int[,] sectdims = new int[3, 3];
        byte[] work2d = null;
        int intsectMask = 0;
        // These cases give 0 without building a matrix: different coordinate references, an empty
        // shape on either side, or both entity codes with bit 1 set. For example, entity codes 1
        // and 257 are both odd, so the pair returns 0 at once.
        if (CoordRefIsEqual(primaryShape.coord_ref, secondaryShape.coord_ref) == 0 || 0 == primaryShape.entity || 0 == secondaryShape.entity || (primaryShape.entity & 1) != 0 && (secondaryShape.entity & 1) != 0) {
            r = 0;
        } else {
            e = fu(primaryShape);
            if (0 != e) {
                // The fu status is returned as is, so a caller can receive a value other than 0 or
                // 1.
                r = e;
            } else {
                e = fu(secondaryShape);
                if (0 != e) {
                    r = e;
                } else {
                    e = mh(primaryShape, secondaryShape, sectdims, ref intsectMask);
                    if (0 != e) {
                        // An mh failure gives 0 rather than its status, so a failed matrix reads
                        // as "not touching".
                        r = 0;
                    } else {
                        // The relation string is parsed by jw into work2d. TestRelationMatrix then tests it
                        // against the intersection matrix and mask from mh; a TestRelationMatrix result of 1 means
                        // the relation holds.
                        e = jw("G1 TOUCH G2", ref work2d);
                        if (0 != e) {
                            r = 0;
                        } else {
                            e = TestRelationMatrix(primaryShape.entity, secondaryShape.entity, intsectMask, sectdims, work2d);
                            // Any result other than 1, including an error from TestRelationMatrix,
                            // is reduced to 0.
                            r = e != 1 ? 0 : 1;
                        }
                    }
                }
            }
        }
        return r;
    }
    /// <summary>
    /// Within test, using the same steps and return rules as ShapeIsTouching, with the relation "G1 IN G2".
    /// </summary>
    internal static int ShapeIsWithin(SgShapeRecord primaryShape, SgShapeRecord secondaryShape) {
        int e;
        int r;
        int[,] sectdims = new int[3, 3];
        byte[] work2d = null;
        int intsectMask = 0;
        // Unlike ShapeIsTouching, this check has no test on bit 1 of the entity codes, so two odd
        // entity codes still reach the matrix.
        if (CoordRefIsEqual(primaryShape.coord_ref, secondaryShape.coord_ref) == 0 || 0 == primaryShape.entity || 0 == secondaryShape.entity) {
            r = 0;
        } else {
            e = fu(primaryShape);
            if (0 != e) {
                // As in ShapeIsTouching, a fu status comes back unchanged.
                r = e;
            } else {
                e = fu(secondaryShape);
                if (0 != e) {
                    r = e;
                } else {
                    e = mh(primaryShape, secondaryShape, sectdims, ref intsectMask);
                    if (0 != e) {
                        r = 0;
                    } else {
                        e = jw("G1 IN G2", ref work2d);
                        if (0 != e) {
                            r = 0;
                        } else {
                            e = TestRelationMatrix(primaryShape.entity, secondaryShape.entity, intsectMask, sectdims, work2d);
                            // Only a TestRelationMatrix result of exactly 1 gives 1.
                            r = e != 1 ? 0 : 1;
                        }
                    }
                }
            }
        }
        return r;
    }
    /// <summary>
    /// Contains test, the same as ShapeIsWithin but with "G1 CONTAIN G2".
    /// </summary>
    internal static int ShapeIsContaining(SgShapeRecord primaryShape, SgShapeRecord secondaryShape) {
        int e;
        int r;
        int[,] sectdims = new int[3, 3];
        byte[] work2d = null;
        int intsectMask = 0;
        // An empty shape on either side gives 0, so an empty shape never counts as containing or
        // contained.
        if (CoordRefIsEqual(primaryShape.coord_ref, secondaryShape.coord_ref) == 0 || 0 == primaryShape.entity || 0 == secondaryShape.entity) {
            r = 0;
        } else {
            e = fu(primaryShape);
            if (0 != e) {
                // The first fu failure is returned, and the secondary shape is then not checked.
                r = e;
            } else {
                e = fu(secondaryShape);
                if (0 != e) {
                    r = e;
                } else {
                    e = mh(primaryShape, secondaryShape, sectdims, ref intsectMask);
                    if (0 != e) {
                        // Failures from mh and jw both give 0 here, the same answer as a relation
                        // that does not hold.
                        r = 0;
                    } else {
                        e = jw("G1 CONTAIN G2", ref work2d);
                        if (0 != e) {
                            r = 0;
                        } else {
                            e = TestRelationMatrix(primaryShape.entity, secondaryShape.entity, intsectMask, sectdims, work2d);
                            r = e != 1 ? 0 : 1;
                        }
                    }
                }
            }
        }
        return r;
    }
    /// <summary>
    /// Crosses test, the same as ShapeIsWithin but with "G1 CROSS G2".
    /// </summary>
    internal static int ShapeIsCrossing(SgShapeRecord primaryShape, SgShapeRecord secondaryShape) {
        int e;
        int r;
        int[,] sectdims = new int[3, 3];
        byte[] work2d = null;
        int intsectMask = 0;
        // Shapes with different coordinate references are never reported as crossing.
        if (CoordRefIsEqual(primaryShape.coord_ref, secondaryShape.coord_ref) == 0 || 0 == primaryShape.entity || 0 == secondaryShape.entity) {
            r = 0;
        } else {
            e = fu(primaryShape);
            if (0 != e) {
                r = e;
            } else {
                e = fu(secondaryShape);
                if (0 != e) {
                    r = e;
                } else {
                    e = mh(primaryShape, secondaryShape, sectdims, ref intsectMask);
                    if (0 != e) {
                        r = 0;
                    } else {
                        e = jw("G1 CROSS G2", ref work2d);
                        if (0 != e) {
                            r = 0;
                        } else {
                            e = TestRelationMatrix(primaryShape.entity, secondaryShape.entity, intsectMask, sectdims, work2d);
                            // Errors from TestRelationMatrix are reduced to 0, as in the other
                            // single-relation tests.
                            r = e != 1 ? 0 : 1;
                        }
                    }
                }
            }
        }
        return r;
    }
    /// <summary>
    /// Overlaps test, the same as ShapeIsWithin but with "G1 OVERLAP G2".
    /// </summary>
    internal static int ShapeIsOverlapping(SgShapeRecord primaryShape, SgShapeRecord secondaryShape) {
        int e;
        int r;
        int[,] sectdims = new int[3, 3];
        byte[] work2d = null;
        int intsectMask = 0;
        // The early checks match ShapeIsWithin's, so an empty input gives 0 before fu runs.
        if (CoordRefIsEqual(primaryShape.coord_ref, secondaryShape.coord_ref) == 0 || 0 == primaryShape.entity || 0 == secondaryShape.entity) {
            r = 0;
        } else {
            e = fu(primaryShape);
            if (0 != e) {
                r = e;
            } else {
                e = fu(secondaryShape);
                if (0 != e) {
                    r = e;
                } else {
                    e = mh(primaryShape, secondaryShape, sectdims, ref intsectMask);
                    if (0 != e) {
                        r = 0;
                    } else {
                        e = jw("G1 OVERLAP G2", ref work2d);
                        if (0 != e) {
                            r = 0;
                        } else {
                            e = TestRelationMatrix(primaryShape.entity, secondaryShape.entity, intsectMask, sectdims, work2d);
                            // A result of 1 from TestRelationMatrix gives 1, and any other result
                            // gives 0.
                            r = e != 1 ? 0 : 1;
                        }
                    }
                }
            }
        }
        return r;
    }
    /// <summary>
    /// Disjoint test, the same as ShapeIsWithin. Two empty shapes give 0 here, not 1.
    /// </summary>
    internal static int ShapeIsDisjoint(SgShapeRecord primaryShape, SgShapeRecord secondaryShape) {
        int e;
        int r;
        int[,] sectdims = new int[3, 3];
        byte[] work2d = null;
        int intsectMask = 0;
        // Different coordinate references also give 0, so shapes that cannot be compared are not
        // reported as disjoint.
        if (CoordRefIsEqual(primaryShape.coord_ref, secondaryShape.coord_ref) == 0 || 0 == primaryShape.entity || 0 == secondaryShape.entity) {
            r = 0;
        } else {
            e = fu(primaryShape);
            if (0 != e) {
                r = e;
            } else {
                e = fu(secondaryShape);
                if (0 != e) {
                    r = e;
                } else {
                    e = mh(primaryShape, secondaryShape, sectdims, ref intsectMask);
                    if (0 != e) {
                        r = 0;
                    } else {
                        // Apart from the relation string, the steps match the other tests, so a
                        // failure in mh or jw also gives 0.
                        e = jw("G1 DISJOINT G2", ref work2d);
                        if (0 != e) {
                            r = 0;
                        } else {
                            e = TestRelationMatrix(primaryShape.entity, secondaryShape.entity, intsectMask, sectdims, work2d);
                            r = e != 1 ? 0 : 1;
                        }
                    }
                }
            }
        }
        return r;
    }
    /// <summary>
    /// Tests a caller-supplied relation string. It returns a status code and puts the truth value
    /// in rbRelationResult, which is written only when TestHybridRelation or TestRelationMatrix returns 0 or 1.
    /// </summary>
    internal static int ShapeRelation(SgShapeRecord primaryShape, SgShapeRecord secondaryShape, int bStrict2D, string relationString, ref int rbRelationResult) {
        byte[] work2d = null;
        int intsectMask = 0;
        int r;
        int e;
        int[,] sectdims;
        int v;
        SgsHybridRelation hybridSectdims = new SgsHybridRelation();
        sectdims = new int[3, 3];
        // The -2001 and -2020 failures are returned as statuses and leave rbRelationResult
        // untouched.
        if (sg_IsShape(primaryShape) == 0 || sg_IsShape(secondaryShape) == 0) {
            r = -2001;
        } else if (CoordRefIsEqual(primaryShape.coord_ref, secondaryShape.coord_ref) == 0) {
            r = -2020;
        } else {
            e = fu(primaryShape);
            if (0 != e) {
                r = e;
            } else {
                e = fu(secondaryShape);
                if (0 != e) {
                    r = e;
                } else {
                    // The hybrid path through mg and TestHybridRelation is used only when strict 2D is asked for,
                    // a z array is present on either shape, and the combined entity codes have bit
                    // 2 or bit 4 set. Every other case uses the plain matrix from mh.
                    if (bStrict2D != 0 && ((primaryShape.entity | secondaryShape.entity) & 6) != 0 && (primaryShape.zpt != null || secondaryShape.zpt != null)) {
                        // ignoreZm is 0 only on the hybrid path. For example, with bStrict2D 1,
                        // entity codes 2 and 8 give (2 | 8) & 6 = 2, so the hybrid path is used
                        // when either shape has z values. Codes 1 and 8 give 0 and use mh.
                        v = 0;
                    } else {
                        v = 1;
                    }
                    int ignoreZm = v;
                    e = ignoreZm == 0 ? mg(primaryShape, secondaryShape, hybridSectdims) : mh(primaryShape, secondaryShape, sectdims, ref intsectMask);
                    if (0 != e) {
                        r = e;
                    } else {
                        // Unlike the fixed-relation tests, a jw failure here is returned as a
                        // status instead of being read as "false".
                        e = jw(relationString, ref work2d);
                        if (0 != e) {
                            r = e;
                        } else {
                            e = ignoreZm == 0 ? TestHybridRelation(primaryShape.entity, secondaryShape.entity, hybridSectdims, work2d) : TestRelationMatrix(primaryShape.entity, secondaryShape.entity, intsectMask, sectdims, work2d);
                            // Any TestRelationMatrix or TestHybridRelation result other than 0 or 1 is passed back as an error,
                            // and rbRelationResult is left untouched.
                            if (e == 1 || e == 0) {
                                rbRelationResult = e;
                                e = 0;
                            }
                            r = e;
                        }
                    }
                }
            }
        }
        return r;
    }
    /// <summary>
    /// Clips srcShape to the rectangle extent and writes the part inside into tgtShape. The clip
    /// routine is chosen by the source's entity code. A source that is empty or whose envelope lies
    /// wholly outside the rectangle gives 0 with an empty target. Like the buffer, the routine can
    /// normalize the source in place first.
    /// </summary>
    internal static int ShapeClip(SgShapeRecord srcShape, ref SgShapeEnvelope extent, SgShapeRecord tgtShape) {
        int e;
        int r;
        if (sg_IsShape(srcShape) == 0 || sg_IsShape(tgtShape) == 0) {
            r = -2001;
        } else if (extent.minx > extent.maxx || extent.miny > extent.maxy) {
            // An extent is rejected only when a minimum is greater than its maximum. Equal bounds,
            // such as minx = maxx = 5, pass this check.
            r = -2022;
        } else if (ShapeIsReadOnly(tgtShape) != 0) {
            r = -2036;
        } else {
            // The target takes the source coordinate reference before being cleared. This is
            // unlike ShapeGenerateBuffer, which copies it only on success.
            CoordRefTarget(tgtShape.coord_ref, srcShape.coord_ref);
            ShapeMakeEmpty(tgtShape);
            e = fu(srcShape);
            if (0 != e) {
                r = e;
            } else {
                // Normalization works as in ShapeGenerateBuffer. The source is changed in place,
                // and a failure returns with -2000 reported as -2008, after the target has already
                // been given the coordinate reference and emptied.
                if (ly(srcShape) == 0) {
                    e = NormalizeFeature(srcShape);
                    if (0 == e) {
                        lu(srcShape, 1);
                    } else {
                        if (-2000 == e) {
                            e = -2008;
                        }
                        return e;
                    }
                }
                SgShapeRecord shape;
                e = ShapeCreate(srcShape.coord_ref, out shape);
                if (0 != e) {
                    r = e;
                } else {
                    // The extent is turned into a shape by ShapeGenerateRectangle so its envelope can be compared with
                    // the source's. If ShapeGenerateRectangle fails, that shape is released with gi.
                    e = ShapeGenerateRectangle(ref extent, shape);
                    if (0 != e) {
                        gi(shape);
                        r = e;
                    } else if (0 == srcShape.entity || srcShape.win.maxx < shape.win.minx || srcShape.win.maxy < shape.win.miny || srcShape.win.minx > shape.win.maxx || srcShape.win.miny > shape.win.maxy) {
                        r = 0;
                    } else {
                        // Codes 1 and 257 are clipped against the rectangle's envelope. Codes 2,
                        // 4, 258 and 260 are clipped with sg_ClipFeature against the rectangle
                        // shape. Codes 8 and 264 go through sg_ClipCommonArea.
                        switch (srcShape.entity) {
                        case 1:
                        case 257:
                            e = sg_ClipByEnvelope(srcShape, ref shape.win, tgtShape);
                            break;
                        case 2:
                        case 4:
                        case 258:
                        case 260:
                            e = sg_ClipFeature(srcShape, shape, tgtShape);
                            break;
                        case 8:
                        case 264:
                            e = sg_ClipCommonArea(srcShape, shape, tgtShape);
                            break;
                        default:
                            // Any other entity code returns -2006 at once. The target has already
                            // been emptied and given the source's coordinate reference.
                            return -2006;
                        }
                        if (0 == e) {
                            // A successful clip is checked with no. A rejected result is cleared,
                            // and -2000 or -2008 are reported as -2004.
                            e = no(tgtShape);
                            if (0 != e) {
                                ShapeMakeEmpty(tgtShape);
                                if (-2000 == e || -2008 == e) {
                                    e = -2004;
                                }
                            }
                        }
                        r = e;
                    }
                }
            }
        }
        return r;
    }
    /// <summary>
    /// Runs the sg_Combine overlay in mode 2 into two fresh shapes. The input shapes and pResultShapes are
    /// returned as sg_Combine leaves them; newgeom0 and newgeom1 stay local.
    /// </summary>
    internal static int ShapeIntersect(SgShapeRecord primaryShape, SgShapeRecord secondaryShape, out SgShapeRecord[] pResultShapes) {
        int e;
        int r;
        // pResultShapes is set to null before any check, so it is null on every early return.
        pResultShapes = null;
        // Only the primary shape is checked with sg_IsShape here; the secondary goes straight to fu.
        if (sg_IsShape(primaryShape) == 0) {
            r = -2001;
        } else {
            e = fu(primaryShape);
            if (0 != e) {
                r = e;
            } else {
                e = fu(secondaryShape);
                if (0 != e) {
                    r = e;
                } else {
                    SgShapeRecord newgeom0;
                    e = ShapeCreate(primaryShape.coord_ref, out newgeom0);
                    if (0 != e) {
                        r = e;
                    } else {
                        SgShapeRecord newgeom1;
                        e = ShapeCreate(primaryShape.coord_ref, out newgeom1);
                        if (0 != e) {
                            gi(newgeom0);
                            r = e;
                        } else {
                            // Mode 2 is passed, with newgeom0 as the third argument and newgeom1
                            // as the fifth. ShapeSymmetricalDifference passes its two fresh shapes
                            // the other way round.
                            e = sg_Combine(primaryShape, secondaryShape, newgeom0, ref pResultShapes, newgeom1, 2);
                            r = e;
                        }
                    }
                }
            }
        }
        return r;
    }
    /// <summary>
    /// Overlay of the two shapes into tgtShape through sg_Combine in mode 1. An empty primary gives an
    /// empty result, and an empty secondary copies the primary through sg_CopyShape.
    /// </summary>
    internal static int ShapeDifference(SgShapeRecord primaryShape, SgShapeRecord secondaryShape, SgShapeRecord tgtShape) {
        SgShapeRecord[] pResultShapes = null;
        int e;
        int r;
        int primaryShapeOriginallyClosedPath = 0;
        int secondaryShapeOriginallyClosedPath = 0;
        // The target must pass sg_IsShape as well as both inputs, and a read-only target is
        // refused before either input goes through fu.
        if (sg_IsShape(primaryShape) == 0 || sg_IsShape(secondaryShape) == 0 || sg_IsShape(tgtShape) == 0) {
            r = -2001;
        } else if (ShapeIsReadOnly(tgtShape) != 0) {
            r = -2036;
        } else {
            e = fu(primaryShape);
            if (0 != e) {
                r = e;
            } else {
                e = fu(secondaryShape);
                if (0 != e) {
                    r = e;
                } else {
                    // The target takes the primary's coordinate reference and is emptied before
                    // the empty-input cases are handled, so both of those cases write into a
                    // cleared target.
                    CoordRefTarget(tgtShape.coord_ref, primaryShape.coord_ref);
                    ShapeMakeEmpty(tgtShape);
                    if (primaryShape.entity == 0) {
                        // ShapeSetEmpty repeats the checks that have already passed and clears the
                        // shape again, so it returns 0 here.
                        e = ShapeSetEmpty(tgtShape);
                        r = e;
                    } else if (secondaryShape.entity == 0) {
                        // Subtracting an empty shape leaves the primary, so it is copied unchanged
                        // and no overlay runs.
                        e = sg_CopyShape(primaryShape, tgtShape);
                        r = e;
                    } else {
                        // Codes are compared on their low 8 bits. A mix is accepted only when
                        // those bits OR to 6, that is 2 with 4. For example, 258 and 4 give 2 | 4
                        // = 6. The secondary has bit 4 and becomes 4 ^ 6 = 2, while higher bits
                        // such as 256 are left alone by XOR 6.
                        if ((primaryShape.entity & 255) != (secondaryShape.entity & 255)) {
                            if ((primaryShape.entity & 255 | secondaryShape.entity & 255) != 6) {
                                return -2007;
                            }
                            // The shape with bit 4 is switched to the other type by XOR 6, so sg_Combine
                            // sees two shapes of the same kind. The flag records which one was
                            // changed so it can be restored.
                            if ((primaryShape.entity & 4) != 0) {
                                primaryShapeOriginallyClosedPath = 1;
                                primaryShape.entity = primaryShape.entity ^ 6;
                            } else {
                                secondaryShapeOriginallyClosedPath = 1;
                                secondaryShape.entity = secondaryShape.entity ^ 6;
                            }
                        }
                        SgShapeRecord hintShape;
                        // hintShape is passed as sg_Combine's fifth argument with mode 1. If it
                        // cannot be created, the status is returned with the entity codes already
                        // switched, because the restore below is reached only after sg_Combine.
                        e = ShapeCreate(primaryShape.coord_ref, out hintShape);
                        if (0 != e) {
                            r = e;
                        } else {
                            e = sg_Combine(primaryShape, secondaryShape, tgtShape, ref pResultShapes, hintShape, 1);
                            // The caller's entity code is restored once sg_Combine returns, whatever sg_Combine's
                            // status. The early -2007 return above happens before any change is
                            // made.
                            if (primaryShapeOriginallyClosedPath != 0) {
                                primaryShape.entity = primaryShape.entity ^ 6;
                            } else if (secondaryShapeOriginallyClosedPath != 0) {
                                secondaryShape.entity = secondaryShape.entity ^ 6;
                            }
                            r = e;
                        }
                    }
                }
            }
        }
        return r;
    }
    /// <summary>
    /// Overlay that runs sg_Combine in mode 2 and then merges both parts into tgtShape. If exactly one
    /// shape is empty, the other is copied unchanged.
    /// </summary>
    internal static int ShapeSymmetricalDifference(SgShapeRecord primaryShape, SgShapeRecord secondaryShape, SgShapeRecord tgtShape) {
        SgShapeRecord[] pResultShapes = null;
        int e, r;
        SgShapeRecord newgeom0;
        int primaryShapeOriginallyClosedPath = 0;
        SgShapeRecord newgeom1;
        int secondaryShapeOriginallyClosedPath = 0;
        if (sg_IsShape(primaryShape) == 0 || sg_IsShape(secondaryShape) == 0 || sg_IsShape(tgtShape) == 0) {
            r = -2001;
        } else if (ShapeIsReadOnly(tgtShape) != 0) {
            r = -2036;
        } else {
            e = fu(primaryShape);
            if (0 != e) {
                r = e;
            } else {
                e = fu(secondaryShape);
                if (0 != e) {
                    r = e;
                } else {
                    CoordRefTarget(tgtShape.coord_ref, primaryShape.coord_ref);
                    ShapeMakeEmpty(tgtShape);
                    // Only when exactly one input is empty is a copy made. When both are empty, or
                    // both have points, the code goes on to the overlay below.
                    if (primaryShape.entity == 0 && secondaryShape.entity != 0) {
                        e = sg_CopyShape(secondaryShape, tgtShape);
                        r = e;
                    } else if (primaryShape.entity != 0 && secondaryShape.entity == 0) {
                        e = sg_CopyShape(primaryShape, tgtShape);
                        r = e;
                    } else {
                        if ((primaryShape.entity & 255) != (secondaryShape.entity & 255)) {
                            if ((primaryShape.entity & 255 | secondaryShape.entity & 255) != 6) {
                                return -2007;
                            }
                            // This is the same 2 and 4 switch as in ShapeDifference. The shape
                            // with bit 4 is the one changed, and its flag is set so the code can
                            // be switched back.
                            if ((primaryShape.entity & 4) != 0) {
                                primaryShapeOriginallyClosedPath = 1;
                                primaryShape.entity = primaryShape.entity ^ 6;
                            } else {
                                secondaryShapeOriginallyClosedPath = 1;
                                secondaryShape.entity = secondaryShape.entity ^ 6;
                            }
                        }
                        // newgeom1 is created before newgeom0, and if the second creation fails,
                        // newgeom1 is released with gi. In this case the status is returned with
                        // the entity codes still switched, because the restore below is reached
                        // only after sg_Combine.
                        e = ShapeCreate(primaryShape.coord_ref, out newgeom1);
                        if (0 != e) {
                            r = e;
                        } else {
                            e = ShapeCreate(primaryShape.coord_ref, out newgeom0);
                            if (0 != e) {
                                gi(newgeom1);
                                r = e;
                            } else {
                                // After sg_Combine, newgeom1 and newgeom0 hold the two parts of the
                                // result, and either may be empty.
                                e = sg_Combine(primaryShape, secondaryShape, newgeom1, ref pResultShapes, newgeom0, 2);
                                // The entity codes are restored before sg_Combine's status is
                                // checked, so a failed overlay also gives the callers back their
                                // original codes.
                                if (primaryShapeOriginallyClosedPath != 0) {
                                    primaryShape.entity = primaryShape.entity ^ 6;
                                } else if (secondaryShapeOriginallyClosedPath != 0) {
                                    secondaryShape.entity = secondaryShape.entity ^ 6;
                                }
                                if (0 != e) {
                                    r = e;
                                } else {
                                    // The non-empty part goes into the target through sg_CopyShape. When
                                    // both parts have points, newgeom0 is added with mi and the
                                    // merged shape is checked with no. On rejection the target is
                                    // cleared, and -2000 or -2008 become -2004.
                                    if (newgeom1.numofpts > 0) {
                                        e = sg_CopyShape(newgeom1, tgtShape);
                                        if (0 != e) {
                                            // A copy failure returns at once, leaving whatever the
                                            // copy left in the target.
                                            return e;
                                        }
                                        if (newgeom0.numofpts > 0) {
                                            e = mi(newgeom0, tgtShape);
                                            if (0 != e) {
                                                ShapeMakeEmpty(tgtShape);
                                                return e;
                                            }
                                            e = no(tgtShape);
                                            if (0 != e) {
                                                ShapeMakeEmpty(tgtShape);
                                                if (-2000 == e || -2008 == e) {
                                                    e = -2004;
                                                }
                                                return e;
                                            }
                                        }
                                    } else if (newgeom0.numofpts > 0) {
                                        e = sg_CopyShape(newgeom0, tgtShape);
                                        if (0 != e) {
                                            return e;
                                        }
                                    }
                                    // When both parts are empty, neither copy runs. e is still 0
                                    // from sg_Combine and the target keeps the empty state it was
                                    // given after the coordinate reference was copied, so the call
                                    // succeeds with an empty result.
                                    r = e;
                                }
                            }
                        }
                    }
                }
            }
        }
        return r;
    }
}
