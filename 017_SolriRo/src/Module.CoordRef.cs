/*
 * Keeps coordinate-reference records: it creates them with a validity marker and defaults, sets
 * false origins, units and cluster tolerances for the XY, Z and M axes, switches precision with
 * unit rescaling, compares two records within tolerances, and copies one record onto another.
 * Every record function except CoordRefCreate, CoordRefTarget and LocalCoordRefInitDefaults first
 * checks the marker with LocalCoordRefIsValid; an invalid record gives -2023 from the accessors
 * and 0 from the equality test. Every origin, units, tolerance and coordinate-system setter zeroes
 * srId, which makes CoordRefIsEqualEx compare field by field. Precision lives in object_flags bits
 * 1 and 2, and local_flags marks which units CoordRefSetPrecision must rescale. The shape helpers
 * count parts and rings by scanning point arrays for (-1, 0) separator points and for points that
 * close a ring.
 */
using System;
using ESRI.ArcGIS.PE;
using SolriRo;

internal partial class Module
{
    /// <summary>
    /// Maps eight token values onto exposure codes 4 through 11, and any other token, 0 included,
    /// gives 0. For example, token 50 yields 5 and token 13 yields 8, so the codes do not follow
    /// the order of the token values.
    /// </summary>
    internal static byte TokenToExposure(byte tok)
    {
        byte tokExposure;
        switch (tok)
        {
            case 14:
                tokExposure = 4;
                break;

            case 50:
                tokExposure = 5;
                break;

            case 51:
                tokExposure = 6;
                break;

            case 52:
                tokExposure = 7;
                break;

            case 13:
                tokExposure = 8;
                break;

            case 47:
                tokExposure = 9;
                break;

            case 48:
                tokExposure = 10;
                break;

            case 49:
                tokExposure = 11;
                break;

            default:
                tokExposure = 0;
                break;
        }
        return tokExposure;
    }

    internal static void ResizeBytes(ref Byte[] a, int newSize)
    {
        // On Windows CE a zeroed array of newSize is built and min(newSize, old length) bytes are
        // copied into it, so growing pads with zeros and shrinking truncates; for example, 5 bytes
        // resized to 3 keeps the first 3. This path reads a.Length, so a must not be null here.
        if (System.Environment.OSVersion.Platform == PlatformID.WinCE) 
        {
            byte[] temp = new byte[newSize];
            Array.Copy(a, temp, Math.Min(newSize, a.Length));
            a = temp;
        }
        else 
        {
            ArrayResizeBytes(ref a, newSize);
        }
    }

    /// <summary>
    /// Array.Resize replaces the caller's reference with a new array of newSize that holds the
    /// preserved prefix; a null reference yields a fresh zeroed array.
    /// </summary>
    internal static void ArrayResizeBytes(ref Byte[] a, int newSize)
    {
        Array.Resize<Byte>(ref a, newSize);
    }

    /*****************************************************************************
     * LocalCoordRefInit_()
     *
     *	Core code for Init()
     ****************************************************************************/
    internal static Int32 CoordRefCreate(out SgCoordRefRecord rCoordRef)
    {
        // Because the record comes back through an out parameter, each call allocates a new record
        // and never resets one the caller already holds.
        int kjReturn;
        int esriEntityStatus = 0;

        // A new record is marked valid with 1234, the marker LocalCoordRefIsValid checks, and then given its
        // defaults. The status returned is always 0.
        rCoordRef = new SgCoordRefRecord();
        rCoordRef.active = (1234);

        LocalCoordRefInitDefaults(rCoordRef);

        kjReturn = (esriEntityStatus);
        return kjReturn;
    }

    /*****************************************************************************
     * LocalCoordRefRubberSheetTo_()
     *
     *	Core code for RubberSheetTo()
     ****************************************************************************/
    internal static Int32 CoordRefDuplicate(SgCoordRefRecord srcCoordRef, SgCoordRefRecord tgtCoordRef)
    {
        // When both records carry the same nonzero srId they count as identical and nothing is
        // copied. Otherwise CoordRefTarget overwrites the target only when CoordRefIsEqual finds
        // the records different. The return value is 0 whether or not a copy took place.
        int kkReturn = 0;

        if (LocalCoordRefIsValid(srcCoordRef) == 0 || LocalCoordRefIsValid(tgtCoordRef) == 0) { kkReturn = (-2023); }
        else
        {
            if (0 == srcCoordRef.srId || 0 == tgtCoordRef.srId || srcCoordRef.srId != tgtCoordRef.srId)
            {
                if (CoordRefIsEqual(tgtCoordRef, srcCoordRef) == 0)
                {
                    CoordRefTarget(tgtCoordRef, srcCoordRef);
                }
            }
        }
        return kkReturn;
    }

    /*****************************************************************************
     * LocalCoordRefAsPrecision_()
     *
     *	Core code for AsPrecision()
     ****************************************************************************/
    internal static Int32 CoordRefGetPrecision(SgCoordRefRecord coordRef, ref Int32 precision)
    {
        // Bit 2 of object_flags outranks bit 1, so flags 3 report 0, flags 1 report 64 and flags 0
        // report 32. A new record from CoordRefCreate has flags 2 and reports 0. On an invalid
        // record the ref argument keeps its incoming value.
        int klReturn = 0;

        if (LocalCoordRefIsValid(coordRef) == 0) { klReturn = (-2023); }
        else
        {
            if ((coordRef.object_flags & 2) != 0) { precision = (0); }
            else
            {
                if ((coordRef.object_flags & 1) != 0) { precision = (64); }
                else { precision = (32); }
            }
        }
        return klReturn;
    }

    /*****************************************************************************
     * LocalCoordRefGetXYDomain_()
     *
     *	Core code for GetXYDomain()
     ****************************************************************************/
    internal static Int32 CoordRefGetXY(SgCoordRefRecord coordRef, ref Double pFalseX, ref Double pFalseY, ref Double pXYUnits)
    {
        // The XY false origin and units are copied out unchanged; on an invalid record the three
        // ref arguments keep their incoming values.
        int kmReturn = 0;

        if (LocalCoordRefIsValid(coordRef) == 0) { kmReturn = (-2023); }
        else
        {
            pFalseX = (coordRef.falseX);
            pFalseY = (coordRef.falseY);
            pXYUnits = (coordRef.xyUnits);
        }
        return kmReturn;
    }

