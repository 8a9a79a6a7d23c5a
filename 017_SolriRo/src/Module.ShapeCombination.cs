internal partial class Module {
    /// <summary>Replacement for sg035_xFeature()</summary>
    internal static int ShapeUnion(SolriRo.SgShapeRecord primaryShape, SolriRo.SgShapeRecord secondaryShape, SolriRo.SgShapeRecord resultShape) {
        // i and j are reused: they hold the Z and M flags passed to ShapeAllocate in the point and
        // area branches, and i later serves as the loop index over the remainder pieces.
        int i, j, err;
        // Set to 1 when one input has base kind 2 and the other base kind 4, since 2 | 4 == 6. The
        // area branch reuses it to record that the primary shape was relabelled.
        int pointFlag = 0;
        // Set only in the area branch, and only when the secondary shape, not the primary, is the
        // one relabelled from kind 4.
        int secondaryPointFlag = 0;
        SolriRo.SgShapeRecord pFeature;
        SolriRo.SgShapeRecord pResult;
        // Filled by sg_CommonSplits through its ref argument. It stays null when sg_Combine
        // returns before its switch, and the merge loop below allows for that.
        SolriRo.SgShapeRecord[] ppRemainder = null;
        // Both inputs and the output must carry the live marker before anything else runs, so a
        // stale or null record yields -2001 before the read-only check.
        if (0 == sg_IsShape(primaryShape) || 0 == sg_IsShape(secondaryShape) || 0 == sg_IsShape(resultShape)) {
            return -2001;
        }
        if (0 != ShapeIsReadOnly(resultShape)) {
            return -2036;
        }
        // fu runs on both inputs before the result is emptied, so a failure here returns its code
        // unchanged and leaves resultShape untouched.
        err = fu(primaryShape);
        if (0 != err) {
            return err;
        }
        err = fu(secondaryShape);
        if (0 != err) {
            return err;
        }
        // The result is emptied before any branch. Every later early return, including -2020 and
        // -2007, therefore leaves an empty resultShape rather than old content.
        ShapeMakeEmpty(resultShape);
        // An entity of 0 marks an empty input. When only one side is empty, the union is a copy of
        // the other side, using that side's coordinate reference.
        if (0 == primaryShape.entity && 0 != secondaryShape.entity) {
            CoordRefTarget(resultShape.coord_ref, secondaryShape.coord_ref);
            err = sg_CopyShape(secondaryShape, resultShape);
        } else if (0 != primaryShape.entity && 0 == secondaryShape.entity) {
            CoordRefTarget(resultShape.coord_ref, primaryShape.coord_ref);
            err = sg_CopyShape(primaryShape, resultShape);
        } else {
            // This runs when both inputs are non-empty or both are empty. With both empty the
            // masks match, no case in the switch is taken, and err keeps fu's 0, so the empty
            // result is returned with success.
            if (0 == CoordRefIsEqual(primaryShape.coord_ref, secondaryShape.coord_ref)) {
                return -2020;
            }
            // The low byte is the base kind, and bit 0x100 is kept separately, as in 257 versus 1.
            // Example: kinds 4 and 258 give 4 | 2 == 6, so mixed kinds 2 and 4 are allowed, while
            // kinds 1 and 2 give 3 and fail with -2007.
            if (((0xFF & primaryShape.entity) | (0xFF & secondaryShape.entity)) == 6) {
                pointFlag = 1;
            } else if ((0xFF & primaryShape.entity) != (0xFF & secondaryShape.entity)) {
                return -2007;
            }
            CoordRefTarget(resultShape.coord_ref, primaryShape.coord_ref);
            // The switch uses the full entity, so each flagged value (257, 258, 260, 264) is
            // listed beside its base value.
            switch (primaryShape.entity) {
                case 1:
                case 257:
                    // For the kind 1 branch, Z values are kept only when both inputs have them.
                    // The same rule applies to M values below.
                    if ((primaryShape.zpt == null) || (secondaryShape.zpt == null)) {
                        i = 0;
                        resultShape.zpt = null;
                    } else {
                        i = 1;
                    }
                    if ((primaryShape.mval == null) || (secondaryShape.mval == null)) {
                        j = 0;
                        resultShape.mval = null;
                    } else {
                        j = 1;
                    }
                    // Capacity is the sum of both point counts, which is enough when no point is
                    // shared. Example: 3 and 5 points reserve 8.
                    err = ShapeAllocate(resultShape, primaryShape.numofpts + secondaryShape.numofpts, i, j);
                    if (0 != err) {
                        ShapeMakeEmpty(resultShape);
                        return err;
                    }
                    // On failure the result is emptied again, so a partly merged point set is
                    // never returned.
                    err = MergePointFeatures(primaryShape, secondaryShape, resultShape);
                    if (0 != err) {
                        ShapeMakeEmpty(resultShape);
                        return err;
                    }
                    break;
                case 2:
                case 4:
                case 258:
                case 260:
                    // pFeature and pResult are scratch shapes in the primary's coordinate
                    // reference. sg_CommonSplits fills them as the primary and secondary
                    // remainders.
                    err = ShapeCreate(primaryShape.coord_ref, out pFeature);
                    if (0 != err) {
                        return err;
                    }
                    // If this second creation fails, the first scratch shape is handed to gi
                    // before returning.
                    err = ShapeCreate(primaryShape.coord_ref, out pResult);
                    if (0 != err) {
                        gi(pFeature);
                        return err;
                    }
                    // pointFlag is cleared here and set again only if the primary is relabelled.
                    // Afterwards it means "primary relabelled" rather than "mixed kinds".
                    if (0 != pointFlag) {
                        pointFlag = 0;
                        // The shape whose base kind is 4 is temporarily relabelled as 2 (or 258
                        // with the high flag), so sg_CommonSplits sees two shapes of the same kind. The high
                        // flag is kept by choosing 258 when the original was 260.
                        if ((0xFF & primaryShape.entity) == 4) {
                            pointFlag = 1;
                            if (primaryShape.entity == 4) {
                                primaryShape.entity = 2;
                            } else {
                                primaryShape.entity = 258;
                            }
                        } else if ((0xFF & secondaryShape.entity) == 4) {
                            secondaryPointFlag = 1;
                            if (secondaryShape.entity == 4) {
                                secondaryShape.entity = 2;
                            } else {
                                secondaryShape.entity = 258;
                            }
                        }
                    }
                    // The shared pieces come back in ppRemainder, the part of the primary outside
                    // the secondary in pFeature, and the part of the secondary outside the primary
                    // in pResult.
                    err = sg_CommonSplits(primaryShape, secondaryShape, pFeature, ref ppRemainder, pResult);
                    // The relabelling is undone right after sg_CommonSplits and before err is checked, so
                    // callers get their shapes back with the original entity values even when sg_CommonSplits
                    // fails.
                    if (0 != pointFlag) {
                        // Relabelling turned 4 into 2 and 260 into 258. Example: a primary of 260
                        // becomes 258, which is not 2, so it is restored to 260.
                        if (primaryShape.entity == 2) {
                            primaryShape.entity = 4;
                        } else {
                            primaryShape.entity = 260;
                        }
                    } else if (0 != secondaryPointFlag) {
                        if (secondaryShape.entity == 2) {
                            secondaryShape.entity = 4;
                        } else {
                            secondaryShape.entity = 260;
                        }
                    }

                    // On this failure path pFeature and pResult are returned without being passed
                    // to gi, unlike the failure after the second ShapeCreate call.
                    if (0 != err) {
                        return err;
                    }
                    // The union is assembled in this order: the primary's own part, then the
                    // shared pieces, then the secondary's own part.
                    err = sg_CopyShape(pFeature, resultShape);
                    if (0 != err) {
                        ShapeMakeEmpty(resultShape);
                        return err;
                    }
                    // Only remainder pieces whose base kind is 2 or 4 are merged in. The first
                    // piece is copied with sg_CopyShape because resultShape is still empty; later pieces are
                    // appended with mi.
                    for (i = 0; (ppRemainder != null) && (i < ppRemainder.Length); ++i) {
                        if ((2 == (ppRemainder[i].entity & 0xFF)) || (4 == (ppRemainder[i].entity & 0xFF))) {
                            if (resultShape.numofpts > 0) {
                                err = mi(ppRemainder[i], resultShape);
                            } else {
                                err = sg_CopyShape(ppRemainder[i], resultShape);
                            }
                            if (0 != err) {
                                ShapeMakeEmpty(resultShape);
                                return err;
                            }
                        }
                    }
                    // If neither the primary remainder nor any shared piece added points,
                    // resultShape is still empty, so pResult is copied in rather than passed to
                    // mi.
                    if (resultShape.numofpts > 0) {
                        err = mi(pResult, resultShape);
                    } else {
                        err = sg_CopyShape(pResult, resultShape);
                    }
                    if (0 != err) {
                        ShapeMakeEmpty(resultShape);
                        return err;
                    }
                    break;
                case 8:
                case 264:
                    // For the kind 8 branch, Z values are kept when either input has them, unlike
                    // the both-required rule of the point branch. M values follow the same either
                    // rule.
                    if ((null == primaryShape.zpt) && (null == secondaryShape.zpt)) {
                        i = 0;
                        resultShape.zpt = null;
                    } else {
                        i = 1;
                    }
                    if ((null == primaryShape.mval) && (null == secondaryShape.mval)) {
                        j = 0;
                        resultShape.mval = null;
                    } else {
                        j = 1;
                    }
                    // Capacity is twice the combined point count. Example: 10 and 6 points reserve
                    // 32.
                    err = ShapeAllocate(resultShape, (primaryShape.numofpts + secondaryShape.numofpts) * 2, i, j);
                    if (0 != err) {
                        ShapeMakeEmpty(resultShape);
                        return err;
                    }
                    // Shapes not yet flagged by ly are passed through NormalizeFeature first and then flagged
                    // with lu, so en only receives shapes that have been through NormalizeFeature.
                    if (0 == ly(primaryShape)) {
                        err = NormalizeFeature(primaryShape);
                        if (0 == err) {
                            lu(primaryShape, 1);
                        } else {
                            return err;
                        }
                    }
                    if (0 == ly(secondaryShape)) {
                        err = NormalizeFeature(secondaryShape);
                        if (0 == err) {
                            lu(secondaryShape, 1);
                        } else {
                            return err;
                        }
                    }
                    // Both inputs have been through NormalizeFeature by this point. An error from
                    // en empties the result before returning.
                    err = en(primaryShape, secondaryShape, resultShape);

                    if (0 != err) {
                        ShapeMakeEmpty(resultShape);
                        return err;
                    }
                    break;
            }

            // The target is set again because sg_CopyShape may have pointed resultShape's
            // reference at a remainder's reference during the merges.
            CoordRefTarget(resultShape.coord_ref, primaryShape.coord_ref);
        }

        // err holds the status of the last step taken: a copy in the one-empty branches, or the
        // last merge in the switch.
        return err;
    }
    /// <summary>Replacement for sg035_xCommonSplits()</summary>
    internal static int sg_CommonSplits(SolriRo.SgShapeRecord primaryShape, SolriRo.SgShapeRecord secondaryShape, SolriRo.SgShapeRecord primaryRemainder, ref SolriRo.SgShapeRecord[] commonShapes, SolriRo.SgShapeRecord secondaryRemainder) {
        // The mask value 7 is passed unchanged as the wanted argument of sg_Combine.
        int mask = 7;

        return Module.sg_Combine(primaryShape, secondaryShape, primaryRemainder, ref commonShapes, secondaryRemainder, mask);
    }
    /// <summary>Replacement for sg035_Combo()</summary>
    internal static int sg_Combine(SolriRo.SgShapeRecord primaryShape, SolriRo.SgShapeRecord secondaryShape, SolriRo.SgShapeRecord primaryRemainder, ref SolriRo.SgShapeRecord[] commonShapes, SolriRo.SgShapeRecord secondaryRemainder, int wanted) {
        int err;
        // combination is filled by mj from the two entity values and selects one of nine handlers
        // below.
        SolriRo.SgShapeCombinationType combination = default(SolriRo.SgShapeCombinationType);
        // The inputs and both remainders must all be live shapes. commonShapes is not checked
        // because it is an output and gets replaced.
        if ((0 == Module.sg_IsShape(primaryShape)) || (0 == Module.sg_IsShape(secondaryShape)) || (0 == Module.sg_IsShape(primaryRemainder)) || (0 == Module.sg_IsShape(secondaryRemainder))) {
            return -2001;
        }
        // Only the two remainders are checked for read-only, since they are the only shapes
        // written in place.
        if ((0 != Module.ShapeIsReadOnly(primaryRemainder)) || (0 != Module.ShapeIsReadOnly(secondaryRemainder))) {
            return -2036;
        }
        // commonShapes is cleared only after the validity and read-only checks, so those two
        // failures leave the caller's array unchanged.
        commonShapes = null;
        // When either input is empty, the result is success with no common shapes, and the
        // remainders keep whatever they held.
        if ((0 == primaryShape.entity) || (0 == secondaryShape.entity)) {
            return 0;
        }
        if (0 == CoordRefIsEqual(primaryShape.coord_ref, secondaryShape.coord_ref)) {
            return -2020;
        }
        // fu and the normalization below modify the inputs themselves, so the input shapes may
        // change even when this method later fails.
        err = fu(primaryShape);
        if (0 != err) {
            return err;
        }
        err = fu(secondaryShape);
        if (0 != err) {
            return err;
        }
        if (0 == ly(primaryShape)) {
            err = NormalizeFeature(primaryShape);
            if (0 == err) {
                lu(primaryShape, 1);
            } else {
                return err;
            }
        }
        if (0 == ly(secondaryShape)) {
            err = NormalizeFeature(secondaryShape);
            if (0 == err) {
                // Both shapes are marked with lu(...,1) after a successful NormalizeFeature, so shapes already
                // passing ly are not re-processed on later calls.
                lu(secondaryShape, 1);
            } else {
                return err;
            }
        }

        CoordRefTarget(primaryRemainder.coord_ref, primaryShape.coord_ref);
        // Both remainders take the primary shape's reference. The two references were already
        // checked as compatible by CoordRefIsEqual.
        CoordRefTarget(secondaryRemainder.coord_ref, primaryShape.coord_ref);
        // A failure from mj is reported as -2004 and mj's own code is dropped, so every
        // unsupported pair of kinds gives the same code.
        err = mj(primaryShape.entity, secondaryShape.entity, ref combination);
        if (0 != err) {
            return -2004;
        }
        switch (combination) {
            case SolriRo.SgShapeCombinationType.eSgPointPoint:
                err = sg_CombinePointPoint(primaryShape, secondaryShape, primaryRemainder, ref commonShapes, secondaryRemainder);
                break;
            case SolriRo.SgShapeCombinationType.eSgPointLine:
                err = sg_CombinePointLine(primaryShape, secondaryShape, primaryRemainder, ref commonShapes, secondaryRemainder);
                break;
            // The mirrored cases reuse one handler with the inputs swapped and the remainders
            // swapped with them. primaryRemainder therefore still receives what is left of
            // primaryShape.
            case SolriRo.SgShapeCombinationType.eSgLinePoint:
                err = sg_CombinePointLine(secondaryShape, primaryShape, secondaryRemainder, ref commonShapes, primaryRemainder);
                break;
            case SolriRo.SgShapeCombinationType.eSgPointArea:
                err = sg_CombinePointArea(primaryShape, secondaryShape, primaryRemainder, ref commonShapes, secondaryRemainder);
                break;
            // Same swap as above: the area shape becomes the second argument, and each remainder
            // follows its own input.
            case SolriRo.SgShapeCombinationType.eSgAreaPoint:
                err = sg_CombinePointArea(secondaryShape, primaryShape, secondaryRemainder, ref commonShapes, primaryRemainder);
                break;
            case SolriRo.SgShapeCombinationType.eSgLineLine:
                err = sg_CombineLineLine(primaryShape, secondaryShape, primaryRemainder, ref commonShapes, secondaryRemainder);
                break;
            case SolriRo.SgShapeCombinationType.eSgLineArea:
                err = sg_CombineLineArea(primaryShape, secondaryShape, primaryRemainder, ref commonShapes, secondaryRemainder);
                break;
            // The line-area handler always gets the line first. This case swaps the shapes so the
            // secondary line leads, and passes secondaryRemainder as the line's remainder.
            case SolriRo.SgShapeCombinationType.eSgAreaLine:
                err = sg_CombineLineArea(secondaryShape, primaryShape, secondaryRemainder, ref commonShapes, primaryRemainder);
                break;
            case SolriRo.SgShapeCombinationType.eSgAreaArea:
                err = sg_CombineAreaArea(primaryShape, secondaryShape, primaryRemainder, ref commonShapes, secondaryRemainder);
                break;
        }
        return err;
    }
    /// <summary>Replacement for sg037_xDistance()</summary>
    internal static int ShapeCalculateDistance(SolriRo.SgShapeRecord primaryShape, SolriRo.SgShapeRecord secondaryShape, ref double rDistance, int insideTest) {
        // distance receives the raw result of cf. rDistance is written only through nh, so a
        // failing cf leaves rDistance at 0.
        int err;
        double distance = 0.0;

        if (0 == sg_IsShape(primaryShape) || 0 == sg_IsShape(secondaryShape)) {
            return -2001;
        }

        if (0 == CoordRefIsEqual(primaryShape.coord_ref, secondaryShape.coord_ref)) {
            return -2020;
        }

        // rDistance is reset only after the validity and reference checks, so -2001 and -2020
        // leave the caller's value unchanged, while an empty input returns 0 with rDistance 0.
        rDistance = 0;

        if ((0 == primaryShape.entity) || (0 == secondaryShape.entity)) {
            return 0;
        }

        err = fu(primaryShape);
        if (0 != err) {
            return err;
        }
        err = fu(secondaryShape);
        if (0 != err) {
            return err;
        }

        // insideTest is passed through to cf unchanged. The result is then handed to nh together
        // with the primary's xyUnits, xyCRound and xyHalfSU, and nh writes the value the caller
        // sees.
        err = cf(primaryShape, secondaryShape, ref distance, insideTest);
        if (0 == err) {
            nh(0.0, primaryShape.coord_ref.xyUnits, primaryShape.coord_ref.xyCRound, primaryShape.coord_ref.xyHalfSU, distance, ref rDistance);
        }

        return err;
    }
    /// <summary>Replacement for sg035_Geograph()</summary>
    internal static int ShapeChangeCoordRef(SolriRo.SgShapeRecord srcShape, SolriRo.SgCoordRefRecord coordRef, ESRI.ArcGIS.PE.PeGeogtran geogTran, SolriRo.SgShapeRecord tgtShape) {
        int err;

        // Only the target must be writable. The source is checked just for liveness, and
        // ProjectShape does the work with srcShape, coordRef, geogTran and tgtShape.
        if ((0 == Module.sg_IsShape(srcShape)) || (0 == Module.sg_IsShape(tgtShape))) {
            return -2001;
        }
        if (0 == Module.LocalCoordRefIsValid(coordRef)) {
            return -2023;
        }
        if (0 != Module.ShapeIsReadOnly(tgtShape)) {
            return -2036;
        }
        err = ProjectShape(srcShape, coordRef, geogTran, tgtShape);

        return err;
    }
    /// <summary>Replacement for SG_IS_SHAPE Macro. Replacement for sg035_IsShape()</summary>
    internal static int sg_IsShape(SolriRo.SgShapeRecord shape) {
        // A shape counts as live only when active holds the marker 5678, which sg_MakeEmptyShape sets. A null
        // reference or any other value makes the shape invalid.
        if ((shape == null) || (shape.active != 5678))
            return 0;
        return 1;
    }
    /// <summary>Replacement for SG_IS_SHAPE_COORDREF Macro. Replacement for sg035_IsShapeCoordRef()</summary>
    internal static int sg_IsShapeCoordRef(SolriRo.SgShapeRecord shape) {
        // This only checks that a record exists and has a coordinate reference object. It does not
        // look at the live marker.
        if ((shape == null) || (null == shape.coord_ref))
            return 0;
        return 1;
    }
    /// <summary>Replacement for sg035_MakeEmptyShape()</summary>
    internal static int sg_MakeEmptyShape(SolriRo.SgCoordRefRecord coordRef, SolriRo.SgShapeRecord shape) {
        // The shape is reset to entity 0 with no points before its reference is rebuilt, so the
        // fields are cleared even if a later step fails.
        shape.entity = 0;
        shape.numofpts = 0;
        // A new coordinate reference is always created. It is filled from coordRef only when one
        // is given, so passing null leaves a fresh, unduplicated reference.
        int sga54_Retval = CoordRefCreate(out shape.coord_ref);
        if ((0 == sga54_Retval) && (null != coordRef)) {
            sga54_Retval = CoordRefDuplicate(coordRef, shape.coord_ref);
        }

        // The marker is set only once the coordinate reference exists, so a failed setup leaves
        // the shape invalid for sg_IsShape.
        if (0 == sga54_Retval) {
            shape.active = 5678;
        }
        // Storage is sized for zero points without Z or M, and its status becomes the return value
        // even though the live marker is already set.
        if (0 == sga54_Retval) {
            sga54_Retval = ShapeAllocate(shape, 0, 0, 0);
        }

        return sga54_Retval;
    }
    /// <summary>Replacement for sg035_SameShape()</summary>
    internal static int sg_SameShape(SolriRo.SgShapeRecord tgt_f, SolriRo.SgShapeRecord src_f) {
        // A null shape on either side returns -2002 before any field is touched.
        if ((null == tgt_f) || (null == src_f))
            return -2002;

        mm(tgt_f);
        tgt_f.active = src_f.active;
        // alloc_size follows the source's point array length when there is one. Otherwise the
        // target keeps its own value.
        tgt_f.alloc_size = ((src_f.pt != null)) ? (src_f.pt.Length) : (tgt_f.alloc_size);
        tgt_f.area = src_f.area;
        tgt_f.entity = src_f.entity;
        tgt_f.fid = src_f.fid;
        tgt_f.layer = src_f.layer;
        tgt_f.len = src_f.len;
        tgt_f.max_measure = src_f.max_measure;
        tgt_f.maxz = src_f.maxz;
        tgt_f.min_measure = src_f.min_measure;
        tgt_f.minz = src_f.minz;
        tgt_f.numofpts = src_f.numofpts;
        tgt_f.status_mask = src_f.status_mask;
        tgt_f.win = src_f.win;
        // Point data is copied for non-parametric shapes and for parametric ones where mb returns
        // nonzero. Otherwise only the scalar fields and the parameters are transferred.
        if (0 == Module.ShapeIsParametric(src_f) || ((0 != Module.ShapeIsParametric(src_f)) && (0 != Module.mb(src_f)))) {
            // The target must already have a point array, so callers such as sg_CopyShape run
            // ShapeAllocate first. A source with no points is accepted only when its entity is 0.
            if (tgt_f.pt == null) {
                return -2002;
            }
            if (src_f.pt != null) {
                tgt_f.pt = (SolriRo.SgSimpleIntPoint[])src_f.pt.Clone();
            } else {
                if (0 != src_f.entity) {
                    return -2002;
                }
            }
            // Z and M arrays are filled only when the target already has one. A source lacking
            // them then gets a zero-filled array of numofpts entries, so the target keeps its
            // layout.
            if (tgt_f.zpt != null) {
                if (src_f.zpt != null) {
                    tgt_f.zpt = (long[])src_f.zpt.Clone();
                } else {
                    tgt_f.zpt = new long[src_f.numofpts];
                }
            }
            if (tgt_f.mval != null) {
                if (src_f.mval != null) {
                    tgt_f.mval = (long[])src_f.mval.Clone();
                } else {
                    tgt_f.mval = new long[src_f.numofpts];
                }
            }
        }

        // coord_ref is copied only when the references differ under CoordRefIsEqual.
        if (0 == CoordRefIsEqual(tgt_f.coord_ref, src_f.coord_ref)) {
            CoordRefTarget(tgt_f.coord_ref, src_f.coord_ref);
        }
        // For a parametric source, the target gets a parameter record if it lacks one, and the
        // flags and parameters fields are assigned from the source.
        if (0 != Module.ShapeIsParametric(src_f)) {
            if (tgt_f.param_shape == null) {
                tgt_f.param_shape = new SolriRo.SgParametricShape();
            }
            tgt_f.param_shape.flags = src_f.param_shape.flags;
            tgt_f.param_shape.parameters = src_f.param_shape.parameters;
        }

        // Every path past the null and point-array checks returns 0, including when the coordinate
        // references differed.
        return 0;
    }
    /// <summary>Replacement for sga80_CopyShape()</summary>
    internal static int sg_CopyShape(SolriRo.SgShapeRecord srcShape, SolriRo.SgShapeRecord tgtShape) {
        int err;
        int i, j;

        // A missing Z or M array on the source is mirrored by dropping the target's, and the flag
        // tells ShapeAllocate whether to reserve it.
        if (null != srcShape.zpt) {
            j = 1;
        } else {
            tgtShape.zpt = null;
            j = 0;
        }

        if (null != srcShape.mval) {
            i = 1;
        } else {
            tgtShape.mval = null;
            i = 0;
        }

        // Capacity starts at the source's point count and is raised for entities with bit 8 set,
        // which includes 8 and 264.
        int numPoints = srcShape.numofpts;
        // Integer math applies. Example: 9 points gives 9*4/3 + 1 = 36/3 + 1 = 13 slots, and 2
        // points gives 8/3 + 1 = 3.
        if ((srcShape.entity & 8) != 0) {
            numPoints = numPoints * 4 / 3 + 1;
        }

        // j is the Z flag and i is the M flag here, matching ShapeAllocate's order of count, Z, M.
        err = ShapeAllocate(tgtShape, numPoints, j, i);

        if (0 != err) {
            ShapeMakeEmpty(tgtShape);
            return err;
        }

        // The parameter record is rebuilt from the source, or removed when the source is not
        // parametric, before sg_SameShape runs.
        if (0 != Module.ShapeIsParametric(srcShape)) {
            tgtShape.param_shape = new SolriRo.SgParametricShape();
            tgtShape.param_shape.flags = srcShape.param_shape.flags;
            tgtShape.param_shape.parameters = srcShape.param_shape.parameters;
        } else {
            tgtShape.param_shape = null;
        }

        // The return value of sg_SameShape is ignored, so this method reports only the ShapeAllocate status.
        Module.sg_SameShape(tgtShape, srcShape);
        return err;
    }
    /// <summary>Replacement for sg035_RawToShape()</summary>
    internal static int sg_RawToShape(int numPoints, int numParts, int[] pPartOffsets, SolriRo.SgSimpleShapePoint[] pPoints, double[] pZeds, double[] pMeasures, short entityType, SolriRo.SgShapeRecord tgtShape) {
        int err;
        // Build failures return directly with the target as ShapeBuildFromRaw left it. Only
        // failures from no empty the target.
        err = ShapeBuildFromRaw(numPoints, numParts, pPartOffsets, pPoints, pZeds, pMeasures, entityType, tgtShape);
        if (0 != err) {
            return err;
        }
        err = no(tgtShape);
        if (0 != err) {
            ShapeMakeEmpty(tgtShape);
            // Example: no returning -2008 empties the target and reports -2004. Any other nonzero
            // code passes through unchanged.
            if (-2000 == err || -2008 == err) {
                err = -2004;
            }
        }

        return err;
    }
    /// <summary>Replacement for sg035_ClipByEnvelope()</summary>
    internal static int sg_ClipByEnvelope(SolriRo.SgShapeRecord srcShape, ref SolriRo.ENVELOPE ClipEnvelope, SolriRo.SgShapeRecord tgtShape) {
        int err;
        int i;
        // The Z and M flags follow the source, so the clipped points keep the same optional
        // arrays.
        int zFlag = (null != srcShape.zpt) ? 1 : 0;
        int mFlag = (null != srcShape.mval) ? 1 : 0;

        // Capacity equals the source's point count, the most points that can fall inside the
        // envelope.
        err = ShapeAllocate(tgtShape, srcShape.numofpts, zFlag, mFlag);
        if (0 != err) {
            return err;
        }
        // Points whose x and y lie inside the envelope, edges included, are kept in source order.
        // Example: with minx 0 and maxx 10, a point with x = 10 is kept and one with x = 10.5 is
        // dropped.
        for (i = 0; i < srcShape.numofpts; i++) {
            if (srcShape.pt[i].x >= ClipEnvelope.minx && srcShape.pt[i].x <= ClipEnvelope.maxx && srcShape.pt[i].y >= ClipEnvelope.miny && srcShape.pt[i].y <= ClipEnvelope.maxy) {
                // tgtShape.numofpts is the write index, so kept points are packed at the front,
                // and Z and M values use the same index as their point.
                tgtShape.pt[tgtShape.numofpts].x = srcShape.pt[i].x;
                tgtShape.pt[tgtShape.numofpts].y = srcShape.pt[i].y;
                if (srcShape.zpt != null) {
                    tgtShape.zpt[tgtShape.numofpts] = srcShape.zpt[i];
                }
                if (srcShape.mval != null) {
                    tgtShape.mval[tgtShape.numofpts] = srcShape.mval[i];
                }
                ++tgtShape.numofpts;
            }
        }

        // Two or more kept points become type 257 and a single point becomes type 1. With no point
        // inside, the type set by ShapeAllocate is left unchanged.
        if (tgtShape.numofpts > 1) {
            tgtShape.entity = 257;
        } else {
            if (1 == tgtShape.numofpts) {
                tgtShape.entity = 1;
            }
        }

        return err;
    }
    /// <summary>Replacement for sg035_ClipFeature()</summary>
    internal static int sg_ClipFeature(SolriRo.SgShapeRecord srcShape, SolriRo.SgShapeRecord envelopeShape, SolriRo.SgShapeRecord tgtShape) {
        int err;
        SolriRo.SgShapeRecord pLine2;

        // pLine2 is a scratch shape in the target's coordinate reference, handed to n next to the
        // target.
        err = ShapeCreate(tgtShape.coord_ref, out pLine2);
        if (0 != err) {
            return err;
        }
        // Dropping the target's Z or M array when the source has none keeps ShapeAllocate from
        // reserving it below.
        if (null == srcShape.zpt) {
            tgtShape.zpt = null;
        }
        if (null == srcShape.mval) {
            tgtShape.mval = null;
        }
        int mFlag = (null != srcShape.mval) ? (1) : (0);
        int zFlag = (null != srcShape.zpt) ? (1) : (0);

        // The target reserves twice the source's point count. Example: a 50-point source reserves
        // 100.
        err = ShapeAllocate(tgtShape, srcShape.numofpts * 2, zFlag, mFlag);
        if (0 != err) {
            return err;
        }

        mFlag = (null != srcShape.mval) ? (1) : (0);
        zFlag = (null != srcShape.zpt) ? (1) : (0);

        // The scratch shape gets the same capacity and Z/M layout as the target.
        int nErr = ShapeAllocate(pLine2, srcShape.numofpts * 2, zFlag, mFlag);

        if (0 != nErr) {
            return nErr;
        }
        // Each piece produced by n is appended to tgtShape through sg_AppendPiece, which calls mi. Only a
        // negative return from n counts as failure.
        SolriRo.FeatureCallback pAdd2 = new SolriRo.FeatureCallback(Module.sg_AppendPiece);
        // The target is passed as the callback argument, so each piece reaches sg_AppendPiece with
        // tgtShape as pArgument.
        int rtn = n(envelopeShape, srcShape, pLine2, pAdd2, tgtShape);
        if (rtn < 0) {
            ShapeMakeEmpty(tgtShape);
            return rtn;
        }
        return 0;
    }
    /// <summary>
    /// Callback target used by sg_ClipFeature: it appends pFeature onto pArgument, the shape being built.
    /// </summary>
    internal static void sg_AppendPiece(SolriRo.SgShapeRecord pArgument, SolriRo.SgShapeRecord pFeature) {

        // The piece comes first and the shape being built second, matching the other mi calls
        // here.
        mi(pFeature, pArgument);
    }
    /// <summary>Replacement for sg035_ClipCommonArea()</summary>
    internal static int sg_ClipCommonArea(SolriRo.SgShapeRecord srcShape, SolriRo.SgShapeRecord envelopeShape, SolriRo.SgShapeRecord tgtShape) {
        int err;
        SolriRo.OVERLAYINFO info = new SolriRo.OVERLAYINFO();
        SolriRo.SgShapeRecord common_area;

        if (null == srcShape.zpt) {
            tgtShape.zpt = null;
        }
        if (null == srcShape.mval) {
            tgtShape.mval = null;
        }
        // Bit 1 of status_mask selects the offset handed to PolygonOverlay: 1e8 when set, 1e12 otherwise.
        int mode = (srcShape.status_mask & 1);
        double offset;
        if (mode != 0) {
            offset = 1e8;
        } else {
            offset = 1e12;
        }

        // The overlay fills info. The constant 0.5 and the chosen offset are passed through
        // unchanged.
        err = PolygonOverlay(srcShape, envelopeShape, info, 0.5, offset);

        if (0 != err) {
            return err;
        }
        // A null common_area leaves the target untouched and returns PolygonOverlay's 0.
        common_area = info.common_area;
        if (null != common_area) {
            int mFlag = (null == srcShape.mval) ? (0) : (1);
            int zFlag = (null == srcShape.zpt) ? (0) : (1);

            // The target is sized to the common area's point count with the source's Z and M
            // layout, which sg_SameShape needs because it requires an existing point array.
            err = ShapeAllocate(tgtShape, common_area.numofpts, zFlag, mFlag);
            if (0 != err) {
                return err;
            }
            // common_area is copied after the target is sized to its point count. When PolygonOverlay yields
            // no common area, the target is left as it was and err from PolygonOverlay is returned.
            sg_SameShape(tgtShape, common_area);
            // Bit value 4 in the copied status_mask makes no run on the target. The bit is cleared
            // afterwards whether or not no succeeds, and no's status is returned.
            if ((tgtShape.status_mask & 4) != 0) {
                err = no(tgtShape);
                tgtShape.status_mask &= ~4;    // reset flag
            }
        }
        return err;
    }
    /// <summary>Replacement for sg035_DifferenceCommonArea()</summary>
    internal static int sg_AllocCombinationOutputs(SolriRo.SgShapeRecord primaryShape, SolriRo.SgShapeRecord secondaryShape, SolriRo.SgShapeRecord primaryRemainder, ref SolriRo.SgShapeRecord[] commonShapes, SolriRo.SgShapeRecord secondaryRemainder) {
        int err;

        // nPoints is the larger of the two point counts. Example: 3 and 7 give 7.
        int nPoints = (primaryShape.numofpts <= secondaryShape.numofpts) ? (secondaryShape.numofpts) : (primaryShape.numofpts);
        // Both remainders are emptied and resized without Z or M, so combination results carry
        // only x and y.
        ShapeMakeEmpty(primaryRemainder);
        ShapeMakeEmpty(secondaryRemainder);
        err = ShapeAllocate(primaryRemainder, nPoints, 0, 0);
        if (0 != err) {
            return err;
        }
        err = ShapeAllocate(secondaryRemainder, nPoints, 0, 0);
        if (0 != err) {
            return err;
        }
        // commonShapes gets exactly one new shape in the primary's coordinate reference. The point
        // handlers write all shared points into that single shape.
        commonShapes = new SolriRo.SgShapeRecord[1];
        err = ShapeCreate(primaryShape.coord_ref, out commonShapes[0]);

        if (0 != err) {
            return err;
        }

        // The common shape gets the same capacity as the remainders, and the status of this
        // allocation is returned.
        err = ShapeAllocate(commonShapes[0], nPoints, 0, 0);

        return err;
    }
    /// <summary>Replacement for sg035_RemoveInterior()</summary>
    internal static void sg_ClearCombinationOutputs(SolriRo.SgShapeRecord primaryRemainder, ref SolriRo.SgShapeRecord[] commonShapes, SolriRo.SgShapeRecord secondaryRemainder) {
        // The two remainder shapes are emptied when present. The commonShapes array is left as it
        // is.
        if (null != primaryRemainder) {
            ShapeMakeEmpty(primaryRemainder);
        }
        if (null != secondaryRemainder) {
            ShapeMakeEmpty(secondaryRemainder);
        }
    }
    /// <summary>Replacement for sg035_TPointPoint()</summary>
    internal static int sg_CombinePointPoint(SolriRo.SgShapeRecord primaryShape, SolriRo.SgShapeRecord secondaryShape, SolriRo.SgShapeRecord primaryRemainder, ref SolriRo.SgShapeRecord[] commonShapes, SolriRo.SgShapeRecord secondaryRemainder) {
        int i, j;
        int found;
        SolriRo.SgShapeRecord common;
        // All three outputs have room for the larger input's point count, enough here because each
        // output takes points from only one input.
        int rtn = sg_AllocCombinationOutputs(primaryShape, secondaryShape, primaryRemainder, ref commonShapes, secondaryRemainder);
        if (0 != rtn) {
            return rtn;
        }

        common = commonShapes[0];
        // Each primary point goes to common when an exactly equal secondary point exists, and to
        // the primary remainder otherwise. A repeated primary point that matches is added to
        // common each time.
        for (i = 0; i < primaryShape.numofpts; ++i) {
            found = 0;
            for (j = 0; j < secondaryShape.numofpts; ++j) {
                // Coordinates are compared exactly, with no tolerance.
                if (primaryShape.pt[i].x == secondaryShape.pt[j].x && primaryShape.pt[i].y == secondaryShape.pt[j].y) {
                    common.pt[common.numofpts].x = primaryShape.pt[i].x;
                    common.pt[common.numofpts].y = primaryShape.pt[i].y;
                    common.numofpts++;
                    found = 1;
                    break;
                }
            }

            if (0 == found) {
                primaryRemainder.pt[primaryRemainder.numofpts].x = primaryShape.pt[i].x;
                primaryRemainder.pt[primaryRemainder.numofpts].y = primaryShape.pt[i].y;
                primaryRemainder.numofpts++;
            }
        }

        // A secondary point counts as shared when it equals any point already in common. Example:
        // primary {(1,1),(2,2)} and secondary {(2,2),(3,3)} give common {(2,2)}, primary remainder
        // {(1,1)} and secondary remainder {(3,3)}.
        for (j = 0; j < secondaryShape.numofpts; ++j) {
            found = 0;
            for (i = 0; i < common.numofpts; ++i) {
                if (common.pt[i].x == secondaryShape.pt[j].x && common.pt[i].y == secondaryShape.pt[j].y) {
                    found = 1;
                    break;
                }
            }

            if (0 == found) {
                secondaryRemainder.pt[secondaryRemainder.numofpts].x = secondaryShape.pt[j].x;
                secondaryRemainder.pt[secondaryRemainder.numofpts].y = secondaryShape.pt[j].y;
                secondaryRemainder.numofpts++;
            }
        }

        // Each non-empty output gets entity 257 for several points or 1 for one point, then passes
        // through no. Any failure empties both remainders and returns -2004.
        if (primaryRemainder.numofpts > 0) {
            if (primaryRemainder.numofpts > 1) {
                primaryRemainder.entity = 257;
            } else {
                primaryRemainder.entity = 1;
            }
            rtn = no(primaryRemainder);
            if (0 != rtn) {
                sg_ClearCombinationOutputs(primaryRemainder, ref commonShapes, secondaryRemainder);
                return -2004;
            }
        }

        if (common.numofpts > 0) {
            if (common.numofpts > 1) {
                common.entity = 257;
            } else {
                common.entity = 1;
            }
            rtn = no(common);
            if (0 != rtn) {
                sg_ClearCombinationOutputs(primaryRemainder, ref commonShapes, secondaryRemainder);
                return -2004;
            }
        }

        if (secondaryRemainder.numofpts > 0) {
            if (secondaryRemainder.numofpts > 1) {
                secondaryRemainder.entity = 257;
            } else {
                secondaryRemainder.entity = 1;
            }
            rtn = no(secondaryRemainder);
            if (0 != rtn) {
                sg_ClearCombinationOutputs(primaryRemainder, ref commonShapes, secondaryRemainder);
                return -2004;
            }
        }

        // rtn is the status of the last no call made, or 0 from the allocation when every output
        // is empty.
        return rtn;
    }
    /// <summary>Replacement for sg035_TPointLine()</summary>
    internal static int sg_CombinePointLine(SolriRo.SgShapeRecord pointShape, SolriRo.SgShapeRecord lineShape, SolriRo.SgShapeRecord pointRemainder, ref SolriRo.SgShapeRecord[] commonShapes, SolriRo.SgShapeRecord lineRemainder) {
        int i, k = 0;
        int rtn;
        SolriRo.SgShapeRecord common_pts;
        int[] sub;
        long slon, elon, slat, elat;
        SolriRo.SgSimpleIntLine line = new SolriRo.SgSimpleIntLine();
        rtn = sg_AllocCombinationOutputs(pointShape, lineShape, pointRemainder, ref commonShapes, lineRemainder);
        if (0 != rtn) {
            return rtn;
        }

        common_pts = commonShapes[0];
        // sub[k] becomes 1 once point k is found on any segment. Later segments then skip that
        // point.
        sub = new int[pointShape.numofpts];
        // Segments run between consecutive vertices, so a line of n vertices gives at most n - 1
        // segments.
        for (i = 0; i < lineShape.numofpts - 1; ++i) {
            // A next vertex equal to (-1, 0) is not used as an endpoint. The extra ++i plus the
            // loop's ++i move i forward by two, skipping the segment into that vertex and the one
            // out of it.
            if ((lineShape.pt[i + 1].x == -1) && (lineShape.pt[i + 1].y == 0)) {
                ++i;
                continue;
            }
            // line holds the current segment's endpoints and is passed by reference to
            // PointOnSegment for each candidate point.
            line.p1 = lineShape.pt[i];
            line.p2 = lineShape.pt[i + 1];
            // The segment's bounding box is built from the smaller and larger endpoint
            // coordinates. Example: endpoints (5,2) and (1,8) give x from 1 to 5 and y from 2 to
            // 8.
            slon = System.Math.Min(line.p1.x, line.p2.x);
            elon = System.Math.Max(line.p1.x, line.p2.x);
            slat = System.Math.Min(line.p1.y, line.p2.y);
            elat = System.Math.Max(line.p1.y, line.p2.y);
            for (k = 0; k < pointShape.numofpts; ++k) {
                // The segment's bounding box is a cheap pre-filter. Only points inside it,
                // boundary included, go to the exact test in PointOnSegment.
                if ((sub[k] == 1) || (pointShape.pt[k].x < slon) || (pointShape.pt[k].x > elon) || (pointShape.pt[k].y < slat) || (pointShape.pt[k].y > elat)) {
                    continue;
                }

                if (0 != PointOnSegment(ref line, ref pointShape.pt[k])) {
                    sub[k] = 1;
                }
            }
        }

        // The points are split in their original order: marked points go to common_pts and the
        // rest to pointRemainder.
        for (k = 0; k < pointShape.numofpts; ++k) {
            if (sub[k] == 1) {
                common_pts.pt[common_pts.numofpts].x = pointShape.pt[k].x;
                common_pts.pt[common_pts.numofpts].y = pointShape.pt[k].y;
                common_pts.numofpts++;
            } else {
                pointRemainder.pt[pointRemainder.numofpts].x = pointShape.pt[k].x;
                pointRemainder.pt[pointRemainder.numofpts].y = pointShape.pt[k].y;
                pointRemainder.numofpts++;
            }
        }

        // As in the point-point case, each non-empty output gets entity 257 or 1 and passes
        // through no. A failure empties both remainders and returns -2004.
        if (pointRemainder.numofpts > 0) {
            if (pointRemainder.numofpts > 1) {
                pointRemainder.entity = 257;
            } else {
                pointRemainder.entity = 1;
            }
            rtn = no(pointRemainder);
            if (0 != rtn) {
                sg_ClearCombinationOutputs(pointRemainder, ref commonShapes, lineRemainder);
                return -2004;
            }
        }

        if (common_pts.numofpts > 0) {
            if (common_pts.numofpts > 1) {
                common_pts.entity = 257;
            } else {
                common_pts.entity = 1;
            }
            rtn = no(common_pts);
            if (0 != rtn) {
                sg_ClearCombinationOutputs(pointRemainder, ref commonShapes, lineRemainder);
                return -2004;
            }
        }

        // The line remainder is never filled here and keeps the empty storage reserved by sg_AllocCombinationOutputs.
        return rtn;
    }
}
