/*
 * Splits pairs of shapes into common parts and remainders, builds shapes from raw point arrays or
 * an envelope, and converts shapes to and from a little-endian binary layout held in byte arrays.
 * The combine methods reset their outputs, run an overlay routine that fills an OVERLAYINFO, and
 * copy the primary remainder, common area and secondary remainder into caller-supplied records,
 * creating common shapes with ShapeCreate. The builders validate the target, refuse read-only
 * shapes, call ShapeMakeEmpty and ShapeAllocate, convert points through ni, and then set numofpts
 * and entity. Reading dispatches on the leading type word and finishes each geometry with no().
 * Writing computes the needed size with jp and checks it against alloc_size before writing any
 * bytes. Every method reports failure as a nonzero int code.
 */
using System.IO;

internal partial class Module
{
  /// <summary>
  /// Sorts each input point into commonShapes[0] or pointRemainder, one point at a time.
  /// polyRemainder is only handed to sg_AllocCombinationOutputs and sg_ClearCombinationOutputs.
  /// Example: points (1,1) and (50,50) against a polygon whose window spans 0..10 on both axes:
  /// (50,50) fails the window test and goes straight to the remainder without calling mh, while
  /// (1,1) is tested by mh.
  /// </summary>
  internal static int sg_CombinePointArea(SolriRo.SgShapeRecord pointShape,SolriRo.SgShapeRecord polyShape,
                         SolriRo.SgShapeRecord pointRemainder,
                         ref SolriRo.SgShapeRecord[] commonShapes,
                         SolriRo.SgShapeRecord polyRemainder)
  {
    int retval,j;
    // commonPoints refers to the same record as commonShapes[0], so points appended through it
    // appear in the caller's array.
    SolriRo.SgShapeRecord commonPoints;
    SolriRo.SgShapeRecord helper;
    int status = 0;
    // control_mask is created once, zero-filled, and passed unchanged to mh for every point.
    int[,] control_mask = new int[3,3];
    // helper is a reusable one-point shape. Each candidate point is copied into it so that mh
    // tests a single point against the polygon. It shares pointShape's coord_ref, so its integer
    // coordinates mean the same as the source's.
    helper = new SolriRo.SgShapeRecord();
    helper.entity = (short)SolriRo.EntityType.eSgPointEntity;
    helper.numofpts = 1;
    helper.coord_ref = pointShape.coord_ref;
    helper.pt = new SolriRo.SgSimpleIntPoint[1];
    retval = sg_AllocCombinationOutputs(pointShape,polyShape,pointRemainder,
                ref commonShapes,polyRemainder);
    if(retval != 0)
    {
      return retval;
    }
    // sg_AllocCombinationOutputs must have allocated commonShapes with at least one element, or this index fails.
    commonPoints = commonShapes[0];
    int inPoly = 0;
    for(j = 0; j < pointShape.numofpts; j++)
    {
      // inPoly is reset for each point, so a point skipped by the window test always counts as
      // outside.
      inPoly = 0;
      // The bounds test is inclusive, so a point lying exactly on the polygon's window edge still
      // reaches mh.
      if(pointShape.pt[j].x >= polyShape.win.minx && pointShape.pt[j].x <= polyShape.win.maxx && pointShape.pt[j].y >= polyShape.win.miny && pointShape.pt[j].y <= polyShape.win.maxy)
      {
        helper.pt[0].x = pointShape.pt[j].x;
        helper.pt[0].y = pointShape.pt[j].y;
        // helper's window collapses to the single point, keeping its envelope consistent with its
        // one vertex.
        helper.win.minx = helper.pt[0].x;
        helper.win.maxx = helper.pt[0].x;
        helper.win.miny = helper.pt[0].y;
        helper.win.maxy = helper.pt[0].y;
        retval = mh(helper,polyShape,control_mask,ref status);
        if(retval != 0)
        {
          // If mh fails, all outputs are cleared and mh's own code is returned.
          sg_ClearCombinationOutputs(pointRemainder,ref commonShapes,polyRemainder);
          goto FINISH;
        }
        // The point counts as common when any one of these three status bits is set. Any other
        // status leaves it in the remainder.
        if((status & 2048) != 0
            || (status & 2) != 0
            || (status & 4) != 0)
        {
          inPoly = 1;
        }
      }
      if(inPoly == 1)
      {
        // Points are appended at numofpts. This relies on the common shape from sg_AllocCombinationOutputs and on
        // pointRemainder already having room for every input point.
        commonPoints.pt[commonPoints.numofpts].x = pointShape.pt[j].x;
        commonPoints.pt[commonPoints.numofpts].y = pointShape.pt[j].y;
        commonPoints.numofpts++;
      }
      else
      {
        pointRemainder.pt[pointRemainder.numofpts].x = pointShape.pt[j].x;
        pointRemainder.pt[pointRemainder.numofpts].y = pointShape.pt[j].y;
        pointRemainder.numofpts++;
      }
    }
    // The entity follows the count: one point gives a point entity, two or more add the multipart
    // flag. An empty remainder keeps whatever entity sg_AllocCombinationOutputs left.
    if(pointRemainder.numofpts > 0)
    {
      if(pointRemainder.numofpts > 1)
      {
        pointRemainder.entity = ((short)SolriRo.EntityType.eSgPointEntity + (short)SolriRo.EntityType.eSgMultiPartEntity);
      }
      else
      {
        pointRemainder.entity = (short)SolriRo.EntityType.eSgPointEntity;
      }
      // no() finishes the remainder. Its failure is reported as eSgOUTOFMEMORY whatever no()
      // itself returned, and all outputs are cleared.
      retval = no(pointRemainder);
      if(retval != 0)
      {
        sg_ClearCombinationOutputs(pointRemainder,ref commonShapes,polyRemainder);
        retval = SolriRo.ErrorIndication.eSgOUTOFMEMORY;
        goto FINISH;
      }
    }
    // With no common points, commonShapes[0] is left as sg_AllocCombinationOutputs produced it and retval stays zero.
    if(commonPoints.numofpts < 1)
    {
      goto FINISH;
    }
    if(commonPoints.numofpts > 1)
    {
      commonPoints.entity = (short)SolriRo.EntityType.eSgPointEntity + (short)SolriRo.EntityType.eSgMultiPartEntity;
    }
    else
    {
      commonPoints.entity = (short)SolriRo.EntityType.eSgPointEntity;
    }
    // The same finishing step applies to the common points, with the same clearing and remapped
    // error code on failure.
    retval = no(commonPoints);
    if(retval != 0)
    {
      sg_ClearCombinationOutputs(pointRemainder,ref commonShapes,polyRemainder);
      retval = SolriRo.ErrorIndication.eSgOUTOFMEMORY;
      goto FINISH;
    }
FINISH :
    return retval;
  }


