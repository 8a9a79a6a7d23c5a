/*
 * Reads and builds shape records whose points are stored in integer units and converted to real
 * coordinates through the shape's coord_ref (false origin, units, rounding, half unit) by
 * _UnsnapBounds and the pack/unpack helpers. Inside one record, parts sit back to back in pt, zpt
 * and mval, and a marker entry (x = -1, y = 0, Z 0, measure -1) separates each part from the next.
 * Readers locate parts with _FindPartStart and _FindPartEnd and walk past those markers. Builders
 * clear the target with _ZapShape, size its arrays, pack the input, set the entity flags, then
 * validate, clearing the target again on failure. Most calls report an integer status in which 0
 * means success.
 */
using System;
using SolriRo;

internal partial class Module
{
  /// <summary>
  /// Counts the points in part partNum, where 0 means the whole shape and real parts are numbered
  /// from 1. For shapes with flag 8, a positive subPartNum narrows the count to one sub-part.
  /// rNumPoints is 0 whenever the call fails.
  /// </summary>
  internal static int ShapeGetNumPoints(SgShapeRecord shape, int partNum, int subPartNum, out int rNumPoints)
  {
        int returnStatus, returnValue;
        returnValue = 0;
        rNumPoints = 0;
        if( _UnassignedShape(shape) == 0 )
        {
            returnStatus = -2001;
        }
        else if( partNum < 0 )
        {
            returnStatus = -2005;
        }
        else
        {
            // A cached count is tried first: a nonzero return is passed back as the status, and a
            // positive count is used as is. Only a zero count with no error falls through to
            // walking the stored points.
            returnValue = _CachedPartPointCount(shape, partNum, subPartNum, ref rNumPoints);
            if( 0 != returnValue )
            {
                returnStatus = returnValue;
            }
            else if( rNumPoints > 0 )
            {
                returnStatus = 0;
            }
            else
            {
                int startOfPart, startOfSubPart, subPartEnd, partSize;

                // Part 0 counts real points only. An empty shape gives 0. A single-part shape or a
                // multipoint (flag 1) gives numofpts, because neither stores markers.
                if( 0 == partNum )
                {
                    if( 0 == shape.entity )
                    {
                        rNumPoints = 0;
                    }
                    else if( (shape.entity & 256) == 0 || (shape.entity & 1) != 0 )
                    {
                        rNumPoints = shape.numofpts;
                    }
                    else
                    {
                        // must be a multi-part shape that isn't multipoint
                        int numParts;

                        // search through all of the parts and count end-of-part markers
                        numParts = _PartCount(shape);
                        // Each pair of neighbouring parts has one marker between them. Example:
                        // two parts of 3 points are stored as 7 entries, _PartCount gives 2, and
                        // the result is 7 - (2 - 1) = 6.
                        rNumPoints = shape.numofpts - (numParts - 1);
                    }
                }
                else
                {
                    if( 0 == shape.entity )
                    {
                        returnValue = -2005; // Part number invalid for unassigned shapes
                    }
                    else if( (shape.entity & 1) != 0 )
                    {
                        // In a multipoint every point is its own part, so part numbers 1 to
                        // numofpts are accepted and each holds exactly one point.
                        if( partNum > shape.numofpts )
                        {
                            returnValue = -2005; // Part number too large for multipoint shape
                        }
                        else
                        {
                            rNumPoints = 1;
                        }
                    }
                    else
                    {
                        // find the first point of the part
                        startOfPart = _FindPartStart(shape, partNum);
                        // _FindPartStart returns -1 when the shape has no part with this number.
                        if( -1 == startOfPart )
                        {
                            returnValue = -2005; // Part number invalid for shape
                        }
                        else
                        {
                            // find the size of the part
                            partSize = _FindPartEnd(shape, startOfPart);
                            // Sub-parts are only searched for shapes with flag 8 and only when
                            // subPartNum is positive. With subPartNum 0 the whole part size is
                            // returned.
                            if( (shape.entity & (8)) != 0 && subPartNum > 0 )
                            {
                                // subPartEnd is the index of the part's last point, not one past
                                // it. Example: a part starting at 4 with 3 points ends at index 6.
                                subPartEnd = startOfPart + partSize - 1;
                                // find the start of the sub-part
                                startOfSubPart = _FindSubPartStart(shape, startOfPart, subPartEnd, subPartNum);
                                if( startOfSubPart < 0 )
                                {
                                    returnStatus = -2005; // Sub-part number invalid for shape
                                    return returnStatus;
                                }
                                // A null accumulator and a count of 0 are passed here, so the
                                // sub-part is counted straight from the stored points. A count of
                                // 0 or less means the sub-part number points at nothing.
                                rNumPoints = _CountSubPartPoints(shape, startOfSubPart, subPartEnd, null, 0);
                                if( rNumPoints <= 0 )
                                {
                                    returnStatus = -2005; // Sub-part number invalid for shape
                                    return returnStatus;
                                }
                            }
                            else
                            {
                                // use the part size
                                rNumPoints = partSize;
                            }
                        }
                    }
                }
                // returnValue still holds 0 from the cache call unless one of the part checks
                // above set -2005.
                returnStatus = returnValue;
            }
        }

        return returnStatus;
  }