    /*****************************************************************************
     * LocalCoordRefPutCoordSys_()
     *
     *	Core code for PutCoordSys()
     ****************************************************************************/
    internal static Int32 CoordRefSetCoordSys(SgCoordRefRecord coordRef, PeCoordsys cs)
    {
        int knReturn = 0;

        if (LocalCoordRefIsValid(coordRef) == 0) { knReturn = (-2023); }
        else
        {
            // The record ends up holding the result of cs.clone() rather than the caller's object,
            // and srId is zeroed so that equality falls back to comparing fields. cs must be
            // non-null, since clone is called on it directly.
            coordRef.cs = null;
            coordRef.srId = (0);
            coordRef.cs = (PeCoordsys)cs.clone();
            coordRef.srId = (0);
        }
        return knReturn;
    }

    /*****************************************************************************
     * LocalCoordRefPutVertCoordSys_()
     *
     *	Core code for PutVertCoordSys()
     ****************************************************************************/
    internal static Int32 CoordRefSetVertCs(SgCoordRefRecord coordRef, PeVertcs vcs)
    {
        int koReturn = 0;

        if (LocalCoordRefIsValid(coordRef) == 0) { koReturn = (-2023); }
        else
        {
            // Any existing vertical system is dropped first. A clone is stored only when
            // vcs.getType() returns 8, so for any other type the record is left with no vertical
            // system and still returns 0. vcs must be non-null because getType is called on it.
            coordRef.vcs = null;
            coordRef.srId = (0);
            if (8 == vcs.getType())
            {
                coordRef.vcs = (PeVertcs)(vcs.clone());
                coordRef.srId = (0);
            }
        }
        return koReturn;
    }

    /*****************************************************************************
     * LocalCoordRefPutCoordRef_()
     *
     *	Core code for PutCoordRef()
     ****************************************************************************/
    internal static Int32 CoordRefSetByDescription(SgCoordRefRecord coordRef, String pDescription)
    {
        // Checks run in this order: an invalid record gives -2023, a null description -2002 and an
        // empty string -2003. Only after all three pass are the existing systems touched.
        int kpReturn = 0;

        if (LocalCoordRefIsValid(coordRef) == 0)
        {
            kpReturn = (-2023);
        }
        else
        {
            if (null == pDescription)
            {
                kpReturn = (-2002);
            }
            else
            {
                if (pDescription.Length < 1)
                {
                    kpReturn = (-2003);
                }
                else
                {
                    // Both systems are cleared before parsing, so a failed parse leaves the record
                    // with neither system rather than keeping the old ones.
                    coordRef.cs = null;
                    coordRef.srId = (0);
                    coordRef.vcs = null;
                    coordRef.srId = (0);

                    // "UNKNOWN" and "UNSPECIFIED", matched ignoring case under the current
                    // culture, skip parsing entirely and leave the record with no systems while
                    // returning 0.
                    if (String.Compare(pDescription, "UNKNOWN", StringComparison.CurrentCultureIgnoreCase) != 0 && String.Compare(pDescription, "UNSPECIFIED", StringComparison.CurrentCultureIgnoreCase) != 0)
                    {
                        // The same text goes to both parsers. If the horizontal parse throws, the
                        // vertical parse never runs; if only the vertical one throws, the
                        // horizontal result is kept. Exceptions are swallowed, so the only failure
                        // reported is -2025, when neither system was produced.
                        try
                        {
                            coordRef.cs = PeCoordsys.fromString(pDescription);
                            coordRef.vcs = PeVertcs.fromString(pDescription);
                        }
                        catch
                        {
                        }

                        // Assume the WKT is invalid if both of these are null.
                        if (null == coordRef.vcs && null == coordRef.cs)
                        {
                            kpReturn = (-2025);
                        }
                    }
                }
            }
        }

        return kpReturn;
    }

    /*****************************************************************************
     * LocalCoordRefPutFalseMUnits_()
     *
     *	Core code for PutFalseMUnits()
     ****************************************************************************/
    internal static Int32 CoordRefSetM(SgCoordRefRecord coordRef, Double falseM, Double mUnits)
    {
        int kqReturn = 0;

        if (LocalCoordRefIsValid(coordRef) == 0) { kqReturn = (-2023); }
        else
        {
            // Units below 1.0 are rejected with -2003 and the record stays untouched; exactly 1.0
            // is accepted. On success the origin and units are stored together, the derived M
            // rounding fields are refreshed and srId is zeroed.
            if (mUnits < 1.0) { kqReturn = (-2003); }
            else
            {
                coordRef.falseM = falseM;
                coordRef.mUnits = mUnits;
                // nn receives mCRound only after nm has had it by ref, so these two calls must
                // stay in this order.
                nm(coordRef.mUnits, ref coordRef.mCRound);
                nn(coordRef.mCRound, ref coordRef.mHalfSU);
                coordRef.srId = (0);
            }
        }
        return kqReturn;
    }

    /*****************************************************************************
     * LocalCoordRefPutMClusterTol_()
     *
     *	Core code for PutMClusterTol()
     ****************************************************************************/
    internal static Int32 CoordRefSetMClusterTol(SgCoordRefRecord coordRef, Double mClusterTol)
    {
        // A negative tolerance returns -2003. An accepted value also zeroes srId, and
        // CoordRefIsEqualEx compares this tolerance exactly unless its testCaseCode is 1.
        int krReturn = 0;

        if (LocalCoordRefIsValid(coordRef) == 0) { krReturn = (-2023); }
        else
        {
            // Zero is allowed for a cluster tolerance, and it is also the default set in LocalCoordRefInitDefaults.
            if (mClusterTol < 0.0) { krReturn = (-2003); }
            else
            {
                coordRef.mClusterTol = mClusterTol;
                coordRef.srId = (0);
            }
        }
        return krReturn;
    }