  // ----------------------------------------------------------------------------------------------



  internal static int sg_CombineLineLine(SolriRo.SgShapeRecord primaryShape,
                         SolriRo.SgShapeRecord secondaryShape,
                         SolriRo.SgShapeRecord primaryRemainder,
                         ref SolriRo.SgShapeRecord[] commonShapes,
                         SolriRo.SgShapeRecord secondaryRemainder)
  {
    // Overlays two line shapes with dy. Besides the usual OVERLAYINFO parts, dy can hand back one
    // extra shape through identityPrimary, which becomes an additional common shape.
    int retval;
    int i;
    SolriRo.OVERLAYINFO overlayInfo;
    overlayInfo = new SolriRo.OVERLAYINFO();
    // Both remainders are emptied and commonShapes is nulled first, so a failure from dy returns
    // empty remainders and a null array.
    ShapeMakeEmpty(primaryRemainder);
    ShapeMakeEmpty(secondaryRemainder);
    commonShapes = null;
    // identityPrimary starts null, so a null value after dy means dy produced no such shape.
    SolriRo.SgShapeRecord identityPrimary = null;
    retval = dy(primaryShape,secondaryShape,overlayInfo,ref identityPrimary);
    if(retval != 0)
    {
      goto FINISH;
    }
    if(overlayInfo.primary_remainder != null)
    {
      retval = sg_CopyShape(overlayInfo.primary_remainder,primaryRemainder);
      if(retval != 0)
      {
        goto FINISH;
      }
    }
    // commonShapes is sized to the number of non-null results, from 0 to 2. With both present,
    // common_area goes to [0] and identityPrimary to [1]. With neither, commonShapes stays null
    // rather than becoming an empty array.
    i = 0;
    if(overlayInfo.common_area != null)
    {
      i++;
    }
    if(identityPrimary != null)
    {
      i++;
    }
    if(i != 0)
    {
      // The array holds no records yet. Each slot is filled by ShapeCreate through its out
      // parameter below.
      commonShapes = new SolriRo.SgShapeRecord[i];
    }
    i = 0;
    if(overlayInfo.common_area != null)
    {
      // ShapeCreate failures become eSgAPINULLREF whatever ShapeCreate returned. Only the primary remainder is
      // cleared on this path.
      retval = ShapeCreate(primaryShape.coord_ref,out commonShapes[i]);
      if(retval != 0)
      {
        ShapeMakeEmpty(primaryRemainder);
        retval = SolriRo.ErrorIndication.eSgAPINULLREF;
        goto FINISH;
      }
      retval = sg_CopyShape(overlayInfo.common_area,commonShapes[i]);
      if(retval != 0)
      {
        ShapeMakeEmpty(primaryRemainder);
        goto FINISH;
      }
      i++;
    }
    // i was advanced only if common_area was stored, so identityPrimary lands in slot 0 when it is
    // the only result.
    if(identityPrimary != null)
    {
      retval = ShapeCreate(primaryShape.coord_ref,out commonShapes[i]);
      if(retval != 0)
      {
        ShapeMakeEmpty(primaryRemainder);
        retval = SolriRo.ErrorIndication.eSgAPINULLREF;
        goto FINISH;
      }
      retval = sg_CopyShape(identityPrimary,commonShapes[i]);
      if(retval != 0)
      {
        ShapeMakeEmpty(primaryRemainder);
        goto FINISH;
      }
      i++;
    }
    // The secondary remainder is copied last. A copy failure here empties both remainders but
    // leaves any common shapes already created in commonShapes.
    if(overlayInfo.secondary_remainder != null)
    {
      retval = sg_CopyShape(overlayInfo.secondary_remainder,secondaryRemainder);
      if(retval != 0)
      {
        ShapeMakeEmpty(primaryRemainder);
        ShapeMakeEmpty(secondaryRemainder);
        goto FINISH;
      }
    }
FINISH :
    return retval;
  }


  // ----------------------------------------------------------------------------------------------



  internal static int sg_CombineLineArea(SolriRo.SgShapeRecord lineShape,SolriRo.SgShapeRecord polyShape,
                         SolriRo.SgShapeRecord lineRemainder,
                         ref SolriRo.SgShapeRecord[] commonShapes,
                         SolriRo.SgShapeRecord polyRemainder)
  {
    // Overlays a line with a polygon through l. At most one common shape is produced.
    int retval;
    SolriRo.OVERLAYINFO overlayInfo;
    overlayInfo = new SolriRo.OVERLAYINFO();
    ShapeMakeEmpty(lineRemainder);
    ShapeMakeEmpty(polyRemainder);
    commonShapes = null;
    // l receives the polygon first and the line second. Its primary_remainder is what gets copied
    // into lineRemainder, and its secondary_remainder is not read, so polyRemainder stays empty
    // even on success.
    retval = l(polyShape,lineShape,overlayInfo);
    if(retval != 0)
    {
      goto FINISH;
    }
    if(null != overlayInfo.primary_remainder)
    {
      retval = sg_CopyShape(overlayInfo.primary_remainder,lineRemainder);
      if(retval != 0)
      {
        goto FINISH;
      }
    }
    if(null != overlayInfo.common_area)
    {
      // At most one common shape exists here, so the array always has exactly one slot when
      // common_area is present.
      commonShapes = new SolriRo.SgShapeRecord[1];
      retval = ShapeCreate(lineShape.coord_ref,out commonShapes[0]);
      if(retval != 0)
      {
        ShapeMakeEmpty(lineRemainder);
        retval = SolriRo.ErrorIndication.eSgAPINULLREF;
        goto FINISH;
      }
      retval = sg_CopyShape(overlayInfo.common_area,commonShapes[0]);
      if(retval != 0)
      {
        ShapeMakeEmpty(lineRemainder);
        goto FINISH;
      }
    }
FINISH :
    return retval;
  }


  // ----------------------------------------------------------------------------------------------