  /// <summary>
  /// Unpacks every real point into pPoints, and also into pZeds and pMeasures when those are given,
  /// dropping the markers between parts. It fills pPartOffsets and pSubPartOffsets when they are
  /// not null, and either can be null. Offsets are indexes into the output arrays, except that when
  /// both arrays are given, pPartOffsets holds the index of each part's first sub-part. The caller
  /// sizes every array; nothing here checks their lengths.
  /// </summary>
  internal static int ShapeGetAllPoints(SgShapeRecord shape, SgRotationType rotation, int[] pPartOffsets, int[] pSubPartOffsets, SgSimpleShapePoint[] pPoints, double[] pZeds, double[] pMeasures)
  {
    int  i, returnValue, returnStatus, numSubParts, numParts;
    int  pointsCopied, rightHand, r, subPartStart, subPartEnd, subPartPoints;
    int  accumCount = 0;

    PointReference [] accum_ptr;
    returnValue = 0;
    accum_ptr = null;

    if( _UnassignedShape(shape) == 0 )
    {
      returnStatus = -2001;
    }
    else if( null == pPoints )
    {
      returnStatus = -2002;
    }
    else if( 0 == shape.entity )
    {
      returnStatus = 0;
    }
    else
    {
      // The shape is unsnapped before any point is read, and a failure there is returned without
      // touching the output arrays.
      returnValue = _UnsnapShape(shape);
      if( 0 != returnValue )
      {
        returnStatus = returnValue;
      }
      else
      {
        // check the shape orientation (defaults to left-hand rotation)
        if( (shape.entity & 8) != 0 && SgRotationType.eSgRightHandRotation == rotation )
        {
          // Right-hand order only applies to flag-8 shapes. Every other shape, or any other
          // rotation value, is copied in stored order.
          rightHand = 1;
        }
        else
        {
          rightHand = 0;
        }

        // Multipoints store no markers, so all points are copied in one call, and part i and
        // sub-part i both start at output index i.
        if( (shape.entity & 1) != 0 )
        {
          // point is easy
          _SimpleShapeUnpackCopy( shape.coord_ref, shape.numofpts, rightHand,
                                  0, shape.pt, shape.zpt, shape.mval,
                                  0, pPoints, pZeds, pMeasures );
        
          if( pSubPartOffsets != null)
          {
            if (null != pPartOffsets)
            {
               for (i = 0; i < shape.numofpts; i++)
               {
                 pPartOffsets[i] = i;    /* multipoint part ends=counts */
                 pSubPartOffsets[i] = i; /* multipoint subpart ends same*/
               }
            }
            else
            {
               for (i = 0; i < shape.numofpts; i++)
               {
                 pSubPartOffsets[i] = i; /* multipoint subpart ends=counts*/
               }
            }
          }
          else if( null != pPartOffsets)
          {
               for (i = 0; i < shape.numofpts; i++)
               {
                 pPartOffsets[i] = i;    /* multipoint part ends=counts */
               }
          }

        }
        else if( (shape.entity & 8) == 0 || (null == pSubPartOffsets && 0 == rightHand) )
        {
          // a turkey for format reasons: left-hand with simple part ends
          pointsCopied = 0;
          // This path treats each stored part as a single sub-part. It handles shapes without flag
          // 8, and flag-8 shapes copied in left-hand order when the caller wants no sub-part
          // offsets, so no sub-part search is needed.
          numSubParts = 0;
          for( subPartStart = 0; subPartStart < shape.numofpts; )
          {
            // With both offset arrays given, part n maps to sub-part n, because each part here is
            // exactly one sub-part.
            if (pSubPartOffsets != null)
            {
              pSubPartOffsets[numSubParts] = pointsCopied;
              if( null != pPartOffsets)
              {
                pPartOffsets[numSubParts] = numSubParts;
              }
            }
            else if ( null != pPartOffsets)
            {
              pPartOffsets[numSubParts] = pointsCopied;
            }

            // _FindPartEnd returns the number of points from subPartStart up to the next marker or
            // the end of the shape. A result below 1 is treated as malformed data and stops the
            // copy with -2008.
            subPartEnd = _FindPartEnd(shape, subPartStart);
            if (subPartEnd < 1)
            {
              returnStatus = -2008;    /* write bad data captain! */
              return returnStatus;
            }
            _SimpleShapeUnpackCopy( shape.coord_ref, subPartEnd, rightHand,
                                    subPartStart, shape.pt, shape.zpt, shape.mval,
                                    pointsCopied, pPoints, pZeds, pMeasures );
            pointsCopied += subPartEnd;
            // Skipping count + 1 steps over the marker. Example: parts of 3 and 3 points stored as
            // 7 entries start at 0 and 4, give offsets 0 and 3, and the loop ends when
            // subPartStart reaches 8.
            subPartStart += subPartEnd + 1;
            numSubParts++;
          }
        }
        else
        {
          // the one where we might need buffering: subparts or right-handed orient
          numParts = 0;
          // Sub-parts or right-hand order need a per-part search, so parts and sub-parts are
          // counted separately.
          numSubParts = 0;
          subPartStart = 0;
          pointsCopied = 0;

          while( subPartStart < shape.numofpts )
          {
            subPartEnd = _FindPartEnd(shape, subPartStart);
            if (subPartEnd < 1)
            {
              returnStatus = -2008;    /* write bad data captain! */
              return returnStatus;
            }
            // r is the index of the part's last point. Sub-parts are searched between i and r.
            r = subPartStart + subPartEnd - 1;

            // With sub-part offsets present, the part offset is the index of the part's first
            // sub-part. Otherwise it is the part's first output point.
            if (null != pPartOffsets)
            {
              if (pSubPartOffsets != null)
              {
                pPartOffsets[numParts] = numSubParts;
              }
              else
              {
                pPartOffsets[numParts] = pointsCopied;
              }
            }

            i = subPartStart;
            // When the part spans more than 1000 index steps, _UnboostShape builds an accumulator
            // for _CountSubPartPoints. If that fails, the accumulator is dropped and the count
            // falls back to a plain scan, so the failure does not reach the caller.
            if( r - i > 1000 )
            {
              returnValue = _UnboostShape( shape, i, r, ref accum_ptr, ref accumCount );
              if( returnValue != 0 )
              {
                if( accum_ptr != null )
                {
                  accum_ptr = null;
                }
                accumCount = 0;
                returnValue = 0;
              }
            }

            while( i < r )
            {
              // Each pass counts one sub-part from i and copies exactly that many points. i then
              // jumps to the next sub-part, so every sub-part gets its own offset entry.
              subPartPoints = _CountSubPartPoints( shape, i, r, accum_ptr, accumCount );
              if( subPartPoints < 1 )
              {
                returnStatus = -2008; /* write bad data captain!*/
                return returnStatus;
              }
              if ( pSubPartOffsets != null )
                pSubPartOffsets[numSubParts] = pointsCopied;     /* record of subpart start*/

              // here is where we do the meat and potatoes part
              _SimpleShapeUnpackCopy( shape.coord_ref, subPartPoints, rightHand,
                                      i, shape.pt, shape.zpt, shape.mval,
                                      pointsCopied, pPoints, pZeds, pMeasures );
              
              pointsCopied += subPartPoints;

              i += subPartPoints;
              numSubParts++;
            }
            // r + 1 is the marker that follows the part, so r + 2 is the first point of the next
            // part.
            subPartStart = r+2;    // skip the end-of-part marker
            numParts++;
          }
        }
        returnStatus = returnValue;
      }
    }

    return returnStatus;
  }