    /*****************************************************************************
     * LocalCoordRefPutPrecision_()
     *
     *	Core code for PutPrecision()
     ****************************************************************************/
    internal static Int32 CoordRefSetPrecision(SgCoordRefRecord coordRef, Int32 precision)
    {
        // A negative precision returns -2003. Only 0, 32 and 64 are acted on; any other
        // non-negative value, such as 16, matches no case below, so nothing changes and 0 is
        // returned. Unlike the other setters, this one does not reset srId.
        int ksReturn = 0;

        if (LocalCoordRefIsValid(coordRef) == 0) { ksReturn = (-2023); }
        else
        {
            if (precision < 0) { ksReturn = (-2003); }
            else
            {
                // Asking for the precision already in force returns success without touching units
                // or flags. Flag bit 2 means precision 0, bit 1 means 64, and neither means 32,
                // which mirrors CoordRefGetPrecision.
                if ((0 == precision && 0 != (coordRef.object_flags & 2) || (32 == precision && 0 == (coordRef.object_flags & 2) && 0 == (coordRef.object_flags & 1) || (64 == precision && 0 == (coordRef.object_flags & 2) && 0 != (coordRef.object_flags & 1)))))
                {
                    ksReturn = (0);
                }
                else
                {
                    int switchTV = precision;
                    switch (switchTV)
                    {
                        case 0:
                        case 32:
                            // When leaving 64-bit precision, only the units marked in local_flags
                            // are scaled down with LocalCoordRefAdjustUnitsFrom64: bit 1 marks
                            // mUnits, bit 2 xyUnits and bit 4 zUnits. Bit 1 of object_flags is
                            // then cleared. A move from 0 to 32 skips this step because bit 1 is
                            // already clear.
                            if (0 != (coordRef.object_flags & 1))
                            {
                                if (0 != (coordRef.local_flags & 1))
                                    coordRef.mUnits = (LocalCoordRefAdjustUnitsFrom64(coordRef.mUnits));
                                if (0 != (coordRef.local_flags & 2))
                                    coordRef.xyUnits = (LocalCoordRefAdjustUnitsFrom64(coordRef.xyUnits));
                                if (0 != (coordRef.local_flags & 4))
                                    coordRef.zUnits = (LocalCoordRefAdjustUnitsFrom64(coordRef.zUnits));
                                coordRef.object_flags &= ~1;
                            }
                            // For precision 0 the inner switch sets bit 2, and for 32 it clears
                            // it; for example, flags 1 asked for 32 end as flags 0.
                            int switchita6e = precision;
                            switch (switchita6e)
                            {
                                case 0:
                                    coordRef.object_flags |= (2);
                                    break;
                                case 32:
                                    coordRef.object_flags &= ~2;
                                    break;
                            }
                            break;
                        // Entering 64-bit precision scales the marked units up. For example, an
                        // xyUnits of 1000 marked by local_flags bit 2 becomes about 4194304005.86.
                        // Setting bit 1 and clearing bit 2 makes CoordRefGetPrecision report 64
                        // afterwards.
                        case 64:
                            if (0 != (coordRef.local_flags & 1))
                                coordRef.mUnits = (LocalCoordRefAdjustUnitsTo64(coordRef.mUnits));
                            if (0 != (coordRef.local_flags & 2))
                                coordRef.xyUnits = (LocalCoordRefAdjustUnitsTo64(coordRef.xyUnits));
                            if (0 != (coordRef.local_flags & 4))
                                coordRef.zUnits = (LocalCoordRefAdjustUnitsTo64(coordRef.zUnits));
                            coordRef.object_flags |= (1);
                            coordRef.object_flags &= ~2;
                            break;
                    }
                }
            }
        }
        return ksReturn;
    }

    /*****************************************************************************
     * LocalCoordRefPutFalseXYUnits_()
     *
     *	Core code for PutFalseXYUnits()
     ****************************************************************************/
    internal static Int32 CoordRefSetXY(SgCoordRefRecord coordRef, Double falseX, Double falseY, Double xyUnits)
    {
        int ktReturn = 0;

        if (LocalCoordRefIsValid(coordRef) == 0) { ktReturn = (-2023); }
        else
        {
            // Units below 1.0 give -2003 and leave both origins and the units unchanged; otherwise
            // falseX, falseY and xyUnits are replaced together.
            if (xyUnits < 1.0) { ktReturn = (-2003); }
            else
            {
                coordRef.falseX = falseX;
                coordRef.falseY = falseY;
                coordRef.xyUnits = xyUnits;
                // nn reads xyCRound after nm has had it by ref, so the order of these two calls
                // matters.
                nm(coordRef.xyUnits, ref coordRef.xyCRound);
                nn(coordRef.xyCRound, ref coordRef.xyHalfSU);
                coordRef.srId = (0);
            }
        }
        return ktReturn;
    }

    /*****************************************************************************
     * LocalCoordRefRubberSheetFrom_()
     *
     *	Core code for RubberSheetFrom()
     ****************************************************************************/
    internal static Int32 LocalCoordRefRubberSheetFrom(SgCoordRefRecord coordRef, ref SgShapeEnvelope Extent)
    {
        int kuReturn = 0;

        if (LocalCoordRefIsValid(coordRef) == 0) { kuReturn = (-2023); }
        else
        {
            // The extent needs a positive width and a positive height; a zero or inverted span in
            // either direction returns -2022 and leaves the record unchanged.
            if (Extent.minx >= Extent.maxx || Extent.miny >= Extent.maxy)
            {
                kuReturn = (-2022);
            }
            else
            {
                // The larger of the width and height sets the scale. Example: x 100..300 and y
                // 50..150 give a delta of 200, eMaxx_ becomes 300, and eMaxx_ minus minx is 200
                // again, which yields xyUnits = 2147483645 / 200 = 10737418.225 at precision 32 or
                // 0.
                double delta = Math.Max(Extent.maxx - Extent.minx, Extent.maxy - Extent.miny);
                double eMaxx_ = Extent.minx + delta;
                // The current precision picks the formula: with bit 1 set the 64-bit numerator is
                // used, otherwise the 32-bit one. A later CoordRefSetPrecision rescales these
                // units through local flag 2 instead of recomputing them from the extent.
                if (0 != (coordRef.object_flags & 1))
                {
                    coordRef.xyUnits = (LocalCoordRefMakeUnitsGTDelta64(eMaxx_ - (Extent.minx)));
                }
                else coordRef.xyUnits = LocalCoordRefMakeUnitsGTDelta(eMaxx_ - (Extent.minx));

                // The units must be set before the false origins, because LocalCoordRefMakeFalseOffset divides by the new
                // xyUnits.
                coordRef.falseX = (LocalCoordRefMakeFalseOffset(Extent.minx, coordRef.xyUnits));
                // In the example, falseX is 100 minus 1/10737418.225, about 9.3e-8 below minx, and
                // falseY sits the same distance below 50.
                coordRef.falseY = (LocalCoordRefMakeFalseOffset(Extent.miny, (coordRef.xyUnits)));
                nm(coordRef.xyUnits, ref coordRef.xyCRound);
                nn(coordRef.xyCRound, ref coordRef.xyHalfSU);
                coordRef.srId = (0);
                // Local flag 2 records that xyUnits was derived here, so CoordRefSetPrecision rescales it when
                // precision changes.
                coordRef.local_flags |= (2);
            }
        }
        return kuReturn;
    }