  internal static int sg_CombineAreaArea(SolriRo.SgShapeRecord primaryShape,
                         SolriRo.SgShapeRecord secondaryShape,
                         SolriRo.SgShapeRecord primaryRemainder,
                         ref SolriRo.SgShapeRecord[] commonShapes,
                         SolriRo.SgShapeRecord secondaryRemainder)
  {
    // Overlays two polygons with PolygonOverlay. Each result carrying the eSgShapeFormalyGood flag
    // is passed through no(), and the flag is then cleared.
    int retval;
    SolriRo.OVERLAYINFO overlayInfo;
    overlayInfo = new SolriRo.OVERLAYINFO();
    ShapeMakeEmpty(primaryRemainder);
    ShapeMakeEmpty(secondaryRemainder);
    commonShapes = null;
    int radius_option;
    double radius;
    // Only the primary shape's flag is consulted. When set, the proximity radius passed to
    // PolygonOverlay is 1e+08; when clear, it is 1e+12.
    radius_option = (primaryShape.status_mask & (int)SolriRo.ShapeStates.eSgShapeUseDefaultProximity);
    if(radius_option != 0)
    {
      radius = 1e+08;
    }
    else
    {
      radius = 1e+12;
    }
    // The 0.5 argument is fixed for every call.
    retval = PolygonOverlay(primaryShape,secondaryShape,overlayInfo,0.5,radius);
    if(retval != 0)
    {
      goto FINISH;
    }
    if(null != overlayInfo.primary_remainder)
    {
      retval = sg_CopyShape(overlayInfo.primary_remainder,primaryRemainder);
      if(retval != 0)
      {
        goto FINISH;
      }
      // A nonzero result from no() does not branch to FINISH. It reaches the caller only if no
      // later step assigns retval.
      if((primaryRemainder.status_mask & (int)SolriRo.ShapeStates.eSgShapeFormalyGood) != 0)
      {
        retval = no(primaryRemainder);
        // status_mask is a short, so the complement is taken as an int and cast back. Only the
        // eSgShapeFormalyGood bit is cleared.
        primaryRemainder.status_mask &= (short)((int)~SolriRo.ShapeStates.eSgShapeFormalyGood);
      }
    }
    if(null != overlayInfo.common_area)
    {
      commonShapes = new SolriRo.SgShapeRecord[1];
      retval = ShapeCreate(primaryShape.coord_ref,out commonShapes[0]);
      if(retval != 0)
      {
        ShapeMakeEmpty(primaryRemainder);
        retval = SolriRo.ErrorIndication.eSgAPINULLREF;
        goto FINISH;
      }
      retval = sg_CopyShape(overlayInfo.common_area,commonShapes[0]);
      if(retval != 0)
      {
        ShapeMakeEmpty(primaryRemainder);
        goto FINISH;
      }
      // The common shape gets the same flag handling as the primary remainder.
      if((commonShapes[0].status_mask & (int)SolriRo.ShapeStates.eSgShapeFormalyGood) != 0)
      {
        retval = no(commonShapes[0]);
        commonShapes[0].status_mask = (short)(commonShapes[0].status_mask & ~(int)SolriRo.ShapeStates.eSgShapeFormalyGood);
      }
    }
    if(null != overlayInfo.secondary_remainder)
    {
      retval = sg_CopyShape(overlayInfo.secondary_remainder,secondaryRemainder);
      if(retval != 0)
      {
        ShapeMakeEmpty(primaryRemainder);
        ShapeMakeEmpty(secondaryRemainder);
        goto FINISH;
      }
      if((secondaryRemainder.status_mask & (int)SolriRo.ShapeStates.eSgShapeFormalyGood) != 0)
      {
        retval = no(secondaryRemainder);
        secondaryRemainder.status_mask &= (short)(~(int)SolriRo.ShapeStates.eSgShapeFormalyGood);
      }
    }
FINISH :
    return retval;
  }


  // ----------------------------------------------------------------------------------------------



  internal static int ShapeIsReadOnly(SolriRo.SgShapeRecord shape)
  {
    // Only the eSgShapeReadOnly bit matters, and the result is always 1 or 0.
    if((shape.status_mask & (int)SolriRo.ShapeStates.eSgShapeReadOnly) != 0)
    {
      return 1;
    }
    return 0;
  }


  // ----------------------------------------------------------------------------------------------



  internal static int ShapeBuildFromRaw(int numPoints,
                         int numParts,
                         int[] pPartOffsets,
                         SolriRo.SgSimpleShapePoint[] pPoints,
                         double[] pZeds,
                         double[] pMeasures,
                         short entityType,
                         SolriRo.SgShapeRecord tgtShape)
  {
    // Builds a line or polyline from flat arrays. Parts are laid out one after another in
    // tgtShape.pt, with one separator vertex between consecutive parts. The checks run in a fixed
    // order, and the first failing check decides the code.
    int retval,i,bPoints,bZeds,bMeasures;
    int part_start,part_size;
    if(sg_IsShape(tgtShape) == 0)
    {
      retval = SolriRo.ErrorIndication.eSgTGTBADSTATE;
    }
    else
    if(numPoints < 1 || numParts < 1)
    {
      // numParts must be at least 1 even for single-part input. With exactly 1 part, pPartOffsets
      // may be null.
      retval = SolriRo.ErrorIndication.eSgSRCBADPARAM;
    }
    else
    if(null == pPoints || (numParts > 1 && null == pPartOffsets))
    {
      retval = SolriRo.ErrorIndication.eSgSRCBADREF;
    }
    else
    if(ShapeIsReadOnly(tgtShape) != 0)
    {
      retval = SolriRo.ErrorIndication.eSgBADREADONLYOBJECT;
    }
    else
    {
      if(numParts > 1)
      {
        for(i = 0; i < numParts; i++)
        {
          // Every offset must be below numPoints. An offset equal to numPoints would start a part
          // past the last point.
          if(pPartOffsets[i] >= numPoints)
          {
            retval = SolriRo.ErrorIndication.eSgBADINDEX;
            goto FINISH;
          }
        }
      }
      // The target is emptied only after all validation passes, so a rejected call leaves tgtShape
      // as it was.
      ShapeMakeEmpty(tgtShape);
      if(null != pZeds)
      {
        bZeds = 1;
      }
      else
      {
        // Without source Z values, zpt is set to null so that no earlier Z array stays attached to
        // the rebuilt shape. Measures at 424 are handled the same way.
        tgtShape.zpt = null;
        bZeds = 0;
      }
      if(null != pMeasures)
      {
        bMeasures = 1;
      }
      else
      {
        tgtShape.mval = null;
        bMeasures = 0;
      }
      // One extra slot per part boundary holds the separator. Example: 10 points in 3 parts with
      // offsets 0, 4 and 7 need 10 + 3 - 1 = 12 slots.
      retval = ShapeAllocate(tgtShape,numPoints + numParts - 1,bZeds,bMeasures);
      if(retval != 0)
      {
        goto FINISH;
      }
      for(i = 0; i < numParts; i++)
      {
        if(numParts > 1)
        {
          part_start = pPartOffsets[i];
        }
        else
        {
          part_start = 0;
        }
        // Each earlier part adds one separator, so part i starts i slots later than its source
        // offset. Example with offsets 0, 4 and 7: part 1 is written from slot 5 with the
        // separator at slot 4, and part 2 from slot 9 with the separator at slot 8.
        bPoints = part_start + i;
        if(i > 0)
        {
          // The separator vertex is x = eSgEmptyPart and y = 0, placed just before each part after
          // the first.
          tgtShape.pt[bPoints - 1].x = (long)SolriRo.SpecialCoordinates.eSgEmptyPart;
          tgtShape.pt[bPoints - 1].y = (long)0;
        }
        if(numParts > 1)
        {
          if(i < numParts - 1)
          {
            // Part sizes come from the differences between consecutive offsets, and the last part
            // runs to numPoints. In the example, the sizes are 4, 3 and 3, filling slots 0-3, 5-7
            // and 9-11.
            part_size = pPartOffsets[i + 1] - pPartOffsets[i];
          }
          else
          {
            part_size = numPoints - pPartOffsets[i];
          }
        }
        else
        {
          part_size = numPoints;
        }
        // ni converts part_size source points starting at part_start into the target arrays
        // starting at bPoints, carrying Z and M when present.
        retval = ni(tgtShape.coord_ref,part_size,part_start,pPoints,pZeds,pMeasures,bPoints,tgtShape.pt,tgtShape.zpt,tgtShape.mval);
        if(retval != 0)
        {
          goto FINISH;
        }
      }
      tgtShape.numofpts = numPoints + numParts - 1;
      // Any entityType other than eSgPolylineEntity yields a line entity. The multipart flag is
      // OR-ed in whenever there is more than one part.
      if((short)SolriRo.EntityType.eSgPolylineEntity == entityType)
      {
        tgtShape.entity = (short)SolriRo.EntityType.eSgPolylineEntity;
      }
      else
      {
        tgtShape.entity = (short)SolriRo.EntityType.eSgLineEntity;
      }
      if(numParts > 1)
      {
        tgtShape.entity |= (short)SolriRo.EntityType.eSgMultiPartEntity;
      }
    }
FINISH :
    return retval;
  }