  /// <summary>
  /// Writes the real-coordinate bounding box of the whole shape (part 0) or of one part into
  /// Extent. An empty shape gets the default envelope from ActualDefaultEnvelope.
  /// </summary>
  internal static int ShapeGetExtent(SgShapeRecord shape, int partNum, ref SgShapeEnvelope Extent)
  {
    int returnStatus, returnValue;
    ENVELOPE tempWindow;

    returnValue = 0;
    tempWindow = new ENVELOPE();

    if( _UnassignedShape(shape) == 0 )
    {
      returnStatus = -2001;
    }
    else if( partNum < 0 )
    {
      returnStatus = -2005;
    }
    else
    {
      if( 0 == shape.entity )
      {
        ActualDefaultEnvelope( ref Extent );
      }
      else if( 0 == partNum )
      {
        // part 0 nominal, just copy envelope as usual; first make sure it's okay
        if( 0 == _SnappedPointCheck(shape) )
        {
          // When _SnappedPointCheck returns 0, the shape is snapped and its window recomputed
          // before shape.win is read. A snap status of -2000 is reported as -2008.
          returnValue = _SnapShape(shape);  // fix up shape if bum
          if( 0 == returnValue )
          {
            _ComputeShapeWindow(shape, 1);
          }
          else
          {
            if( -2000 == returnValue )    // internally this means badly formed
            {
              returnValue = -2008;
            }
            returnStatus = returnValue;
            return returnStatus;
          }
        }
        // copy the shape envelope in, converting from mxy to georeal:minx
        _UnsnapBounds( shape.coord_ref.falseX, shape.coord_ref.xyUnits,
                       shape.coord_ref.xyCRound, shape.coord_ref.xyHalfSU,
                       shape.win.minx, ref Extent.minx );
        // The stored window is in integer units. Each bound is converted on its own, X bounds with
        // falseX and Y bounds with falseY, sharing the xy units, rounding and half-unit values.
        _UnsnapBounds( shape.coord_ref.falseY, shape.coord_ref.xyUnits,
                       shape.coord_ref.xyCRound, shape.coord_ref.xyHalfSU,
                       shape.win.miny, ref Extent.miny );
        _UnsnapBounds( shape.coord_ref.falseX, shape.coord_ref.xyUnits,
                       shape.coord_ref.xyCRound, shape.coord_ref.xyHalfSU,
                       shape.win.maxx, ref Extent.maxx );
        _UnsnapBounds( shape.coord_ref.falseY, shape.coord_ref.xyUnits,
                       shape.coord_ref.xyCRound, shape.coord_ref.xyHalfSU,
                       shape.win.maxy, ref Extent.maxy );
      }
      else
      {
        if( 0 != ShapeIsParametric(shape) )
        {
          // A flagged shape is one circle or ellipse, so its single part spans the whole shape.
          returnStatus = 1 == partNum ? ShapeGetExtent(shape, 0, ref Extent) : -2005;
          // For a parametric shape only part 1 exists, and its extent is the whole-shape extent.
          return returnStatus;
        }
        int startOfPart, numPoints, i, partEnd;

        // find the first point of the part
        startOfPart = _FindPartStart(shape, partNum);
        if( -1 == startOfPart )
        {
          returnStatus = -2005;    // Part number invalid for shape
          return returnStatus;
        }

        // find the number of points in the part
        numPoints = _FindPartEnd(shape, startOfPart);
        // A part with no points before its marker means the stored data is corrupt, which is
        // reported as -2008 rather than as a bad part number.
        if( numPoints < 1 )
        {
          returnStatus = -2008;    // location in mem is bad
          return returnStatus;
        }
        // find the bounding box by iterating over the points
        tempWindow.maxx = shape.pt[startOfPart].x;
        tempWindow.minx = tempWindow.maxx;
        tempWindow.maxy = shape.pt[startOfPart].y;
        tempWindow.miny = tempWindow.maxy;

        partEnd = startOfPart + numPoints;
        for( i = (startOfPart + 1); i < partEnd; i++ )
        {
          tempWindow.minx = Math.Min( tempWindow.minx, shape.pt[i].x );
          tempWindow.miny = Math.Min( tempWindow.miny, shape.pt[i].y );
          tempWindow.maxx = Math.Max( tempWindow.maxx, shape.pt[i].x );
          tempWindow.maxy = Math.Max( tempWindow.maxy, shape.pt[i].y );
        }

        // convert to real world coords
        _UnsnapBounds( shape.coord_ref.falseX, 
                       shape.coord_ref.xyUnits,
                       shape.coord_ref.xyCRound, 
                       shape.coord_ref.xyHalfSU,
                       tempWindow.minx, ref Extent.minx );

        // The part box is found on stored integer values first, and only its four corners are
        // converted, so the per-point loop does no unit conversion.
        _UnsnapBounds( shape.coord_ref.falseY, 
                       shape.coord_ref.xyUnits,
                       shape.coord_ref.xyCRound, 
                       shape.coord_ref.xyHalfSU,
                       tempWindow.miny, ref Extent.miny );

        _UnsnapBounds( shape.coord_ref.falseX, 
                       shape.coord_ref.xyUnits,
                       shape.coord_ref.xyCRound, 
                       shape.coord_ref.xyHalfSU,
                       tempWindow.maxx, ref Extent.maxx );

        _UnsnapBounds( shape.coord_ref.falseY, 
                       shape.coord_ref.xyUnits,
                       shape.coord_ref.xyCRound, 
                       shape.coord_ref.xyHalfSU,
                       tempWindow.maxy, ref Extent.maxy );
      }
      returnStatus = returnValue;
    }

    return returnStatus;
  }

  /// <summary>
  /// Returns the real-world Z range of the whole shape (part 0) or of one part. An empty shape or a
  /// shape with no Z array gets 0 for both ends, with status 0.
  /// </summary>
  internal static int ShapeGetZExtent(SgShapeRecord shape, 
                         int partNum, 
                         ref double pMinZ, 
                         ref double pMaxZ)
  {
    int returnStatus, returnValue = 0;
    long tempMinZ, tempMaxZ;

    if( _UnassignedShape(shape) == 0 )
    {
      returnStatus = -2001;
    }
    else if( partNum < 0 )
    {
      returnStatus = -2005;
    }
    else
    {
      if( 0 == shape.entity || null == shape.zpt )
      {
        pMinZ=0;
        pMaxZ=0;
      }
      else if( 0 == partNum )
      {
        // part 0 nominal, just copy from attributes
        if( 0 == _SnappedPointCheck(shape) )
        {
          // This mirrors the envelope path: the shape is snapped and shape.minz and shape.maxz
          // recomputed before they are read, and -2000 from the snap becomes -2008.
          returnValue = _SnapShape(shape);
          if( 0 == returnValue ) // fix up shape if bum
          {
            _ComputeShapeWindow(shape, 1);
          }
          else
          {
            if( -2000 == returnValue )
            {
              returnValue = -2008;
            }
            returnStatus = returnValue;
            return returnStatus;
          }
        }

        // copy the min/max Z vals in, converting from zs to georeal:pMinZ
        _UnsnapBounds( shape.coord_ref.falseZ, shape.coord_ref.zUnits,
                       shape.coord_ref.zCRound, shape.coord_ref.zHalfSU,
                       shape.minz, ref pMinZ );
        _UnsnapBounds( shape.coord_ref.falseZ, shape.coord_ref.zUnits,
                       shape.coord_ref.zCRound, shape.coord_ref.zHalfSU, shape.maxz,
                       ref pMaxZ );
      }
      else
      {
        int i, startOfPart, numPoints, partEnd;

        if( 0 != ShapeIsParametric(shape) ) 
        {
          // Shapes flagged by ShapeIsParametric take their per-part Z range from a separate routine, and its
          // status is returned directly.
          returnStatus = _ComputeBoostPartZRange(shape, partNum, ref pMinZ, ref pMaxZ);
          return returnStatus;
        }

        // The part walk matches ShapeGetExtent, using zpt instead of the XY points.
        startOfPart = _FindPartStart(shape, partNum);
        if( -1 == startOfPart )
        {
          returnStatus = -2005;    // Part number invalid for shape
          return returnStatus;
        }

        numPoints = _FindPartEnd(shape, startOfPart);
        if( numPoints < 1 )
        {
          returnStatus = -2008;    // location in mem is bad
          return returnStatus;
        }

        // Stored Z values are integers, so min and max are tracked as long and converted once at
        // the end with the Z origin, units, rounding and half unit.
        tempMaxZ = shape.zpt[startOfPart];
        tempMinZ = tempMaxZ;
        partEnd = startOfPart + numPoints;
        for( i=(startOfPart+1); i<partEnd; i++ )
        {
          tempMinZ = tempMinZ >= shape.zpt[i] ? shape.zpt[i] : tempMinZ;
          tempMaxZ = tempMaxZ <= shape.zpt[i] ? shape.zpt[i] : tempMaxZ;
        }
        _UnsnapBounds( shape.coord_ref.falseZ, 
                       shape.coord_ref.zUnits, 
                       shape.coord_ref.zCRound,
                       shape.coord_ref.zHalfSU, 
                       tempMinZ, ref pMinZ );
        _UnsnapBounds( shape.coord_ref.falseZ, 
                       shape.coord_ref.zUnits, 
                       shape.coord_ref.zCRound,
                       shape.coord_ref.zHalfSU, 
                       tempMaxZ, ref pMaxZ );
      }
      returnStatus = returnValue;
    }

    return returnStatus;
  }