    /*****************************************************************************
     * LocalCoordRefPutXYClusterTol_()
     *
     *	Core code for PutXYClusterTol()
     ****************************************************************************/
    internal static Int32 CoordRefSetXYClusterTol(SgCoordRefRecord coordRef, Double xyClusterTol)
    {
        int kvReturn = 0;

        if (LocalCoordRefIsValid(coordRef) == 0) { kvReturn = (-2023); }
        else
        {
            // A negative tolerance returns -2003 and zero is accepted; a stored value zeroes srId
            // like the other setters.
            if (xyClusterTol < 0.0) { kvReturn = (-2003); }
            else
            {
                coordRef.xyClusterTol = xyClusterTol;
                coordRef.srId = (0);
            }
        }
        return kvReturn;
    }

    /*****************************************************************************
     * LocalCoordRefPutFalseZUnits_()
     *
     *	Core code for PutFalseZUnits()
     ****************************************************************************/
    internal static Int32 CoordRefSetZ(SgCoordRefRecord coordRef, Double falseZ, Double zUnits)
    {
        int kwReturn = 0;

        if (LocalCoordRefIsValid(coordRef) == 0) { kwReturn = (-2023); }
        else
        {
            // Units below 1.0 give -2003. The Z origin and units are replaced together, then the Z
            // rounding fields are refreshed, nm before nn, since nn reads zCRound after nm has had
            // it by ref.
            if (zUnits < 1.0) { kwReturn = (-2003); }
            else
            {
                coordRef.falseZ = falseZ;
                coordRef.zUnits = zUnits;
                nm(coordRef.zUnits, ref coordRef.zCRound);
                nn(coordRef.zCRound, ref coordRef.zHalfSU);
                coordRef.srId = (0);
            }
        }
        return kwReturn;
    }

    /*****************************************************************************
     * LocalCoordRefPutZClusterTol_()
     *
     *	Core code for PutZClusterTol()
     ****************************************************************************/
    internal static Int32 CoordRefSetZClusterTol(SgCoordRefRecord coordRef, Double zClusterTol)
    {
        int kxReturn = 0;

        if (LocalCoordRefIsValid(coordRef) == 0) { kxReturn = (-2023); }
        else
        {
            // A negative tolerance is rejected with -2003 and zero is accepted; on success srId is
            // zeroed so that later equality checks compare fields.
            if (zClusterTol < 0.0) { kxReturn = (-2003); }
            else
            {
                coordRef.zClusterTol = zClusterTol;
                coordRef.srId = (0);
            }
        }
        return kxReturn;
    }