  // ----------------------------------------------------------------------------------------------



  internal static int ShapeBuildPoints(int numPoints,
                         SolriRo.SgSimpleShapePoint[] pPoints,
                         double[] pZeds,
                         double[] pMeasures,
                         SolriRo.SgShapeRecord tgtShape)
  {
    // Builds a point or multipoint shape. Every input point becomes its own vertex, with no
    // separators. Unlike ShapeBuildFromRaw, it checks for a null pPoints before checking the
    // count.
    int retval;
    if(sg_IsShape(tgtShape) == 0)
    {
      retval = SolriRo.ErrorIndication.eSgTGTBADSTATE;
    }
    else
    if(null == pPoints)
    {
      retval = SolriRo.ErrorIndication.eSgSRCBADREF;
    }
    else
    if(numPoints < 1)
    {
      retval = SolriRo.ErrorIndication.eSgSRCBADPARAM;
    }
    else
    if(ShapeIsReadOnly(tgtShape) != 0)
    {
      retval = SolriRo.ErrorIndication.eSgBADREADONLYOBJECT;
    }
    else
    {
      int bZeds,bMeasures;
      ShapeMakeEmpty(tgtShape);
      if(null != pZeds)
      {
        bZeds = 1;
      }
      else
      {
        tgtShape.zpt = null;
        bZeds = 0;
      }
      if(null != pMeasures)
      {
        bMeasures = 1;
      }
      else
      {
        tgtShape.mval = null;
        bMeasures = 0;
      }
      retval = ShapeAllocate(tgtShape,numPoints,bZeds,bMeasures);
      if(retval != 0)
      {
        goto FINISH;
      }
      retval = ni(tgtShape.coord_ref,numPoints,0,pPoints,pZeds,pMeasures,0,tgtShape.pt,tgtShape.zpt,tgtShape.mval);
      if(retval != 0)
      {
        goto FINISH;
      }
      tgtShape.numofpts = numPoints;
      // The entity follows the count. Example: 3 points give a multipart point entity with
      // numofpts 3, while 1 point gives a plain point entity.
      if(numPoints > 1)
      {
        tgtShape.entity = (short)SolriRo.EntityType.eSgPointEntity + (short)SolriRo.EntityType.eSgMultiPartEntity;
      }
      else
      {
        tgtShape.entity = (short)SolriRo.EntityType.eSgPointEntity;
      }
    }
FINISH :
    return retval;
  }


  // ----------------------------------------------------------------------------------------------



  internal static int ShapeBuildRectangle(ref SolriRo.SgShapeEnvelope Extent,
                         SolriRo.SgShapeRecord tgtShape)
  {
    // Builds a closed axis-aligned rectangle polygon from an envelope. Only the two opposite
    // corners go through ni, and the other vertices are assembled from their converted
    // coordinates.
    int retval;
    SolriRo.SgSimpleShapePoint[] pPoints = new SolriRo.SgSimpleShapePoint[2];
    SolriRo.SgSimpleIntPoint[] pBuffer = new SolriRo.SgSimpleIntPoint[2];
    if(sg_IsShape(tgtShape) == 0)
    {
      retval = SolriRo.ErrorIndication.eSgTGTBADSTATE;
    }
    else
    if(ShapeIsReadOnly(tgtShape) != 0)
    {
      retval = SolriRo.ErrorIndication.eSgBADREADONLYOBJECT;
    }
    else
    if(Extent.minx > Extent.maxx || Extent.miny > Extent.maxy)
    {
      // Only a reversed range is rejected. A zero-width or zero-height extent passes and produces
      // repeated vertices.
      retval = SolriRo.ErrorIndication.eSgSOURCEINVALIDCOORDINATERANGE;
    }
    else
    {
      ShapeMakeEmpty(tgtShape);
      tgtShape.zpt = null;
      tgtShape.mval = null;
      // Five slots are allocated because the ring repeats its first vertex to close itself. No Z
      // or M storage is allocated.
      retval = ShapeAllocate(tgtShape,5,0,0);
      if(retval != 0)
      {
        goto FINISH;
      }
      pPoints[0].x = Extent.minx;
      pPoints[0].y = Extent.miny;
      pPoints[1].x = Extent.maxx;
      pPoints[1].y = Extent.maxy;
      // ni writes into the local pBuffer rather than the shape, so the converted minimum and
      // maximum corners can be recombined.
      retval = ni(tgtShape.coord_ref,2,0,pPoints,null,null,0,pBuffer,null,null);
      if(retval != 0)
      {
        goto FINISH;
      }
      // The vertex order is (minx,miny), (maxx,miny), (maxx,maxy), (minx,maxy), then back to
      // (minx,miny). Example: extent x 0..10, y 0..5 gives (0,0), (10,0), (10,5), (0,5), (0,0) in
      // converted units.
      tgtShape.pt[0].x = pBuffer[0].x;
      tgtShape.pt[0].y = pBuffer[0].y;
      tgtShape.pt[1].x = pBuffer[1].x;
      tgtShape.pt[1].y = pBuffer[0].y;
      tgtShape.pt[2].x = pBuffer[1].x;
      tgtShape.pt[2].y = pBuffer[1].y;
      tgtShape.pt[3].x = pBuffer[0].x;
      tgtShape.pt[3].y = pBuffer[1].y;
      tgtShape.pt[4].x = pBuffer[0].x;
      tgtShape.pt[4].y = pBuffer[0].y;
      tgtShape.numofpts = 5;
      tgtShape.entity = (short)SolriRo.EntityType.eSgPolygonEntity;
    }
FINISH :
    return retval;
  }