  /// <summary>
  /// Returns the real-world measure range of the whole shape or of one part. When the shape is
  /// empty or has no measures, both ends get the marker value from _NaNMeasureMarker instead of a
  /// number.
  /// </summary>
  internal static int ShapeGetMeasureExtent(SgShapeRecord shape, 
                         int partNum, 
                         ref double pMinMeasure, 
                         ref double pMaxMeasure)
  {
    int returnStatus, returnValue = 0;
    long tempMinMeasure, tempMaxMeasure;

    if( _UnassignedShape(shape) == 0 )
    {
      returnStatus = -2001;
    }
    else if( partNum < 0 )
    {
      returnStatus = -2005;
    }
    else
    {
      if( 0 == shape.entity || null == shape.mval )
      {
        _NaNMeasureMarker(ref pMinMeasure);
        _NaNMeasureMarker(ref pMaxMeasure);
      }
      else if( 0 == partNum )
      {
        // part 0 nominal, just copy from attributes
        if( 0 == _SnappedPointCheck(shape) )
        {
          // As for Z, a shape that fails _SnappedPointCheck is snapped and its window rebuilt
          // before min_measure and max_measure are read, with -2000 reported as -2008.
          returnValue = _SnapShape(shape);
          if( 0 == returnValue ) // fix up shape if bum
          {
            _ComputeShapeWindow(shape, 1);
          }
          else
          {
            if( -2000 == returnValue )
            {
              returnValue = -2008;
            }
            returnStatus = returnValue;
            return returnStatus;
          }
        }

        // copy the min/max measure vals in, converting to georeal
        _UnsnapBounds( shape.coord_ref.falseM, 
                       shape.coord_ref.mUnits,
                       shape.coord_ref.mCRound, 
                       shape.coord_ref.mHalfSU,
                       shape.min_measure, ref pMinMeasure );

        _UnsnapBounds( shape.coord_ref.falseM, 
                       shape.coord_ref.mUnits,
                       shape.coord_ref.mCRound, 
                       shape.coord_ref.mHalfSU, 
                       shape.max_measure, ref pMaxMeasure );
      }
      else
      {
        int startOfPart, numPoints, i, partEnd;

        if( 0 != ShapeIsParametric(shape) )
        {
          // As with Z, shapes flagged by ShapeIsParametric take their per-part measure range from a separate
          // routine.
          returnStatus = _ComputeBoostPartMeasureRange(shape, partNum, ref pMinMeasure, ref pMaxMeasure);
          return returnStatus;
        }

        // find the first point of the part
        startOfPart = _FindPartStart(shape, partNum);
        if( -1 == startOfPart )
        {
          returnStatus = -2005;    // Part number invalid for shape
          return returnStatus;
        }

        // find the number of points in the part
        numPoints = _FindPartEnd(shape, startOfPart);
        if( numPoints < 1 )
        {
          returnStatus = -2008;    // location in mem is bad
          return returnStatus;
        }

        // find the measure range by iterating over the points
        tempMaxMeasure = shape.mval[startOfPart];
        tempMinMeasure = tempMaxMeasure;

        partEnd = startOfPart + numPoints;
        for( i=(startOfPart+1); i<partEnd; i++ )
        {
          if( shape.mval[i] == -1 )
          {
            continue;
          }

          // If the part's first measure was -1, the first later value that is not -1 seeds both
          // min and max. If every measure is -1, both ends stay -1 and are converted as they are.
          if( tempMinMeasure == -1 )
          {
            tempMaxMeasure = shape.mval[i];
            tempMinMeasure = tempMaxMeasure;
            continue;
          }

          tempMinMeasure = tempMinMeasure >= shape.mval[i] ? shape.mval[i] : tempMinMeasure;
          tempMaxMeasure = tempMaxMeasure <= shape.mval[i] ? shape.mval[i] : tempMaxMeasure;
        }
        _UnsnapBounds( shape.coord_ref.falseM, 
                       shape.coord_ref.mUnits, 
                       shape.coord_ref.mCRound,
                       shape.coord_ref.mHalfSU, 
                       tempMinMeasure, ref pMinMeasure );
        _UnsnapBounds( shape.coord_ref.falseM, 
                       shape.coord_ref.mUnits, 
                       shape.coord_ref.mCRound,
                       shape.coord_ref.mHalfSU, 
                       tempMaxMeasure, ref pMaxMeasure );
      }
      returnStatus = returnValue;
    }

    return returnStatus;
  }

  /// <summary>
  /// Copies the shape's coordinate reference into coordRef with _CopyShapeCoordRef and returns that
  /// call's status.
  /// </summary>
  internal static int ShapeGetCoordRef(SgShapeRecord shape, SgCoordRefRecord coordRef)
  {
    int returnStatus, returnValue;

    returnValue = 0;

    if( _UnassignedShape(shape) == 0 )
    {
      returnStatus = -2001;
    }
    else
    {
      returnValue = _CopyShapeCoordRef( shape.coord_ref, coordRef );
      returnStatus = returnValue;
    }

    return returnStatus;
  }