    /*****************************************************************************
     * LocalCoordRefIsEqualTo_()
     *
     *	Core code for IsEqualTo()
     ****************************************************************************/
    internal static Int32 CoordRefIsEqual(SgCoordRefRecord coordRefA, SgCoordRefRecord coordRefB)
    {
        // Test code 0 keeps the cluster tolerances in the comparison. The result is 1 for equal
        // and 0 otherwise, never an error code.
        int kyReturn = CoordRefIsEqualEx(coordRefA, coordRefB, 0);
        return kyReturn;
    }
    internal static Int32 CoordRefIsEqualEx(SgCoordRefRecord coordRefA, SgCoordRefRecord coordRefB, int testCaseCode)
    {
        int kzReturn = 0;

        double Dif, Smallbm;
        double Tol = 5.551115123125784e-17;

        // An invalid record on either side makes the result 0 rather than an error. When both
        // srIds are nonzero, equality rests on the srIds alone and no field is examined; a zero
        // srId on either side forces the field-by-field path.
        if (LocalCoordRefIsValid(coordRefA) == 0 || LocalCoordRefIsValid(coordRefB) == 0) { kzReturn = (0); }
        else
        {
            if (0 != coordRefA.srId && 0 != coordRefB.srId)
            {
                if (coordRefA.srId != coordRefB.srId)
                {
                    kzReturn = (0);
                }
                else
                {
                    kzReturn = (1);
                }
            }
            else
            {
                // The result starts as equal, each check can only clear it, and later checks run
                // only while it is still 1. A pair of units differs only when the difference times
                // the smaller unit exceeds Tol. A pair of origins differs only when the difference
                // times the smaller units exceeds 0.5, which is more than half a unit step. A
                // Double.Epsilon check scaled by both magnitudes must also fail before the result
                // becomes 0.
                kzReturn = (1);
                if (coordRefA.xyUnits != coordRefB.xyUnits)
                {
                    Double x0 = coordRefA.xyUnits;
                    Double x1 = coordRefB.xyUnits;
                    Dif = Math.Abs(x0 - x1);
                    Smallbm = Math.Min(coordRefA.xyUnits, coordRefB.xyUnits);
                    if (Dif * Smallbm > Tol)
                    {
                        double delta = Math.Abs(x0 - x1);
                        double absa = Math.Abs(x0);
                        double absb = Math.Abs(x1);
                        if (!(delta <= Double.Epsilon * (1 + 0.5 * (absa + absb))))
                            kzReturn = (0);
                    }
                }
                if (kzReturn != 0)
                {
                    if (coordRefA.falseX != coordRefB.falseX)
                    {
                        Double x0 = coordRefA.falseX;
                        Double x1 = coordRefB.falseX;
                        Dif = Math.Abs(x0 - x1);
                        // Example: falseX values of 100 and 100.0004 with xyUnits 1000 give 0.4,
                        // not over 0.5, so the check passes; 100.0006 gives 0.6 and clears the
                        // result.
                        Smallbm = Math.Min(coordRefA.xyUnits, coordRefB.xyUnits);
                        if (Dif * Smallbm > 0.5)
                        {
                            double delta = Math.Abs(x0 - x1);
                            double absa = Math.Abs(x0);
                            double absb = Math.Abs(x1);
                            if (!(delta <= Double.Epsilon * (1 + 0.5 * (absa + absb))))
                                kzReturn = (0);
                        }
                    }
                    if (kzReturn != 0)
                    {
                        if (coordRefA.falseY != coordRefB.falseY)
                        {
                            Double x0 = coordRefA.falseY;
                            Double x1 = coordRefB.falseY;
                            Dif = Math.Abs(x0 - x1);
                            Smallbm = Math.Min(coordRefA.xyUnits, coordRefB.xyUnits);
                            if (Dif * Smallbm > 0.5)
                            {
                                double delta = Math.Abs(x0 - x1);
                                double absa = Math.Abs(x0);
                                double absb = Math.Abs(x1);
                                if (!(delta <= Double.Epsilon * (1 + 0.5 * (absa + absb))))
                                    kzReturn = (0);
                            }
                        }
                    }
                    if (kzReturn != 0)
                    {
                        if (coordRefA.zUnits != coordRefB.zUnits)
                        {
                            Double x0 = coordRefA.zUnits;
                            Double x1 = coordRefB.zUnits;
                            Dif = Math.Abs(x0 - x1);
                            // Z and M follow the XY pattern, and each origin is scaled by the
                            // smaller units of its own axis.
                            Smallbm = Math.Min(coordRefA.zUnits, coordRefB.zUnits);
                            if (Dif * Smallbm > Tol)
                            {
                                double delta = Math.Abs(x0 - x1);
                                double absa = Math.Abs(x0);
                                double absb = Math.Abs(x1);
                                if (!(delta <= Double.Epsilon * (1 + 0.5 * (absa + absb))))
                                    kzReturn = (0);
                            }
                        }
                        if (kzReturn != 0)
                        {
                            if (coordRefA.falseZ != coordRefB.falseZ)
                            {
                                Double x0 = coordRefA.falseZ;
                                Double x1 = coordRefB.falseZ;
                                Dif = Math.Abs(x0 - x1);
                                Smallbm = Math.Min(coordRefA.zUnits, coordRefB.zUnits);
                                if (Dif * Smallbm > 0.5)
                                {
                                    double delta = Math.Abs(x0 - x1);
                                    double absa = Math.Abs(x0);
                                    double absb = Math.Abs(x1);
                                    if (!(delta <= Double.Epsilon * (1 + 0.5 * (absa + absb))))
                                        kzReturn = (0);
                                }
                            }
                            if (kzReturn != 0)
                            {
                                if (coordRefA.mUnits != coordRefB.mUnits)
                                {
                                    Double x0 = coordRefA.mUnits;
                                    Double x1 = coordRefB.mUnits;
                                    Dif = Math.Abs(x0 - x1);
                                    Smallbm = Math.Min(coordRefA.mUnits, coordRefB.mUnits);
                                    if (Dif * Smallbm > Tol)
                                    {
                                        double delta = Math.Abs(x0 - x1);
                                        double absa = Math.Abs(x0);
                                        double absb = Math.Abs(x1);
                                        if (!(delta <= Double.Epsilon * (1 + 0.5 * (absa + absb))))
                                            kzReturn = (0);
                                    }
                                }
                                if (kzReturn != 0)
                                {
                                    if (coordRefA.falseM != coordRefB.falseM)
                                    {
                                        Double x0 = coordRefA.falseM;
                                        Double x1 = coordRefB.falseM;
                                        Dif = Math.Abs(x0 - x1);
                                        Smallbm = Math.Min(coordRefA.mUnits, coordRefB.mUnits);
                                        if (Dif * Smallbm > 0.5)
                                        {
                                            double delta = Math.Abs(x0 - x1);
                                            double absa = Math.Abs(x0);
                                            double absb = Math.Abs(x1);
                                            if (!(delta <= Double.Epsilon * (1 + 0.5 * (absa + absb))))
                                                kzReturn = (0);
                                        }
                                    }
                                    if (kzReturn != 0)
                                    {
                                        // Test code 1 skips the cluster tolerances. Otherwise they
                                        // must match exactly, with no tolerance, in the order XY,
                                        // Z, M.
                                        if (1 != testCaseCode)
                                        {
                                            if (coordRefA.xyClusterTol != coordRefB.xyClusterTol) { kzReturn = (0); }
                                            else
                                            {
                                                if (coordRefA.zClusterTol != coordRefB.zClusterTol) { kzReturn = (0); }
                                                else
                                                {
                                                    if (coordRefA.mClusterTol != coordRefB.mClusterTol) { kzReturn = (0); }
                                                }
                                            }
                                        }
                                        if (kzReturn != 0)
                                        {
                                            // Flags other than bits 1 and 2 must match exactly.
                                            // When only those bits differ, the records stay equal
                                            // if either one has bit 2 (precision 0). If neither
                                            // has it, one is at 32 and the other at 64, so they
                                            // are unequal. Example: flags 2 against 0 stay equal,
                                            // while flags 1 against 0 fail.
                                            if (coordRefA.object_flags != coordRefB.object_flags)
                                            {
                                                int objFlagsMask = ~(2 | 1);
                                                var storedFlags = coordRefA.object_flags & objFlagsMask;
                                                var localFlags = coordRefB.object_flags & objFlagsMask;
                                                if (storedFlags != localFlags)
                                                    kzReturn = (0);
                                                else if (0 == (coordRefA.object_flags & 2) && 0 == (coordRefB.object_flags & 2))
                                                    kzReturn = (0);
                                            }
                                        }
                                        if (kzReturn != 0)
                                        {
                                            // When neither record has a horizontal system, only
                                            // projection_str decides: equal strings or two nulls
                                            // give 1, a single null gives 0. Vertical systems are
                                            // not compared in this branch.
                                            if (null == coordRefA.cs && null == coordRefB.cs)
                                            {
                                                if (coordRefA.projection_str != null && coordRefB.projection_str != null)
                                                {
                                                    if (coordRefA.projection_str == coordRefB.projection_str)
                                                    {
                                                        kzReturn = (1);
                                                    }
                                                    else
                                                    {
                                                        kzReturn = (0);
                                                    }
                                                }
                                                else if (coordRefA.projection_str == null && coordRefB.projection_str == null)
                                                    kzReturn = (1);
                                                else
                                                    kzReturn = (0);
                                            }
                                            else
                                            {
                                                // A system present on either side must be present on
                                                // A and pass A's isEqual against B's; a null on A
                                                // with a non-null on B fails without calling
                                                // isEqual. The vertical systems get the same test.
                                                if (null != coordRefA.cs || null != coordRefB.cs)
                                                {
                                                    if (null == coordRefA.cs || !(coordRefA.cs.isEqual(coordRefB.cs)))
                                                    {
                                                        kzReturn = (0);
                                                    }
                                                }
                                                if (kzReturn != 0)
                                                {
                                                    if (null != coordRefA.vcs || null != coordRefB.vcs)
                                                    {
                                                        if (null == coordRefA.vcs || !(coordRefA.vcs.isEqual(coordRefB.vcs)))
                                                        {
                                                            kzReturn = (0);
                                                        }
                                                    }
                                                }

                                                if (kzReturn != 0)
                                                    kzReturn = (1);
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }
        return kzReturn;
    }

    /*****************************************************************************
     * LocalCoordRefIsValid_()
     *
     *	Core code for IsValid()
     ****************************************************************************/
    internal static Int32 LocalCoordRefIsValid(SgCoordRefRecord coordRef)
    {
        int laReturn;
        // A record is valid only when it is non-null and carries the 1234 marker set by CoordRefCreate.
        if (null == coordRef || ((coordRef.active) != 1234))
            laReturn = (0);
        else laReturn = (1);
        return laReturn;
    }

    /*****************************************************************************
     * CoordRefTarget_()
     *
     *	Core code for Target()
     ****************************************************************************/
    internal static void CoordRefTarget(SgCoordRefRecord tgtCoordRef, SgCoordRefRecord srcCoordRef)
    {
        // Nothing happens when either record is null or both are the same object, so copying a
        // record onto itself cannot clear its systems. All scalar fields are copied as values,
        // including the validity marker and the derived rounding fields.
        if (null != tgtCoordRef && null != srcCoordRef && tgtCoordRef != srcCoordRef)
        {
            tgtCoordRef.active = (srcCoordRef.active);
            tgtCoordRef.srId = (srcCoordRef.srId);
            tgtCoordRef.local_flags = (srcCoordRef.local_flags);
            tgtCoordRef.object_flags = (srcCoordRef.object_flags);
            tgtCoordRef.falseM = (srcCoordRef.falseM);
            tgtCoordRef.falseX = (srcCoordRef.falseX);
            tgtCoordRef.falseY = (srcCoordRef.falseY);
            tgtCoordRef.falseZ = (srcCoordRef.falseZ);
            tgtCoordRef.mClusterTol = (srcCoordRef.mClusterTol);
            tgtCoordRef.mCRound = (srcCoordRef.mCRound);
            tgtCoordRef.mHalfSU = (srcCoordRef.mHalfSU);
            tgtCoordRef.mUnits = (srcCoordRef.mUnits);
            tgtCoordRef.xyClusterTol = (srcCoordRef.xyClusterTol);
            tgtCoordRef.xyCRound = (srcCoordRef.xyCRound);
            tgtCoordRef.xyHalfSU = (srcCoordRef.xyHalfSU);
            tgtCoordRef.xyUnits = (srcCoordRef.xyUnits);
            tgtCoordRef.zClusterTol = (srcCoordRef.zClusterTol);
            tgtCoordRef.zCRound = (srcCoordRef.zCRound);
            tgtCoordRef.zHalfSU = (srcCoordRef.zHalfSU);
            tgtCoordRef.zUnits = (srcCoordRef.zUnits);
            
            // projection_str is cleared rather than copied, and the target receives the results of
            // clone() on the source's systems instead of the same references.
            tgtCoordRef.projection_str = null;
            tgtCoordRef.cs = null;
            tgtCoordRef.vcs = null;
            if (null != srcCoordRef.cs)
            {
                tgtCoordRef.cs = (PeCoordsys)(srcCoordRef.cs.clone());
            }

            if (null != srcCoordRef.vcs)
            {
                tgtCoordRef.vcs = (PeVertcs)(srcCoordRef.vcs.clone());
            }
        }
    }

    /*****************************************************************************
     * LocalCoordRefInit_()
     *
     *	Core code for Init()
     ****************************************************************************/
    internal static void LocalCoordRefInitDefaults(SgCoordRefRecord coordRef)
    {
        // Each axis starts with units 1.0, rounding 1.0, half step 0.5 and a zero cluster
        // tolerance. object_flags 2 puts the record at precision 0, and local_flags 0 means a
        // later CoordRefSetPrecision rescales no units. False origins and projection_str are not
        // assigned here.
        coordRef.xyUnits = (1.0);
        coordRef.xyCRound = (1.0);
        coordRef.xyHalfSU = (0.5);
        coordRef.xyClusterTol = (0.0);
        coordRef.zUnits = (1.0);
        coordRef.zCRound = (1.0);
        coordRef.zHalfSU = (0.5);
        coordRef.zClusterTol = (0.0);
        coordRef.mUnits = (1.0);
        coordRef.mCRound = (1.0);
        coordRef.mHalfSU = (0.5);
        coordRef.mClusterTol = (0.0);


        coordRef.srId = (0);
        coordRef.object_flags = (2);
        coordRef.local_flags = (0);
        coordRef.cs = null;
        coordRef.vcs = null;
    }

    /*****************************************************************************
     * LocalCoordRefMakeUnitsGTDelta_()
     *
     *	Returns units greater than delta where delta is the maximum
     *	difference between point positions.
     ****************************************************************************/
    internal static Double LocalCoordRefMakeUnitsGTDelta(Double delta)
    {
        // Example: a delta of 1000 gives 2147483.645. LocalCoordRefRubberSheetFrom passes only
        // positive deltas because it rejects empty extents first.
        double LGTDReturn = 2147483645.0 / delta;
        return LGTDReturn;
    }

    /*****************************************************************************
     * LocalCoordRefMakeUnitsGTDelta64_()
     *
     * Returns units greater than delta where delta is the maximum
     * difference between point positions. Values are in 64-bit scale.
     ****************************************************************************/
    internal static Double LocalCoordRefMakeUnitsGTDelta64(Double delta)
    {
        // This is the same calculation with a larger numerator; a delta of 1000 gives
        // 9007199254740.99.
        double LGTDReturn = 9007199254740990.0 / delta;
        return LGTDReturn;
    }
    /*****************************************************************************
     * LocalCoordRefMakeFalseOffset_()
     *
     *	Core code for Init()
     ****************************************************************************/
    internal static Double LocalCoordRefMakeFalseOffset(Double minValue, Double units)
    {
        // The origin is placed one unit step below minValue, so (minValue − origin) × units equals
        // 1. Example: a minValue of 50 with units 4 gives 49.75.
        Double LFOReturn = minValue - 1.0 / units;
        return LFOReturn;
    }

    /*****************************************************************************
     * LocalCoordRefAdjustUnitsFrom64_
     *
     * Convert units from being represented in 64-bit format.
     ****************************************************************************/
    internal static Double LocalCoordRefAdjustUnitsFrom64(Double units)
    {
        // Inverse of LocalCoordRefAdjustUnitsTo64, so a value passed through LocalCoordRefAdjustUnitsTo64 and then LocalCoordRefAdjustUnitsFrom64 comes back to roughly its
        // starting value.
        Double AUFReturn = 0.00000023841857876849565 * units;
        return AUFReturn;
    }

    /*****************************************************************************
     * LocalCoordRefAdjustUnitsTo64_()
     *
     * Convert units to be represented in 64-bit format.
     ****************************************************************************/
    internal static Double LocalCoordRefAdjustUnitsTo64(Double units)
    {
        // Example: units of 1000 become about 4194304005.86, which LocalCoordRefSetPrecision uses
        // when switching to precision 64.
        Double AUTReturn = 4194304.005859374 * units;
        return AUTReturn;
    }

    /*****************************************************************************
     * ModPositive_()
     *
     * Remainder of |dividend| divided by |divisor|, carrying the sign
     * of the dividend.
     ****************************************************************************/
    internal static Double ModPositive(Double dividend, Double divisor)
    {
        // Examples: −7 and 3 give −1, and 7 and −3 give 1, because only the dividend's sign is
        // kept. A dividend of 0 gives 0 through Math.Sign. A divisor of 0 gives NaN, since 0 times
        // an infinite quotient is NaN.
        Double MPReturn = (Math.Abs(dividend) - Math.Abs(divisor) * Math.Floor(Math.Abs(dividend) / Math.Abs(divisor))) * Math.Sign(dividend);
        return MPReturn;
    }


    /*****************************************************************************
     * SgCreateSimpleIntLineFromIntPoints_
     *
     * Fill an SgSimpleIntLine from two consecutive points.
     ****************************************************************************/
    internal static void SgCreateSimpleIntLineFromIntPoints(ref SgSimpleIntLine L, SgSimpleIntPoint[] pts, int ipt)
    {
        // ipt + 1 must lie inside pts, otherwise an IndexOutOfRangeException is thrown; p1 comes
        // from index ipt and p2 from the point after it.
        L.p1 = pts[ipt];
        L.p2 = pts[ipt + 1];
    }

    /*****************************************************************************
     * ShapeMakeEmpty_()
     *
     *      Core code for MakeEmpty()
     *****************************************************************************/
    internal static void ShapeMakeEmpty(SgShapeRecord shape)
    {
        // Layer, feature id, point count, bounds, Z and measure ranges, area and length are all
        // zeroed. The pt array is not assigned here; only numofpts is set to 0.
        shape.layer = (0);
        shape.fid = (0);

        shape.numofpts = (0);

        shape.win.minx = (0);
        shape.win.miny = (0);
        shape.win.maxx = (0);
        shape.win.maxy = (0);

        shape.minz = (0);
        shape.maxz = (0);

        shape.min_measure = (0);
        shape.max_measure = (0);

        shape.area = (0.0);
        shape.len = (0.0);

        // param_shape is cleared only when ShapeIsParametric reports nonzero. The entity type is reset last,
        // after mm.
        if (0 != ShapeIsParametric(shape))
        {
            shape.param_shape = null;
        }
        shape.status_mask = (0);

        shape.stored_sorts = null;

        mm(shape);

        shape.entity = (0);
    }

    /*****************************************************************************
     * ShapeNumRingsPath_()
     *
     *	Core code for NumRingsPath()
     ****************************************************************************/
    internal static Int32 ShapeNumRingsPath(SgShapeRecord shape)
    {
        Int32 i;
        Int32 res = (1);
        // Entity 0 has no parts. With entity bit 1 every point is its own part, so numofpts is
        // returned. Otherwise parts are split by (-1, 0) points: A, B, (-1,0), C, D has one
        // separator and returns 2. Because res starts at 1, a non-empty multipart entity with no
        // points still reports 1.
        if (0 == shape.entity)
        {
            res = (0);
        }
        else if (0 != (shape.entity & 1))	// single part 
        {
            res = shape.numofpts;
        }
        else
        {
            for (i = 0; i < shape.numofpts; i++)
            {
                if (shape.pt[i].x == (-1)
                    && shape.pt[i].y == (0))
                {
                    res++;
                }
            }
        }
        return res;
    }

    /*****************************************************************************
     * ShapeNumRings_()
     *
     *	Core code for NumRings()
     ****************************************************************************/
    internal static Int32 ShapeNumRings(SgShapeRecord shape, Int32 partStart, Int32 partEnd)
    {
        PointReference[] pmRefPts = default;
        Int32 i, j;
        Int32 numRings = (0);
        Int32 status = (0);
        PointReference temRef, outerPointRef;
        temRef = new PointReference();
        outerPointRef = new PointReference();

        // Above 1000 points a search through ml and mn is tried first. A nonzero status from
        // either abandons it, and the linear scan below starts over with numRings reset. If that
        // search returns an outer position at or before the current point, 0 is returned at once
        // without falling back.
        if (shape.numofpts > 1000)
        {
            var numRefPoints = 0;
            status = ml(shape, partStart, partEnd, ref pmRefPts, ref numRefPoints);
            if (0 == status)
            {
                for (i = partStart; ; )
                {
                    if (i >= partEnd)
                        break;
                    temRef.Point = shape.pt[i];
                    temRef.PointPosition = (i);
                    status = mn(shape, ref temRef, pmRefPts,
                              numRefPoints, ref outerPointRef);
                    if (0 == status)
                    {
                        j = outerPointRef.PointPosition;
                        if (j <= i)
                        {
                            return 0;
                        }
                        numRings++;
                        i = j + 1;
                    } 
                    else
                    {
                        break;
                    }
                }
                if (0 == status)
                {
                    return numRings;
                }
            }
        }
        // The linear scan treats partEnd as an inclusive index. With status_mask bit 128, each
        // ring ends at the first later point equal to its start; otherwise it ends at the last
        // point up to partEnd equal to its start. Example: indices 0..7, where point 3 equals
        // point 0 and point 7 equals point 4, give 2 rings either way, unless point 0 reappears
        // after index 3 in the backward mode.
        numRings = (0);
        for (i = partStart; ; )
        {
            if (i >= partEnd)
                break;
            if (0 != (shape.status_mask & 128))
            {
                for (j = i + 1; !(j > partEnd || (shape.pt[i].x == shape.pt[j].x && shape.pt[i].y == shape.pt[j].y)); j++)
                        ;
                if (j > partEnd)
                {
                    return 0;
                }
            }
            else
            {
                // The backward search stops at j == i at the latest, so j <= i means the start
                // point never reappears and the part is rejected with 0. The forward search
                // rejects a part when it runs past partEnd.
                for (j = partEnd; shape.pt[i].x != shape.pt[j].x || shape.pt[i].y != shape.pt[j].y; j--)
                        ;
                if (j <= i)
                {
                    return 0;
                }
            }
            numRings++;
            i = j + 1;
        }
        return numRings;
    }

    /*****************************************************************************
     * ShapeNumRingss_()
     *
     *	Core code for NumRingss()
     ****************************************************************************/

    internal static void ShapeCountPartsAndSubParts(SgShapeRecord shape, ref Int32 rNumParts, ref Int32 rNumSubParts)
    {
        Int32 partStart;
        Int32 numParts = (0);
        Int32 numSubParts = (0);
        // Both outputs are zeroed first, so an early return on a malformed part leaves both at 0
        // even when earlier parts were already counted.
        rNumParts = (0);
        rNumSubParts = (0);
        if (0 != (shape.entity & 8))	// multipart.
        {
            for (partStart = 0; partStart < shape.numofpts; )
            {
                numParts++;
                // partEnd is the inclusive last index, partStart plus the value from ls minus one.
                // A result not past partStart ends the count. The next part starts at partEnd + 2,
                // so one index is skipped between parts; for example, a value of 5 at partStart 0
                // gives partEnd 4 and a next start of 6.
                Int32 partEnd = partStart + ls(shape, partStart) - 1;
                if (partEnd <= partStart)
                {
                    return;
                }
                Int32 numComponentParts = ShapeNumRings(shape, partStart, partEnd);
                if (numComponentParts <= 0)
                {
                    return;
                }
                numSubParts += numComponentParts;

                partStart = partEnd + 2;
            }
        }
        else
        {
            // Without bit 8, both counts take the value from ShapeNumRingsPath, so each part
            // counts as exactly one sub-part.
            Int32 status = ShapeNumRingsPath(shape);
            numParts = status;
            numSubParts = status;
        }
        rNumParts = (numParts);
        rNumSubParts = (numSubParts);
    }

    /*****************************************************************************
     * ShapeGetRingsPathStart_()
     *
     *      Core code for GetRingsPathStart()
     *****************************************************************************/
    internal static Int32 ShapeGetRingsPathStart(SgShapeRecord shape, Int32 partNum)
    {
        Int32 ptNum = (0);
        Int32 curPart = (1);

        // partNum is 1-based, and values below 1 return −1 at once. The result is the index of the
        // part's first point, or −1 when no such part exists.
        if (partNum < 1)
        {
            return -1;
        }

        if (0 == shape.entity)
        {
            ptNum = (-1);
        }
        else if (0 != (shape.entity & 1))	// single part 
        {
            // A single-part entity starts part n at index n − 1, as long as n does not exceed
            // numofpts.
            if (partNum > shape.numofpts)
            {
                ptNum = (-1);
            }
            else
            {
                ptNum = (partNum - 1);
            }
        }
        else
        {
            // Walks the points counting (-1, 0) separators until it reaches the wanted part,
            // leaving ptNum just past the separator that opens it. Example: for A, B, (-1,0), C
            // with partNum 2, the separator at index 2 raises curPart to 2, so 3 is returned. Part
            // 1 returns 0 unless there are no points.
            while (curPart != partNum && ptNum < shape.numofpts)
            {
                if (shape.pt[ptNum].x == (-1)
                    && shape.pt[ptNum].y == (0))
                {
                    ++curPart;
                }
                ++ptNum;
            }
            // Running out of points gives −1, and so does a part that would begin after a trailing
            // separator: for A, (-1,0) with partNum 2, ptNum reaches 2, which equals numofpts.
            if (ptNum >= shape.numofpts)
            {
                ptNum = (-1);
            }
        }
        return ptNum;
    }
}