  // ----------------------------------------------------------------------------------------------



  internal static int ShapeFromBinary(byte[] pShapeReader,out SolriRo.SgESRIBinaryShapeType shape_type,SolriRo.SgShapeRecord shape)
  {
    // Wraps the bytes in a read-only stream for ShapeReadBinary.
    int retval = 0;
    MemoryStream stream;
    BinaryReader reader;
    stream = new MemoryStream(pShapeReader);
    reader = new BinaryReader(stream);
    // shape_type is an out parameter but is passed on by ref, so it must be given a value before
    // the call.
    shape_type = default(SolriRo.SgESRIBinaryShapeType);
    // ShapeReadBinary reads little-endian data with invalid shapes rejected. ShapeFromBinaryEx differs only in letting the
    // caller choose tolerant mode.
    retval = ShapeReadBinary(reader,ref shape_type,shape,SgByteOrder.eSgLittleEndian,0);
    return retval;
  }


  // ----------------------------------------------------------------------------------------------



  internal static int ShapeFromBinaryEx(byte[] binary_shape, ref SolriRo.SgESRIBinaryShapeType sql_type, SolriRo.SgShapeRecord shape, int process_invalid)
  {
    // The caller's sql_type is passed straight through by ref and receives the type word that was
    // read.
    int retval;
    MemoryStream stream;
    BinaryReader reader;
    stream = new MemoryStream(binary_shape);
    reader = new BinaryReader(stream);
    retval = ShapeReadBinary(reader,ref sql_type,shape,SgByteOrder.eSgLittleEndian,process_invalid);
    return retval;
  }


  // ----------------------------------------------------------------------------------------------