  /// <summary>
  /// Returns 1 only for a shape that passes _UnassignedShape and has entity flag 1; any other shape
  /// gives 0.
  /// </summary>
  internal static int gt(SgShapeRecord shape)
  {
    int returnStatus;

    if( _UnassignedShape(shape) != 0 && (shape.entity & 1) != 0 )
    {
      returnStatus = 1;
    }
    else
    {
      returnStatus = 0;
    }

    return returnStatus;
  }

  /// <summary>
  /// Returns 1 when the shape passes _UnassignedShape and its entity is 0, the same value the
  /// readers above treat as having no points.
  /// </summary>
  internal static int ShapeIsEmpty(SgShapeRecord shape)
  {
    int returnStatus;

    if( _UnassignedShape(shape) != 0 && 0 == shape.entity )
    {
      returnStatus = 1;
    }
    else
    {
      returnStatus = 0;
    }

    return returnStatus;
  }

  /// <summary>
  /// Returns 1 for a shape with entity flag 256, the flag that makes ShapeGetNumPoints subtract
  /// marker entries.
  /// </summary>
  internal static int ShapeIsMultipart(SgShapeRecord shape)
  {
    int returnStatus;

    if( _UnassignedShape(shape) != 0 && (shape.entity & 256) != 0 )
    {
      returnStatus = 1;
    }
    else
    {
      returnStatus = 0;
    }

    return returnStatus;
  }

  /// <summary>
  /// Z support is shown only by whether zpt is allocated. The builders set zpt to null when no Z
  /// input is given.
  /// </summary>
  internal static int ShapeHasZ(SgShapeRecord shape)
  {
    int returnStatus;

    if( _UnassignedShape(shape) != 0 && null != shape.zpt )
    {
      returnStatus = 1;
    }
    else
    {
      returnStatus = 0;
    }

    return returnStatus;
  }

  /// <summary>
  /// Measure support is shown only by whether mval is allocated, set up the same way as zpt.
  /// </summary>
  internal static int ShapeHasMeasures(SgShapeRecord shape)
  {
    int returnStatus;

    if( _UnassignedShape(shape) != 0 && null != shape.mval )
    {
      returnStatus = 1;
    }
    else
    {
      returnStatus = 0;
    }

    return returnStatus;
  }


  /// <summary>
  /// Unlike its neighbours, this check does not call _UnassignedShape. It needs both a non-null
  /// param_shape and bit 256 of status_mask.
  /// </summary>
  internal static int ShapeIsParametric(SgShapeRecord shape)
  {
    int returnStatus;

    if ( shape.param_shape != null && (shape.status_mask & 256) != 0 )
    {
      returnStatus = 1;
    }
    else
    {
      returnStatus = 0;
    }

    return returnStatus;
  }


  /// <summary>
  /// Returns 1 only when the shape passes _UnassignedShape and _Is3DShape reports nonzero. The
  /// polygon builders refuse such targets with -2036.
  /// </summary>
  internal static int ShapeIs3D(SgShapeRecord shape)
  {
    int returnStatus;

    if( _UnassignedShape(shape) != 0 && _Is3DShape(shape) != 0 )
    {
      returnStatus = 1;
    }
    else
    {
      returnStatus = 0;
    }

    return returnStatus;
  }

  /// <summary>
  /// Builds tgtShape from numPoints input points with _06PointsToShape, then validates it with
  /// _2SanityCheck.
  /// </summary>
  internal static int ShapeGeneratePoint(int numPoints, 
                SgSimpleShapePoint [] pPoints,
                double[] pZeds, 
                double[] pMeasures, 
                SgShapeRecord tgtShape)
  {
    int returnStatus, validationCode;

    // A build failure is returned as is, and the target is not cleared here.
    returnStatus = _06PointsToShape(numPoints, pPoints, pZeds, pMeasures, tgtShape);
    if( 0 != returnStatus )
    {
      return returnStatus;
    }

    validationCode = _2SanityCheck(tgtShape);
    if( 0 != validationCode )
    {
       _ZapShape(tgtShape);
       // A failed check clears the target, and the status values -2000 and -2008 are both reported
       // to the caller as -2004.
       if( -2000 == validationCode || -2008 == validationCode )
       {
          validationCode = -2004;
       }
    }
    returnStatus = validationCode;
    return returnStatus;
  }

  internal static int ShapeGenerateLine(int numPoints,
               int numParts, 
               int [] pPartOffsets,
               SgSimpleShapePoint [] pPoints,
               double [] pZeds, 
               double [] pMeasures, 
               SgShapeRecord tgtShape)
  {
    int returnStatus;

    // Line and polygon builders share this generator and differ only in the type code passed: 2
    // here, 4 in ShapeGenerateSimpleLine.
    returnStatus = _ZLineGen2Line(numPoints, 
                                  numParts, 
                                  pPartOffsets,
                                  pPoints, 
                                  pZeds, 
                                  pMeasures, 
                                  2, tgtShape);

    return returnStatus;
  }

  /// <summary>
  /// Same generator as ShapeGenerateLine, with type code 4 instead of 2.
  /// </summary>
  internal static int ShapeGenerateSimpleLine(int numPoints,
               int numParts, 
               int [] pPartOffsets,
               SgSimpleShapePoint [] pPoints,
               double [] pZeds, 
               double [] pMeasures, 
               SgShapeRecord tgtShape)
  {
    int returnStatus;

    returnStatus = _ZLineGen2Line(numPoints, 
                                  numParts, 
                                  pPartOffsets,
                                  pPoints, 
                                  pZeds, 
                                  pMeasures, 
                                  4, tgtShape);

    return returnStatus;
  }

  /// <summary>
  /// Builds a cleaned line in three stages, each with its own shape record. The raw points are
  /// packed into ptShape with type 4. _PZLineCleanse then cleans ptShape into ptShape2. Finally,
  /// _CleanShape2Polyline writes the polyline into tgtShape.
  /// </summary>
  internal static int ShapeGenerateCleanSimpleLine(int numPoints,
               int numParts, 
               int [] pPartOffsets,
               SgSimpleShapePoint [] pPoints,
               double [] pZeds, 
               double [] pMeasures, 
               SgShapeRecord tgtShape)
  {
    int returnStatus, returnValue;
    SgShapeRecord  ptShape, ptShape2;

    // Both scratch shapes copy the target's coord_ref, so all three stages share one coordinate
    // system.
    returnStatus = _NewValidShape(tgtShape.coord_ref, out ptShape);
    if( 0 != returnStatus ) 
    {
       _ZapShape(tgtShape);
       return returnStatus;    // drop out on error
    }

    returnValue = _ZPolyGen2PZLine( numPoints, 
                                    numParts, 
                                    pPartOffsets,
                                    pPoints,
                                    pZeds, 
                                    pMeasures,
                                    4, ptShape );
    // When the first packing stage fails, its status is returned and the target is left as it was.
    // The later stages clear it on failure.
    if( 0 != returnValue )
    {
       return returnValue;             /* due respect to client*/
    }

    returnStatus = _NewValidShape(tgtShape.coord_ref, out ptShape2);
    if( 0 != returnStatus )
    {
       _ZapShape(tgtShape);
       return returnStatus;    // drop out on error
    }

    returnValue = _PZLineCleanse(ptShape, ptShape2);
    if( 0 != returnValue )
    {
       _ZapShape(tgtShape);
       return returnValue;
    }
    // Any failure here clears the target, and -2000 or -2008 is reported as -2004, as in the other
    // builders.
    returnValue = _CleanShape2Polyline(ptShape, ptShape2, tgtShape);
    if( 0 != returnValue )
    {
       _ZapShape(tgtShape);
       if( -2000 == returnValue || -2008 == returnValue )
       {
          returnValue = -2004;
       }
    }
    // A result carrying flag 2 has it replaced by flag 4, so this builder's output is typed like
    // ShapeGenerateSimpleLine's.
    if( (tgtShape.entity & 2) != 0 )
    {
       tgtShape.entity -= (2);
       tgtShape.entity += (4);
    }
    returnStatus = returnValue;

    return returnStatus;
  }