  internal static int ShapeReadBinary(BinaryReader pShapeReader,ref SolriRo.SgESRIBinaryShapeType shape_type,SolriRo.SgShapeRecord shape,SgByteOrder byte_order, int read_invalid)
  {
    // Reads one binary geometry into shape. The leading type word selects jn for points, jm for
    // multipoints and jl for polylines and polygons. The first two flags passed to each reader are
    // Z then M presence. For jl, a third flag is 1 for polylines and 0 for polygons.
    int retval = 0;
    uint readtype = 0;
    SolriRo.SgShapeRecord inv_helper = default(SolriRo.SgShapeRecord);
    if(sg_IsShape(shape) == 0)
    {
      retval = SolriRo.ErrorIndication.eSgTGTBADSTATE;
      goto FINISH;
    }
    // Any shape that ShapeIs3D reports as 3D is refused with eSgBADREADONLYOBJECT, before the
    // reader is even checked for null.
    if(ShapeIs3D(shape) != 0)
    {
      retval = SolriRo.ErrorIndication.eSgBADREADONLYOBJECT;
      goto FINISH;
    }
    if(null == pShapeReader)
    {
      retval = SolriRo.ErrorIndication.eSgSRCBADREF;
      goto FINISH;
    }
    ShapeMakeEmpty(shape);
    // The type word is read with the requested byte order into readtype and then cast to the shape
    // type enumeration.
    jq(pShapeReader,byte_order,ref readtype);
    shape_type = (SolriRo.SgESRIBinaryShapeType)readtype;
    switch(shape_type)
    {
      // A null shape leaves the emptied record and returns success.
      case SolriRo.SgESRIBinaryShapeType.eNull :
        break;
      case SolriRo.SgESRIBinaryShapeType.ePoint :
        retval = jn(0,0,pShapeReader,shape,byte_order,read_invalid);
        break;
      case SolriRo.SgESRIBinaryShapeType.ePointM :
        retval = jn(0,1,pShapeReader,shape,byte_order,read_invalid);
        break;
      case SolriRo.SgESRIBinaryShapeType.ePointZ :
        retval = jn(1,0,pShapeReader,shape,byte_order,read_invalid);
        break;
      case SolriRo.SgESRIBinaryShapeType.ePointZM :
        retval = jn(1,1,pShapeReader,shape,byte_order,read_invalid);
        break;
      case SolriRo.SgESRIBinaryShapeType.eMultiPoint :
        retval = jm(0,0,pShapeReader,shape,byte_order,read_invalid);
        break;
      case SolriRo.SgESRIBinaryShapeType.eMultiPointM :
        retval = jm(0,1,pShapeReader,shape,byte_order,read_invalid);
        break;
      case SolriRo.SgESRIBinaryShapeType.eMultiPointZ :
        retval = jm(1,0,pShapeReader,shape,byte_order,read_invalid);
        break;
      case SolriRo.SgESRIBinaryShapeType.eMultiPointZM :
        retval = jm(1,1,pShapeReader,shape,byte_order,read_invalid);
        break;
      case SolriRo.SgESRIBinaryShapeType.ePolyline :
      case SolriRo.SgESRIBinaryShapeType.eGeneralPolyline :
        int polyline_start;
        // The stream position is saved before the read. If no() rejects the record as a polyline,
        // it is read again from the same start and finished as a line entity. In that case, the
        // second no() result decides the outcome.
        polyline_start = (int)pShapeReader.BaseStream.Position;
        retval = jl(0,0,1,pShapeReader,shape,byte_order,read_invalid);
        if(SolriRo.ErrorIndication.eSgOK == retval)
        {
          shape.entity = (short)SolriRo.EntityType.eSgPolylineEntity;
          if(0 != read_invalid)
          {
            inv_helper = shape;
          }
          retval = no(shape);
          if(0 != retval)
          {
            pShapeReader.BaseStream.Position = polyline_start;
            retval = jl(0,0,1,pShapeReader,shape,byte_order,read_invalid);
            if(SolriRo.ErrorIndication.eSgOK == retval)
            {
              shape.entity = (short)SolriRo.EntityType.eSgLineEntity;
              retval = no(shape);
            }
          }
        }
        break;
      case SolriRo.SgESRIBinaryShapeType.ePolylineM :
        int polyline_m_start;
        polyline_m_start = (int)pShapeReader.BaseStream.Position;
        retval = jl(0,1,1,pShapeReader,shape,byte_order,read_invalid);
        if(SolriRo.ErrorIndication.eSgOK == retval)
        {
          shape.entity = (short)SolriRo.EntityType.eSgPolylineEntity;
          if(0 != read_invalid)
          {
            inv_helper = shape;
          }
          retval = no(shape);
          if(0 != retval)
          {
            pShapeReader.BaseStream.Position = polyline_m_start;
            retval = jl(0,1,1,pShapeReader,shape,byte_order,read_invalid);
            if(SolriRo.ErrorIndication.eSgOK == retval)
            {
              shape.entity = (short)SolriRo.EntityType.eSgLineEntity;
              retval = no(shape);
            }
          }
        }
        break;
      case SolriRo.SgESRIBinaryShapeType.ePolylineZ :
        int polyline_z_start;
        polyline_z_start = (int)pShapeReader.BaseStream.Position;
        retval = jl(1,0,1,pShapeReader,shape,byte_order,read_invalid);
        if(SolriRo.ErrorIndication.eSgOK == retval)
        {
          shape.entity = (short)SolriRo.EntityType.eSgPolylineEntity;
          if(0 != read_invalid)
          {
            inv_helper = shape;
          }
          retval = no(shape);
          if(0 != retval)
          {
            pShapeReader.BaseStream.Position = polyline_z_start;
            retval = jl(1,0,1,pShapeReader,shape,byte_order,read_invalid);
            if(SolriRo.ErrorIndication.eSgOK == retval)
            {
              shape.entity = (short)SolriRo.EntityType.eSgLineEntity;
              retval = no(shape);
            }
          }
        }
        break;
      case SolriRo.SgESRIBinaryShapeType.ePolylineZM :
        int polyline_zm_start;
        polyline_zm_start = (int)pShapeReader.BaseStream.Position;
        retval = jl(1,1,1,pShapeReader,shape,byte_order,read_invalid);
        if(SolriRo.ErrorIndication.eSgOK == retval)
        {
          shape.entity = (short)SolriRo.EntityType.eSgPolylineEntity;
          if(0 != read_invalid)
          {
            inv_helper = shape;
          }
          retval = no(shape);
          if(0 != retval)
          {
            pShapeReader.BaseStream.Position = polyline_zm_start;
            retval = jl(1,1,1,pShapeReader,shape,byte_order,read_invalid);
            if(SolriRo.ErrorIndication.eSgOK == retval)
            {
              shape.entity = (short)SolriRo.EntityType.eSgLineEntity;
              retval = no(shape);
            }
          }
        }
        break;
      case SolriRo.SgESRIBinaryShapeType.ePolygon :
      case SolriRo.SgESRIBinaryShapeType.eGeneralPolygon :
        retval = jl(0,0,0,pShapeReader,shape,byte_order,read_invalid);
        if(SolriRo.ErrorIndication.eSgOK == retval)
        {
          shape.entity = (short)SolriRo.EntityType.eSgPolygonEntity;
          if(0 != read_invalid)
          {
            inv_helper = shape;
          }
          // Polygon rings are sorted into outer rings and holes before no() runs. A failure in
          // that split skips no() entirely.
          retval = SplitRingsAndHoles(shape);
          if(SolriRo.ErrorIndication.eSgOK == retval)
          {
            retval = no(shape);
          }
        }
        break;
      case SolriRo.SgESRIBinaryShapeType.ePolygonM :
        retval = jl(0,1,0,pShapeReader,shape,byte_order,read_invalid);
        if(SolriRo.ErrorIndication.eSgOK == retval)
        {
          shape.entity = (short)SolriRo.EntityType.eSgPolygonEntity;
          if(0 != read_invalid)
          {
            inv_helper = shape;
          }
          retval = SplitRingsAndHoles(shape);
          if(SolriRo.ErrorIndication.eSgOK == retval)
          {
            retval = no(shape);
          }
        }
        break;
      case SolriRo.SgESRIBinaryShapeType.ePolygonZ :
        retval = jl(1,0,0,pShapeReader,shape,byte_order,read_invalid);
        if(SolriRo.ErrorIndication.eSgOK == retval)
        {
          shape.entity = (short)SolriRo.EntityType.eSgPolygonEntity;
          if(0 != read_invalid)
          {
            inv_helper = shape;
          }
          retval = SplitRingsAndHoles(shape);
          if(SolriRo.ErrorIndication.eSgOK == retval)
          {
            retval = no(shape);
          }
        }
        break;
      case SolriRo.SgESRIBinaryShapeType.ePolygonZM :
        retval = jl(1,1,0,pShapeReader,shape,byte_order,read_invalid);
        if(SolriRo.ErrorIndication.eSgOK == retval)
        {
          shape.entity = (short)SolriRo.EntityType.eSgPolygonEntity;
          if(0 != read_invalid)
          {
            inv_helper = shape;
          }
          retval = SplitRingsAndHoles(shape);
          if(SolriRo.ErrorIndication.eSgOK == retval)
          {
            retval = no(shape);
          }
        }
        break;
      // Any type word outside the known set is rejected as bad binary input. The shape has already
      // been reset by ShapeMakeEmpty at this point.
      default :
        retval = SolriRo.ErrorIndication.eSgBADBINARYINPUT;
        break;
    }
    // In tolerant mode, a failed read still gets an entity matching its type family, so callers
    // can see what kind of geometry was attempted. A null type or an unknown type word leaves the
    // entity as it is.
    if(0 != retval && 0 != read_invalid)
    {
      switch(shape_type)
      {
        case SolriRo.SgESRIBinaryShapeType.ePoint :
        case SolriRo.SgESRIBinaryShapeType.ePointM :
        case SolriRo.SgESRIBinaryShapeType.ePointZ :
        case SolriRo.SgESRIBinaryShapeType.ePointZM :
          {
            shape.entity = (short)SolriRo.EntityType.eSgPointEntity;
            break;
          }
        case SolriRo.SgESRIBinaryShapeType.eMultiPoint :
        case SolriRo.SgESRIBinaryShapeType.eMultiPointM :
        case SolriRo.SgESRIBinaryShapeType.eMultiPointZ :
        case SolriRo.SgESRIBinaryShapeType.eMultiPointZM :
          {
            shape.entity = (short)SolriRo.EntityType.eSgPointEntity | (short)SolriRo.EntityType.eSgMultiPartEntity;
            break;
          }
        case SolriRo.SgESRIBinaryShapeType.ePolyline :
        case SolriRo.SgESRIBinaryShapeType.ePolylineM :
        case SolriRo.SgESRIBinaryShapeType.ePolylineZ :
        case SolriRo.SgESRIBinaryShapeType.ePolylineZM :
        case SolriRo.SgESRIBinaryShapeType.eGeneralPolyline :
          {
            shape.entity = (short)SolriRo.EntityType.eSgPolylineEntity;
            break;
          }
        case SolriRo.SgESRIBinaryShapeType.ePolygon :
        case SolriRo.SgESRIBinaryShapeType.ePolygonM :
        case SolriRo.SgESRIBinaryShapeType.ePolygonZ :
        case SolriRo.SgESRIBinaryShapeType.ePolygonZM :
        case SolriRo.SgESRIBinaryShapeType.eGeneralPolygon :
          {
            shape.entity = (short)SolriRo.EntityType.eSgPolygonEntity;
            break;
          }
      }
      if(null == shape.pt)
      {
        shape = inv_helper;
      }
    }
FINISH :
    return retval;
  }


  // ----------------------------------------------------------------------------------------------



  internal static int jh(SolriRo.SgShapeRecord shape,int alloc_size,ref int binary_size,byte[] binary_shape)
  {
    // Serializes shape into the caller's byte array with little-endian order. binary_size receives
    // the byte count computed by jp.
    int retval = 0;
    MemoryStream stream;
    BinaryWriter writer;
    // The MemoryStream wraps the caller's array with a fixed size, so writing past it throws. The
    // alloc_size check in ShapeWriteBinary is meant to catch this first and must match the array's real length.
    stream = new MemoryStream(binary_shape);
    writer = new BinaryWriter(stream);
    retval = ShapeWriteBinary(shape,alloc_size,ref binary_size,writer,SgByteOrder.eSgLittleEndian);
    return retval;
  }


  // ----------------------------------------------------------------------------------------------



  internal static int ji(SolriRo.SgShapeRecord shape,int alloc_size,ref int binary_size,byte[] binary_shape)
  {
    // Does the same as jh: the array is wrapped, written little-endian, and sized through
    // ShapeWriteBinary.
    int retval;
    MemoryStream stream;
    BinaryWriter writer;
    stream = new MemoryStream(binary_shape);
    writer = new BinaryWriter(stream);
    retval = ShapeWriteBinary(shape,alloc_size,ref binary_size,writer,SgByteOrder.eSgLittleEndian);
    return retval;
  }


  // ----------------------------------------------------------------------------------------------