  /// <summary>
  /// Packs a polygon from numPoints input points split into numParts parts. pPartOffsets gives the
  /// input index where each part starts, and may be null only for a single part. If the packed
  /// shape fails _2SanityCheck, the whole build is retried through ShapeGeneratePolygonByParts.
  /// </summary>
  internal static int ShapeGeneratePolygon(int numPoints,
               int numParts, 
               int [] pPartOffsets,
               SgSimpleShapePoint [] pPoints,
               double [] pZeds, 
               double [] pMeasures, 
               SgShapeRecord tgtShape)
  {
    int returnStatus, returnValue;
    int i, bufSize, ptsToCopy, copyOffset;
    int zCoord = 0, mCoord = 0;

    // The checks run in order, so the first failing one sets the status: unassigned target, then
    // empty counts, then a missing points array, then missing offsets, then a 3D target.
    if( _UnassignedShape(tgtShape) == 0 )
    {
      returnStatus = -2001;
    }
    else if( numPoints < 1 || numParts < 1 )
    {
      returnStatus = -2003;
    }
    else if( null == pPoints )
    {
      returnStatus = -2002;
    }
    else if( numParts > 1 && pPartOffsets == null )
    {
      returnStatus = -2002;
    }
    else if( 0 != _Is3DShape(tgtShape) )
    {
      returnStatus = -2036;
    }
    else
    {
      if( numParts > 1 )
      {
        for( i=0; i<numParts; i++ )
        {
          // Only the upper bound of each offset is checked. The code does not check whether
          // offsets are ascending or nonnegative.
          if( pPartOffsets[i] >= numPoints )
          {
            returnStatus = -2019;
            return returnStatus;
          }
        }
      }

      // The target is cleared before any allocation, so a failure from here on leaves it empty
      // rather than holding old data.
      _ZapShape(tgtShape);
      // check the z's and m's
      if( pZeds == null )
      {
        // A null input array leaves the matching target array null, so ShapeHasZ and
        // ShapeHasMeasures later report 0.
        tgtShape.zpt = null;
      }
      else
      {
        zCoord = 1;
      }

      if( pMeasures == null )
      {
        tgtShape.mval = null;
      }
      else
      {
        mCoord = 1;
      }
      // The capacity estimate works out to more than the input count plus one marker per part.
      // Example: 9 points in 2 parts give (9 / 3 + 1) * 4 + 2 = 18 entries.
      bufSize = (numPoints / 3 + 1) * 4 + numParts;    // estimate max needed
      returnValue = _ExpandShapePointMemory(tgtShape, bufSize, zCoord, mCoord);
      if( 0 != returnValue )
      {
        returnStatus = returnValue;
        return returnStatus;
      }

      tgtShape.numofpts = 0;
      for( i=0; i<numParts; i++ )
      {
        if( i != 0 )
        {                     // append an end-of-part marker
          // This is the marker layout that _FindPartEnd stops at and that the readers skip: x =
          // -1, y = 0, Z 0 and measure -1.
          tgtShape.pt[tgtShape.numofpts].x = -1;
          tgtShape.pt[tgtShape.numofpts].y = 0;
          if( zCoord != 0)
          {
            tgtShape.zpt[tgtShape.numofpts] = 0;
          }
          if( mCoord != 0)
          {
            tgtShape.mval[tgtShape.numofpts] = -1;
          }
          tgtShape.numofpts++;
        }

        copyOffset = numParts > 1 ?pPartOffsets[i]: 0;    // start of this part
        if( numParts == 1 )   // figure size of this part
        {
          ptsToCopy = numPoints;    // only one part = full shape
        }
        else if( i < (numParts - 1) )
        {
          // A part's size is the gap to the next offset, and the last part runs to numPoints.
          // Example: offsets {0, 5} with 9 points give 5 and 4 points, stored as 5 + 1 marker + 4
          // = 10 entries.
          ptsToCopy = pPartOffsets[i+1] - pPartOffsets[i];
        }
        else
        {
          ptsToCopy = numPoints - pPartOffsets[i];
        }

        // Points are packed into integer units at the current end of the stored arrays, right
        // after any marker just written.
        returnValue = _SimpleShapeCopyPack(tgtShape.coord_ref, ptsToCopy, copyOffset,
          pPoints, pZeds, pMeasures, tgtShape.numofpts, tgtShape.pt, tgtShape.zpt, tgtShape.mval);
        if( 0 != returnValue )
        {
          _ZapShape(tgtShape);
          returnStatus = returnValue;
          return returnStatus;
        }
        tgtShape.numofpts += ptsToCopy;
      }

      // Flag 8 marks a polygon, and flag 256 is added only when there is more than one part.
      if( numParts > 1 )
      { 
        tgtShape.entity = (short)(8|256);
      }
      else
      { 
        tgtShape.entity = (short)(8);
      }

      returnValue = _2SanityCheck(tgtShape);
      if( 0 == returnValue )
      {
        returnStatus = returnValue;
        return returnStatus;
      }

      // retry by building the shape part by part
      int reportOriginalError = -2035 == returnValue ? 1 : 0;
      // reportOriginalError keeps a first -2035 result, so the caller still gets -2035 if the
      // retry fails with a different status.
      _ZapShape(tgtShape);
      // The retry goes through ShapeGeneratePolygonByParts, which packs and checks each part on its own before joining
      // them.
      returnValue = ShapeGeneratePolygonByParts(numPoints, numParts, pPartOffsets, pPoints, pZeds, pMeasures, tgtShape);
      // A failing retry returns its status without running a second sanity check.
      if( 0 != returnValue )
      {
        if( reportOriginalError != 0 )
        {
          returnValue = -2035;
        }
        returnStatus = returnValue;
        return returnStatus;
      }

      // A retry that succeeded is checked again. -2000 and -2008 become -2004, and any other
      // failure becomes -2035 when the first check gave -2035.
      returnValue = _2SanityCheck(tgtShape);
      if( 0 != returnValue )
      {
        _ZapShape(tgtShape);
        if( -2000 == returnValue || -2008 == returnValue )
        {
          returnValue = -2004;
        }
        else if( reportOriginalError != 0 )
        {
          returnValue = -2035;
        }
      }

      returnStatus = returnValue;
    }

    return returnStatus;
  }

  /// <summary>
  /// Packs the input exactly as ShapeGeneratePolygon does. It then snaps the shape and rebuilds it
  /// through a scratch point shape instead of running a sanity check and retrying.
  /// </summary>
  internal static int ShapeGenerateCleanPolygon(int numPoints,
               int numParts, 
               int [] pPartOffsets,
               SgSimpleShapePoint [] pPoints,
               double [] pZeds, 
               double [] pMeasures, 
               SgShapeRecord tgtShape)
  {
    int returnStatus, returnValue;
    int i, bufSize, ptsToCopy, copyOffset;
    int zCoord = 0, mCoord = 0;

    if( _UnassignedShape(tgtShape) == 0 )
    {
      returnStatus = -2001;
    }
    else if( numPoints < 1 || numParts < 1 )
    {
      returnStatus = -2003;
    }
    else if( null == pPoints )
    {
      returnStatus = -2002;
    }
    else if( numParts > 1 && pPartOffsets == null )
    {
      returnStatus = -2002;
    }
    else if( 0 != _Is3DShape(tgtShape) )
    {
      returnStatus = -2036;
    }
    else
    {
      if( numParts > 1 )
      {
        for( i=0; i<numParts; i++ )
        {
          if( pPartOffsets[i] >= numPoints )
          {
            returnStatus = -2019;
            return returnStatus;
          }
        }
      }

      _ZapShape(tgtShape);
      // check the z's and m's
      if( pZeds == null )
      {
        tgtShape.zpt = null;
      }
      else
      {
        zCoord = 1;
      }

      if( pMeasures == null )
      {
        tgtShape.mval = null;
      }
      else
      {
        mCoord = 1;
      }
      bufSize = (numPoints / 3 + 1) * 4 + numParts;    // estimate max needed
      returnValue = _ExpandShapePointMemory(tgtShape, bufSize, zCoord, mCoord);
      if( 0 != returnValue )
      {
        returnStatus = returnValue;
        return returnStatus;
      }

      tgtShape.numofpts = 0;
      for( i=0; i<numParts; i++ )
      {
        if( i != 0 )
        {                     // append an end-of-part marker
          tgtShape.pt[tgtShape.numofpts].x = -1;
          tgtShape.pt[tgtShape.numofpts].y = 0;
          if( zCoord != 0)
          {
            tgtShape.zpt[tgtShape.numofpts] = 0;
          }
          if( mCoord != 0)
          {
            tgtShape.mval[tgtShape.numofpts] = -1;
          }
          tgtShape.numofpts++;
        }

        copyOffset = numParts > 1 ?pPartOffsets[i]: 0;    // start of this part
        if( numParts == 1 )   // figure size of this part
        {
          ptsToCopy = numPoints;    // only one part = full shape
        }
        else if( i < (numParts - 1) )
        {
          ptsToCopy = pPartOffsets[i+1] - pPartOffsets[i];
        }
        else
        {
          ptsToCopy = numPoints - pPartOffsets[i];
        }

        returnValue = _SimpleShapeCopyPack(tgtShape.coord_ref, ptsToCopy, copyOffset,
          pPoints, pZeds, pMeasures, tgtShape.numofpts, tgtShape.pt, tgtShape.zpt, tgtShape.mval);

        if( 0 != returnValue )
        {
          _ZapShape(tgtShape);
          returnStatus = returnValue;
          return returnStatus;
        }
        tgtShape.numofpts += ptsToCopy;
      }
      tgtShape.entity = (short)(8);
      if(1 == numParts)
      {
        tgtShape.entity = (short)(8);
      }
      else
      {
        tgtShape.entity = (short)(8|256);
      }

      // Snapping and computing the window must come before _BuildAndCompress reads the packed
      // target.
      returnValue = _SnapShape(tgtShape);
      if( 0 != returnValue )
      {
        _ZapShape(tgtShape);
        returnStatus = returnValue;
        return returnStatus;
      }
      _ComputeShapeWindow(tgtShape, 1);
      SgShapeRecord  ptShape;
      int retVal;

      // build a point shape from your points and count parts
      retVal = _NewValidShape(tgtShape.coord_ref, out ptShape);
      // The scratch shape shares the target's coord_ref and Z/measure layout so that points can
      // move between the two without conversion.
      if( 0 != retVal )
      {
        _ZapShape(tgtShape);
        returnStatus = retVal;
        return returnStatus;
      }

      // Twice the packed count is reserved, which leaves room for the extra points added while the
      // scratch shape is built.
      retVal = _ExpandShapePointMemory(ptShape, tgtShape.numofpts * 2, zCoord, mCoord);
      if( 0 != retVal )
      {
        _ZapShape(tgtShape);
        returnStatus = retVal;
        return returnStatus;
      }
      // ready to copy over points and add in end-to-end pts
      retVal = _BuildAndCompress(tgtShape, ptShape);
      // The result is written back into tgtShape only if the scratch build succeeded. Either
      // failure clears the target.
      if( retVal == 0 )
        retVal = _SimpleChps2Chp(ptShape, tgtShape);
      returnValue = retVal;
      if( 0 != returnValue )
      {
        _ZapShape(tgtShape);
      }
      returnStatus = returnValue;
      return returnStatus;
    }

    return returnStatus;
  }