  internal static int ShapeWriteBinary(SolriRo.SgShapeRecord shape,int alloc_size,ref int binary_size,BinaryWriter binary_shape,SgByteOrder byte_order)
  {
    // ShapeWriteBinary serializes a shape into the compact binary layout. It first validates the shape, works
    // out its type, envelope and Z/M presence, checks the needed size against alloc_size, and only
    // then writes.
    int retval,out_size = 0,bNumParts,bNumPoints,bHasZ,bHasM,bNumZ = 0,bNumM = 0;
    double mmin = 0.0,mmax = 0.0,zmin = 0.0,zmax = 0.0;
    int shape_type = 0;
    SolriRo.SgSimpleShapePoint[] envelope_xy = new SolriRo.SgSimpleShapePoint[2];
    int numParts;
    SolriRo.SgSimpleShapePoint[] points;
    int[] parts;
    double[] zvalues,measures;
    SolriRo.SgShapeEnvelope env = default(SolriRo.SgShapeEnvelope);

    // This check returns directly instead of going through FINISH. The result is the same because
    // FINISH only returns retval.
    if(sg_IsShape(shape) == 0)
    {
      retval = SolriRo.ErrorIndication.eSgTGTBADSTATE;
      return retval;
    }
    if(null == binary_shape)
    {
      retval = SolriRo.ErrorIndication.eSgSRCBADREF;
      goto FINISH;
    }
    // fu must succeed before any size is computed or any byte is written.
    retval = fu(shape);
    if(0 != retval)
    {
      goto FINISH;
    }
    // gl yields the entity code used by the switch below. A code of zero skips all point
    // extraction and writes only a type word.
    retval = gl(shape,ref shape_type);
    if(0 != retval)
    {
      goto FINISH;
    }
    // Only the XY envelope is read here. Its minimum and maximum corners are written as two points
    // by the multipoint branch and passed to jo for lines and polygons.
    retval = ShapeGetExtent(shape,0,ref env);
    if(0 != retval)
    {
      goto FINISH;
    }
    envelope_xy[0].x = env.minx;
    envelope_xy[0].y = env.miny;
    envelope_xy[1].x = env.maxx;
    envelope_xy[1].y = env.maxy;
    if(0 != shape_type)
    {
      // Z and M presence is decided solely by whether the zpt and mval arrays exist, not by their
      // contents.
      if(null == shape.mval)
      {
        bHasM = 0;
      }
      else
      {
        bHasM = 1;
      }
      if(null == shape.zpt)
      {
        bHasZ = 0;
      }
      else
      {
        bHasZ = 1;
      }
      ShapeCountPartsAndSubParts(shape,ref bNumZ,ref bNumM);
      retval = ShapeGetNumPoints(shape,0,0,out numParts);
      if(0 != retval)
      {
        goto FINISH;
      }
    }
    else
    {
      bNumZ = 0;
      bNumM = 0;
      numParts = 0;
      bHasZ = 0;
      bHasM = 0;
    }
    // jp computes out_size from the type, the part count, the Z/M flags and the point count. If
    // alloc_size is smaller, nothing is written, eSgSRCDATASPILLS is returned, and binary_size is
    // left unchanged.
    jp(shape_type,numParts,bNumM,bHasZ,bHasM,ref out_size);
    if(alloc_size < out_size)
    {
      retval = SolriRo.ErrorIndication.eSgSRCDATASPILLS;
      goto FINISH;
    }
    // bNumM comes from ShapeCountPartsAndSubParts and is used here as the part count, so parts has one slot per part.
    // bNumZ is filled by ShapeCountPartsAndSubParts but never read in this method.
    if(bNumM > 0)
    {
      parts = new int[bNumM];
    }
    else
    {
      parts = null;
    }
    // numParts here is the vertex count returned by ShapeGetNumPoints, not a part count. The point, Z and M
    // buffers are sized by it, and the multipoint writer uses it as its point count.
    if(numParts > 0)
    {
      points = new SolriRo.SgSimpleShapePoint[numParts];
      if(bHasZ != 0)
      {
        retval = ShapeGetZExtent(shape,0,ref zmin,ref zmax);
        if(0 != retval)
        {
          goto FINISH;
        }
        zvalues = new double[numParts];
      }
      else
      {
        // Without Z values, the Z range written later is 0 to 0.
        zmax = 0.0;
        zmin = zmax;
        zvalues = null;
      }
      if(bHasM != 0)
      {
        retval = ShapeGetMeasureExtent(shape,0,ref mmin,ref mmax);
        if(0 != retval)
        {
          goto FINISH;
        }
        measures = new double[numParts];
      }
      else
      {
        // Without measures, mmin and mmax are set by gg instead of being zeroed the way the Z
        // range is.
        gg(ref mmin);
        gg(ref mmax);
        measures = null;
      }
      // ShapeGetAllPoints fills the caller's buffers in right-hand rotation order. The part offsets, vertices and
      // optional Z/M values it writes must line up index for index with what jo and jv write out
      // below.
      retval = ShapeGetAllPoints(shape,SgRotationType.eSgRightHandRotation,null,parts,points,zvalues,measures);
      if(0 != retval)
      {
        goto FINISH;
      }
    }
    else
    {
      points = null;
      measures = null;
      zvalues = null;
    }
    // Each branch writes its type word through jt first, with the Z/M variant chosen from bHasZ
    // and bHasM. In these branches, bNumPoints holds that type code, not a count.
    switch((SolriRo.EntityType)shape_type)
    {
      // An empty shape is written as a single zero type word.
      case SolriRo.EntityType.eSgNoEntity :
        bNumParts = 0;
        jt(binary_shape,byte_order,bNumParts);
        break;
      case SolriRo.EntityType.eSgPointEntity :
        if(bHasZ != 0 && bHasM != 0)
        {
          bNumPoints = (int)SolriRo.SgESRIBinaryShapeType.ePointZM;
        }
        else
        if(bHasZ != 0)
        {
          bNumPoints = (int)SolriRo.SgESRIBinaryShapeType.ePointZ;
        }
        else
        if(bHasM != 0)
        {
          bNumPoints = (int)SolriRo.SgESRIBinaryShapeType.ePointM;
        }
        else
        {
          bNumPoints = (int)SolriRo.SgESRIBinaryShapeType.ePoint;
        }
        jt(binary_shape,byte_order,bNumPoints);
        // A single point has no envelope. Its XY from points[0] is followed by Z, then M, when
        // present.
        jv(binary_shape,byte_order,1,points,0);
        if(bHasZ != 0)
        {
          ju(binary_shape,byte_order,zvalues[0]);
        }
        if(bHasM != 0)
        {
          ju(binary_shape,byte_order,measures[0]);
        }
        break;
      case SolriRo.EntityType.eSgPointEntity | SolriRo.EntityType.eSgMultiPartEntity :
        if(bHasZ != 0 && bHasM != 0)
        {
          bNumPoints = (int)SolriRo.SgESRIBinaryShapeType.eMultiPointZM;
        }
        else
        if(bHasZ != 0)
        {
          bNumPoints = (int)SolriRo.SgESRIBinaryShapeType.eMultiPointZ;
        }
        else
        if(bHasM != 0)
        {
          bNumPoints = (int)SolriRo.SgESRIBinaryShapeType.eMultiPointM;
        }
        else
        {
          bNumPoints = (int)SolriRo.SgESRIBinaryShapeType.eMultiPoint;
        }
        jt(binary_shape,byte_order,bNumPoints);
        // Multipoint layout: envelope corners, point count, all XY pairs, then the Z range and Z
        // values, then the M range and measures. Example: 3 points with Z but no M give the type
        // word, 2 corners, the count 3, 3 XY pairs, zmin, zmax and 3 Z values.
        jv(binary_shape,byte_order,2,envelope_xy,0);
        jt(binary_shape,byte_order,numParts);
        jv(binary_shape,byte_order,numParts,points,0);
        if(bHasZ != 0)
        {
          ju(binary_shape,byte_order,zmin);
          ju(binary_shape,byte_order,zmax);
          ju(binary_shape,byte_order,numParts,zvalues,0);
        }
        if(bHasM != 0)
        {
          ju(binary_shape,byte_order,mmin);
          ju(binary_shape,byte_order,mmax);
          ju(binary_shape,byte_order,numParts,measures,0);
        }

        break;
      case SolriRo.EntityType.eSgLineEntity :
      case SolriRo.EntityType.eSgPolylineEntity :
      // Lines and polylines, single or multipart, all share the polyline type family. jo writes
      // the envelope, the bNumM part offsets and the point data.
      case SolriRo.EntityType.eSgLineEntity | SolriRo.EntityType.eSgMultiPartEntity :
      case SolriRo.EntityType.eSgPolylineEntity | SolriRo.EntityType.eSgMultiPartEntity :
        if(bHasZ != 0 && bHasM != 0)
        {
          bNumPoints = (int)SolriRo.SgESRIBinaryShapeType.ePolylineZM;
        }
        else
        if(bHasZ != 0)
        {
          bNumPoints = (int)SolriRo.SgESRIBinaryShapeType.ePolylineZ;
        }
        else
        if(bHasM != 0)
        {
          bNumPoints = (int)SolriRo.SgESRIBinaryShapeType.ePolylineM;
        }
        else
        {
          bNumPoints = (int)SolriRo.SgESRIBinaryShapeType.ePolyline;
        }
        jt(binary_shape,byte_order,bNumPoints);
        jo(numParts,bNumM,parts,envelope_xy,zmin,zmax,mmin,mmax,points,zvalues,measures,binary_shape,byte_order);
        break;
      // Polygons use the same jo layout and differ from polylines only in the type word.
      case SolriRo.EntityType.eSgPolygonEntity :
      case SolriRo.EntityType.eSgPolygonEntity | SolriRo.EntityType.eSgMultiPartEntity :
        if(bHasZ != 0 && bHasM != 0)
        {
          bNumPoints = (int)SolriRo.SgESRIBinaryShapeType.ePolygonZM;
        }
        else
        if(bHasZ != 0)
        {
          bNumPoints = (int)SolriRo.SgESRIBinaryShapeType.ePolygonZ;
        }
        else
        if(bHasM != 0)
        {
          bNumPoints = (int)SolriRo.SgESRIBinaryShapeType.ePolygonM;
        }
        else
        {
          bNumPoints = (int)SolriRo.SgESRIBinaryShapeType.ePolygon;
        }
        jt(binary_shape,byte_order,bNumPoints);
        jo(numParts,bNumM,parts,envelope_xy,zmin,zmax,mmin,mmax,points,zvalues,measures,binary_shape,byte_order);
        break;
      // An unrecognized entity writes nothing and returns eSgBADBINARYINPUT, but it still falls
      // through to set binary_size.
      default :
        retval = SolriRo.ErrorIndication.eSgBADBINARYINPUT;
        break;
    }

    // binary_size is set only on paths that reach this line. Earlier jumps to FINISH leave the
    // caller's value unchanged.
    binary_size = out_size;
FINISH :
    return retval;
  }
}