  /// <summary>
  /// Builds a polygon one part at a time. Each part is packed into the start of tgtShape's own
  /// arrays, snapped and quality-checked on its own, and appended to staging buffers with a marker
  /// before it. The staging buffers are finally copied back and checked as a whole with
  /// _CheckPackedShapeAgainstClones.
  /// </summary>
  internal static int ShapeGeneratePolygonByParts(int numPoints,
               int numParts, 
               int [] pPartOffsets,
               SgSimpleShapePoint [] pPoints,
               double [] pZeds, 
               double [] pMeasures, 
               SgShapeRecord tgtShape)
  {
    int returnStatus, returnValue;
    int i, bufSize, ptsToCopy, ptsTotal, copyOffset;
    int zCoord, mCoord;
    long[] mchpbuff = null, zchpbuff = null;
    SgSimpleIntPoint[] gchpbuff = null;

    if( _UnassignedShape(tgtShape) == 0 )
    {
      returnStatus = -2001;
    }
    else if( numPoints < 1 || numParts < 1 )
    {
      returnStatus = -2003;
    }
    else if( null == pPoints )
    {
      returnStatus = -2002;
    }
    else if( numParts > 1 && null == pPartOffsets )
    {
      returnStatus = -2002;
    }
    else if( 0 != _Is3DShape(tgtShape) )
    {
      returnStatus = -2036;
    }
    else
    {
      if( numParts > 1 )
      {
        for( i=0; i<numParts; i++ )
        {
          if( pPartOffsets[i] >= numPoints )
          {
            returnStatus = -2019;
            return returnStatus;
          }
        }
      }

      _ZapShape(tgtShape);
      // check the z's and m's
      zCoord = pZeds == null ? 0 : 1;
      // zCoord and mCoord say whether Z and measures are present, and they control both allocation
      // and every copy below.
      if( zCoord == 0 )
        tgtShape.zpt = null;
      mCoord = pMeasures == null ? 0 : 1;
      if( mCoord == 0 )
        tgtShape.mval = null;
      bufSize = (numPoints / 3 + 1) * 4 + numParts;    // estimate max needed
      returnValue = _ExpandShapePointMemory(tgtShape, bufSize, zCoord, mCoord);
      if( 0 != returnValue )
      {
        returnStatus = returnValue;
        return returnStatus;
      }

      if( numParts > 1 )
      {
        // Staging is needed only for several parts, because each part reuses the target's arrays
        // from index 0 and would overwrite the part before it. Example: 9 points in 2 parts give
        // (9 / 2 + 1) * 4 + 2 = 22 staging entries.
        ptsTotal = (numPoints / 2 + 1) * 4 + numParts;
        gchpbuff = new SgSimpleIntPoint[ptsTotal];    // new ptr storage
        if (zCoord != 0)
        {
          zchpbuff = new long[ptsTotal];    // new ptr storage
        }
        else
        {
          zchpbuff = null;
        }
        if (mCoord != 0)
        {
          mchpbuff = new long[ptsTotal];    // new ptr storage
        }
        else
        {
          mchpbuff = null;
        }
      }
      // bufSize is reused from here on as the number of entries already staged.
      bufSize = 0;
      for( i=0; i<numParts; i++ )
      {
        copyOffset = numParts > 1 ?pPartOffsets[i]: 0;    // start of this part
        if( numParts == 1 )   // figure size of this part
        {
          ptsToCopy = numPoints;    // only one part = full shape
        }
        else if( i < (numParts - 1) )
        {
          ptsToCopy = pPartOffsets[i+1] - pPartOffsets[i];
        }
        else
        {
          ptsToCopy = numPoints - pPartOffsets[i];
        }

        // The destination index is 0, so each part overwrites the target's arrays, and the target
        // briefly holds only this part.
        returnValue = _SimpleShapeCopyPack(tgtShape.coord_ref, ptsToCopy, copyOffset,
          pPoints, pZeds, pMeasures, 0, tgtShape.pt, tgtShape.zpt, tgtShape.mval);
        if( 0 != returnValue )
        {
          _ZapShape(tgtShape);
          returnStatus = returnValue;
          return returnStatus;
        }
        // The target is typed as a single-part polygon with this part's count so that _SnapShape
        // and _HighQualityShapeCheck judge the part alone.
        tgtShape.entity = (short)(8);
        tgtShape.numofpts = ptsToCopy;

        returnValue = _SnapShape(tgtShape);
        if( 0 != returnValue )
        {
          _ZapShape(tgtShape);
          returnStatus = returnValue;
          return returnStatus;
        }
      
        if( (returnValue = _HighQualityShapeCheck(tgtShape)) != 0)
        {
            _ZapShape(tgtShape);
            returnStatus = returnValue;
            return returnStatus;
        }

        // A single part skips staging and stays in the target arrays as snapped and checked.
        if(numParts > 1)
        {
          if( i != 0 )
          {                     // append an end-of-part marker
            gchpbuff[bufSize].x = -1;
            gchpbuff[bufSize].y = 0;
            if( zCoord != 0 )
            {
              zchpbuff[bufSize] = 0;
            }
            if( mCoord != 0 )
            {
              mchpbuff[bufSize] = -1;
            }
            bufSize++;
          }
          // The snapped count is copied, which can differ from ptsToCopy, and bufSize advances by
          // that same count.
          System.Array.Copy( tgtShape.pt, 0, gchpbuff, bufSize, tgtShape.numofpts);
          if (zCoord != 0)
            {
              System.Array.Copy( tgtShape.zpt, 0, zchpbuff, bufSize, tgtShape.numofpts);
            }
          if (mCoord != 0)
            {
              System.Array.Copy( tgtShape.mval, 0, mchpbuff, bufSize, tgtShape.numofpts);
            }
        }
        bufSize += tgtShape.numofpts;
      }

      // The staged parts, markers included, replace the last part left in the target arrays.
      if(numParts > 1)
      {
        System.Array.Copy( gchpbuff, 0, tgtShape.pt, 0, bufSize);
        if (zCoord != 0)
          {
            System.Array.Copy( zchpbuff, 0, tgtShape.zpt, 0, bufSize);
          }
        if (mCoord != 0)
          {
            System.Array.Copy( mchpbuff, 0, tgtShape.mval, 0, bufSize);
          }
      }

      // numofpts counts markers as well as points, matching the layout that the readers walk.
      tgtShape.numofpts = bufSize;
      if(1 == numParts)
      {
        tgtShape.entity = (short)(8);
      }
      else
      {
        tgtShape.entity = (short)(8|256);
      }
      // A failed final check clears the target, and -2000 or -2008 is reported as -2004.
      if((returnValue = _CheckPackedShapeAgainstClones(tgtShape)) != 0)
      {
            _ZapShape(tgtShape);
            if((-2000 == returnValue || -2008 == returnValue))
            {
                returnValue = -2004;
            }
            returnStatus = returnValue;
            return returnStatus;
      }

      returnStatus = 0;
      return returnStatus;
    }
    return returnStatus;
  }


   /// <summary>
   /// Builds the target from Extent with _CreateRectShape and returns that call's status if it
   /// fails, without clearing the target.
   /// </summary>
   internal static int ShapeGenerateRectangle(ref SgShapeEnvelope Extent, SgShapeRecord tgtShape)
   {
     int returnStatus, returnValue;
     returnValue = _CreateRectShape(ref Extent, tgtShape);

     if( 0 != returnValue )
     {
       returnStatus = returnValue;
       return returnStatus;
     }
     // A rectangle that fails _2SanityCheck clears the target, with -2000 and -2008 reported as
     // -2004.
     returnValue = _2SanityCheck(tgtShape);
     if(0 != returnValue)
     {
       _ZapShape(tgtShape);
       if((-2000 == returnValue || -2008 == returnValue))
       {
         returnValue = -2004;
       }
     }
    returnStatus = returnValue;
    return returnStatus;
   }
}
