/*
 * Clips shapes to the valid region (horizon) of their coordinate system, and unprojects points so
 * their longitudes run continuously across the dateline. Both clip methods follow the same steps.
 * They ask the projection engine for horizons and turn each rectangle or polygon horizon into an
 * envelope entry. They drop entries that miss the shape's filter envelope or lie inside a
 * rectangle entry. Then they either clip against the one remaining horizon, or join all remaining
 * horizons with sg_joinEnvelope and clip once. Errors come back as nonzero codes, usually after
 * clippedShape has been emptied with sg_deletePolygon. The unprojection method also reports,
 * through duplicateShift, which side of the dateline the unwrapped longitude range straddles.
 */
using System;
using ESRI.ArcGIS.PE;
using SolriRo;

internal partial class Module
{
    /// <summary>
    /// Clips a shape in projected coordinates to the horizons of its PCS and writes the result into
    /// clippedShape. Returns 0 on success, even when the result is empty. Returns the first nonzero
    /// code from a helper on failure.
    /// </summary>
    internal static int sg_clipProjectedShapeToHorizon(SgShapeRecord projCoordShape, SgShapeRecord clippedShape)
    {
        // Only the low byte of the entity is kept. It is compared with polygonEntity to choose
        // between rectangle-only clipping and full polygon clipping.
        const int genusMask = 255;
        const int polygonEntity = 8;
        SgShapeRecord geoCoordShape = null,
            innerClippedShape = null,
            horizonShape = null;
        double minGeoX = 0,
            minGeoY = 0;
        SgShapeRecord[] geoCoordShapes = null;
        SgHorizonList[] horizonLists;
        int k = 0,
            j,
            teResult,
            horizonCount,
            horizonCountPe;
        PeHorizon[] pcsPeHorizons;
        int horizonCountGcs,
            envelopeFound,
            i;
        double[,] bounds;
        double falseEastOffset,
            falseNorthOffset;
        SgShapeRecord[] clippedShapes;
        int kind,
            flags,
            geoCoordEntityType;
        SgShapeEnvelope boundedEnvelope = new SgShapeEnvelope();
        // These records start null and are filled through ref parameters by
        // sg_getClippedGeoHorizon.
        SgShapeRecord tempHorizonRecord = null;
        SgShapeRecord filterEnvelope = null;

        // The output gets the input's coordinate reference before any step that can return early.
        te_CopyShapeRecordCoordRef(clippedShape.coord_ref, projCoordShape.coord_ref);
        geoCoordEntityType = projCoordShape.entity & genusMask; /*get entity type*/
        // The list is sized from getNump() of element 0, so that element's count is taken as the
        // number of horizons. The loop reads the PE array by j but fills horizonLists densely by
        // k, so k never exceeds j.
        pcsPeHorizons = ((PeProjcs)projCoordShape.coord_ref.cs).horizonPcsGenerate();
        horizonLists = new SgHorizonList[pcsPeHorizons[0].getNump()];
        horizonCountGcs = 0;
        horizonCount = horizonCountGcs;
        // k counts filled entries. horizonCount counts rectangle entries and horizonCountGcs
        // counts polygon entries. Both counters are kept in step with every entry that is later
        // nulled.
        for (j = 0, k = 0; j < pcsPeHorizons[0].getNump(); j++)
        {
            switch (pcsPeHorizons[j].getKind())
            {
                // Rows 0 and 1 of a rectangle's getCoord() are copied as its minimum and maximum
                // corners.
                case 0: /* If rectangle */
                    {
                        horizonLists[k].horizon = pcsPeHorizons[j];
                        horizonLists[k].fromPe = 1;
                        horizonLists[k].envelope.minx = pcsPeHorizons[j].getCoord()[0, 0];
                        horizonLists[k].envelope.miny = pcsPeHorizons[j].getCoord()[0, 1];
                        horizonLists[k].envelope.maxx = pcsPeHorizons[j].getCoord()[1, 0];
                        horizonLists[k].envelope.maxy = pcsPeHorizons[j].getCoord()[1, 1];
                        k++;
                        horizonCount++;
                    }
                    break;
                // A polygon's envelope is the bounding box of its first getSize() vertices, seeded
                // from vertex 0. For example, vertices (0,0), (4,1) and (2,-3) give minx 0, miny
                // -3, maxx 4 and maxy 1.
                case 1: /* If polygon */
                    {
                        horizonLists[k].horizon = pcsPeHorizons[j];
                        horizonLists[k].fromPe = 1;
                        bounds = pcsPeHorizons[j].getCoord();
                        horizonLists[k].envelope.minx = bounds[0, 0];
                        horizonLists[k].envelope.miny = bounds[0, 1];
                        horizonLists[k].envelope.maxx = bounds[0, 0];
                        horizonLists[k].envelope.maxy = bounds[0, 1];
                        horizonCountPe = pcsPeHorizons[j].getSize();
                        for (i = 1; i < horizonCountPe; i++)
                        {
                            if (bounds[i, 0] < horizonLists[k].envelope.minx)
                                horizonLists[k].envelope.minx = bounds[i, 0];
                            if (bounds[i, 1] < horizonLists[k].envelope.miny)
                                horizonLists[k].envelope.miny = bounds[i, 1];
                            if (bounds[i, 0] > horizonLists[k].envelope.maxx)
                                horizonLists[k].envelope.maxx = bounds[i, 0];
                            if (bounds[i, 1] > horizonLists[k].envelope.maxy)
                                horizonLists[k].envelope.maxy = bounds[i, 1];
                        }
                        k++;
                        horizonCountGcs++;
                    }
                    break;
                // Kinds 2 and 3 add no entry, so they take no part in any later step.
                case 2: { } break;
                case 3: { } break;
            }
        }
        // Gets the shape's own filter envelope. A failure empties the output and returns the code.
        flags = sg_getClippingFilterEnvelope(projCoordShape, 0, ref boundedEnvelope);
        if (0 != flags)
        {
            sg_deletePolygon(clippedShape);
            return flags;
        }
        // Drops any horizon whose envelope lies wholly left of, right of, above or below the
        // shape's envelope. Its kind's counter is decremented and the entry is nulled, and every
        // later loop skips null entries. Example: a shape spanning x 10..20 against a horizon with
        // maxx 5 is dropped.
        for (j = 0; j < k; j++)
        {
            if (boundedEnvelope.minx > horizonLists[j].envelope.maxx
                || boundedEnvelope.miny > horizonLists[j].envelope.maxy
                || boundedEnvelope.maxx < horizonLists[j].envelope.minx
                || boundedEnvelope.maxy < horizonLists[j].envelope.miny
                )
            {
                switch (horizonLists[j].horizon.getKind())
                {
                    case 0:
                        horizonCount--;
                        break;
                    case 1:
                        horizonCountGcs--;
                        break;
                }
                horizonLists[j].horizon = null;
            }
        }
        // No horizon touches the shape, and the first PE horizon's inclusive flag decides the
        // result. If it is inclusive, nothing is kept and the output is emptied. If it is
        // exclusive, nothing is cut and the input is copied through unchanged.
        if (horizonCountGcs + horizonCount == 0)
        {
            teResult = 0;
            if (pcsPeHorizons[0].getInclusive() != 0)
                sg_deletePolygon(clippedShape);
            else
                teResult = te_CopyShapeRecord(projCoordShape, clippedShape);
            return teResult;
        }
        // Pruning runs only if at least one rectangle and more than one horizon remain. An entry
        // whose envelope lies inside a rectangle's envelope (edges may touch) is nulled. With two
        // identical rectangles, the first nulls the second, and the second is then skipped as
        // null, so one survives.
        if (horizonCount > 0 && horizonCount + horizonCountGcs > 1)
        {
            for (i = 0; i < k; i++)
            {
                if (horizonLists[i].horizon == null || horizonLists[i].horizon.getKind() != 0)
                    continue;
                for (j = 0; j < k; j++)
                {
                    if (j == i || horizonLists[j].horizon == null)
                        continue;
                    if (horizonLists[i].envelope.minx <= horizonLists[j].envelope.minx
                        && horizonLists[i].envelope.miny <= horizonLists[j].envelope.miny
                        && horizonLists[i].envelope.maxx >= horizonLists[j].envelope.maxx
                        && horizonLists[i].envelope.maxy >= horizonLists[j].envelope.maxy
                        )
                    {
                        switch (horizonLists[j].horizon.getKind())
                        {
                            case 0:
                                horizonCount--;
                                break;
                            case 1:
                                horizonCountGcs--;
                                break;
                        }
                        horizonLists[j].horizon = null;
                    }
                }
            }
        }
        // Takes the lowest minx and the lowest miny over the surviving envelopes. At least one
        // entry survives here, so both are set.
        envelopeFound = 0;
        for (j = 0; j < k; j++)
        {
            if (horizonLists[j].horizon == null)
                continue;
            if (envelopeFound == 0)
            {
                minGeoX = horizonLists[j].envelope.minx;
                minGeoY = horizonLists[j].envelope.miny;
                envelopeFound = 1;
            }
            else
            {
                if (horizonLists[j].envelope.minx < minGeoX)
                    minGeoX = horizonLists[j].envelope.minx;
                if (horizonLists[j].envelope.miny < minGeoY)
                    minGeoY = horizonLists[j].envelope.miny;
            }
        }
        // Each offset is the distance from that minimum up to the false origin, clamped at 0. For
        // example, falseX 500000 with minGeoX -100000 gives 600000. falseX 0 with minGeoX 100
        // gives -100, which is clamped to 0.
        falseEastOffset = projCoordShape.coord_ref.falseX - minGeoX;
        if (falseEastOffset < 0.0)
            falseEastOffset = 0.0;
        falseNorthOffset = projCoordShape.coord_ref.falseY - minGeoY;
        if (falseNorthOffset < 0.0)
            falseNorthOffset = 0.0;
        // A positive offset on either axis clips a shifted copy made by sg_shiftShapeFalseOrigin.
        // Otherwise the caller's shape itself is clipped. If creating the copy fails, the code is
        // returned without emptying clippedShape.
        if (falseEastOffset > 0.0 || falseNorthOffset > 0.0)
        {
            flags = te_CreateShapeRecord(projCoordShape.coord_ref, out innerClippedShape);
            if (0 != flags)
            {
                return flags;
            }
            flags = sg_shiftShapeFalseOrigin(projCoordShape, innerClippedShape, falseEastOffset, falseNorthOffset);
            if (0 != flags)
            {
                sg_deletePolygon(clippedShape);
                return flags;
            }
        }
        else
        {
            innerClippedShape = projCoordShape;
        }
        // In the single-horizon path the scan needs no bound, because a combined count of 1
        // guarantees exactly one non-null entry.
        if (horizonCount + horizonCountGcs == 1)
        {
            j = 0;
            while (true)
            {
                if (null != horizonLists[j].horizon)
                    break;
                else
                    j++;
            }
            kind = horizonLists[j].horizon.getKind();
            switch (kind)
            {
                case 0: /* Rectangle */
                    // An inclusive rectangle against a non-polygon shape takes the envelope-only
                    // rectangle clip. An exclusive rectangle, or any polygon shape, falls through
                    // to the polygon path below.
                    if (horizonLists[j].horizon.getInclusive() == 0
                        || polygonEntity == geoCoordEntityType
                        )
                        goto case 1;
                    teResult = sg_clipShapeToHorizonRect(innerClippedShape, ref horizonLists[j].envelope, clippedShape);
                    return teResult;
                case 1: /* Polygon */
                    clippedShapes = null;
                    // Builds the horizon as a shape record in the coordinate reference of the
                    // shape being clipped. Here it is passed entity 0 and unit factor 0.
                    teResult = sg_getClippedGeoHorizon(ref horizonLists[j], innerClippedShape.coord_ref, 0, 0.0, ref horizonShape);
                    if (0 != teResult)
                    {
                        sg_deletePolygon(clippedShape);
                        return teResult;
                    }
                    // When the horizon is inclusive, only element 0 of sg_clipShape's result array
                    // is copied. A null array or a null first element leaves the output emptied
                    // and teResult at 0.
                    if (horizonLists[j].horizon.getInclusive() != 0)
                    {
                        teResult = sg_clipShape(innerClippedShape, horizonShape, out clippedShapes);
                        if (0 != teResult)
                        {
                            sg_deletePolygon(clippedShape);
                            return teResult;
                        }
                        else if (clippedShapes != null && clippedShapes[0] != null)
                            teResult = te_CopyShapeRecord(clippedShapes[0], clippedShape);
                        else
                            sg_deletePolygon(clippedShape);
                    }
                    else
                    {
                        // When the horizon is exclusive, the helper writes its result straight
                        // into clippedShape.
                        teResult = sg_clipCoordShapeExclHorizon(innerClippedShape, horizonShape, clippedShape);
                        if (0 != teResult)
                        {
                            sg_deletePolygon(clippedShape);
                            return teResult;
                        }
                    }
                    return teResult;
            }
        }
        // In the multi-horizon path, geoCoordShape is scratch space that receives each join.
        flags = te_CreateShapeRecord(innerClippedShape.coord_ref, out geoCoordShape);
        if (0 != flags)
        {
            sg_deletePolygon(clippedShape);
            return flags;
        }
        j = 0;
        while (true)
        {
            if (null != horizonLists[j].horizon)
                break;
            else
                j++;
        }
        // Seeds the running union in filterEnvelope with the first surviving horizon.
        flags = sg_getClippedGeoHorizon(ref horizonLists[j], innerClippedShape.coord_ref, 0, 0.0, ref filterEnvelope);
        if (0 != flags)
        {
            sg_deletePolygon(clippedShape);
            return flags;
        }
        // Each further horizon is built into tempHorizonRecord and joined with the union into the
        // scratch record. filterEnvelope is then deleted, refilled from the scratch record, and
        // the scratch record is deleted for the next round.
        for (j++; j < k; j++)
        {
            if (horizonLists[j].horizon == null)
                continue;
            flags = sg_getClippedGeoHorizon(ref horizonLists[j], innerClippedShape.coord_ref, 0, 0,
                                            ref tempHorizonRecord);
            if (0 != flags)
            {
                sg_deletePolygon(clippedShape);
                return flags;
            }
            flags = sg_joinEnvelope(filterEnvelope, tempHorizonRecord, geoCoordShape);
            if (0 != flags)
            {
                sg_deletePolygon(clippedShape);
                return flags;
            }
            sg_deletePolygon(filterEnvelope);
            flags = te_CopyShapeRecord(geoCoordShape, filterEnvelope);
            if (0 != flags)
            {
                sg_deletePolygon(clippedShape);
                return flags;
            }
            sg_deletePolygon(geoCoordShape);
        }
        // horizonShape now holds the joined horizons.
        horizonShape = filterEnvelope;
        geoCoordShapes = null;
        // Only the first surviving horizon's inclusive flag decides between keeping the inside and
        // keeping the outside of the union. The flags of the other horizons are not read.
        for (j = 0; j < k; j++)
        {
            if (horizonLists[j].horizon == null)
                continue;
            break;
        }
        if (horizonLists[j].horizon.getInclusive() != 0)
        {
            flags = sg_clipShape(innerClippedShape, horizonShape, out geoCoordShapes);
            if (0 != flags)
            {
                sg_deletePolygon(clippedShape);
                return flags;
            }
            if (geoCoordShapes != null && geoCoordShapes[0] != null)
                flags = te_CopyShapeRecord(geoCoordShapes[0], clippedShape);
            else
                sg_deletePolygon(clippedShape);
        }
        else
        {
            flags = sg_clipCoordShapeExclHorizon(innerClippedShape, horizonShape, clippedShape);
            if (0 != flags)
            {
                sg_deletePolygon(clippedShape);
                return flags;
            }
        }
        // Returns the code of the final copy or clip, or 0 when the output was only emptied.
        return flags;
    }
    /// <summary>
    /// Clips a shape to the horizon of its coordinate system. For a geographic system this is a
    /// fixed longitude/latitude rectangle. For a projected system it is the horizons of the PCS's
    /// geographic system, split at the dateline where the engine asks for replication. Returns 0 or
    /// the first nonzero helper code.
    /// </summary>
    internal static int sg_clipGeographicShapeToHorizon(SgShapeRecord geoCoordShape, SgShapeRecord clippedShape)
    {
        const int genusMask = 255;
        const int polygonEntity = 8;
        const int projcsType = 2;
        SgHorizonList[] horizonLists;
        int k = 0,
            j;
        int teResult,
            horizonCount,
            horizonCountPe;
        double falseOriginEast,
            unitFactor;
        PeHorizon[] gcsPeHorizons;
        double[,] bounds;
        int isGeographic;
        int i,
            kind,
            flags,
            cloneEntity;
        short replicatedCount = 0;
        SgShapeRecord[] clippedShapes;
        SgShapeRecord[] clippedShapes1;
        SgHorizonList pseudoHorizonRecord;
        SgShapeEnvelope boundedEnvelope = new SgShapeEnvelope();
        PeHorizon pseudoHorizon;
        double falseNoffset;
        SgShapeRecord horizonShape1 = null;
        SgShapeRecord filterEnvelope = null;
        SgShapeRecord geoCoordShape2 = null;
        SgShapeRecord tempHorizonRecord = null;
        SgShapeRecord[] clippedShapesExclHorizon;
        int n,
            kind1,
            horizonCountGcs;

        te_CopyShapeRecordCoordRef(clippedShape.coord_ref, geoCoordShape.coord_ref);
        // Type 2 marks a projected system. In either case unitFactor is the angular unit of the
        // geographic system and converts radians into coordinate units.
        if (((PeObject)geoCoordShape.coord_ref.cs).getType() == projcsType)
        {
            unitFactor = ((PeProjcs)geoCoordShape.coord_ref.cs).getGeogcs().getUnit().getUnitFactor(); /*unit factor*/
            isGeographic = 0;
        }
        else
        {
            unitFactor = ((PeGeogcs)geoCoordShape.coord_ref.cs).getUnit().getUnitFactor();
            isGeographic = 1;
        }
        cloneEntity = geoCoordShape.entity & genusMask; /*get entity type*/
        // In the geographic path, the rectangle's lower-left corner is the false origin, limited
        // to no less than -180 and -90. Its upper-right corner is fixed at half and quarter turns.
        // Values go from degrees to radians and then into the system's unit. Example: falseX -200
        // with a degree unit factor of π/180 gives minx -180 and maxx 180.
        if (isGeographic != 0)
        {
            SgShapeEnvelope filterbound = new SgShapeEnvelope();
            falseOriginEast = -180.0;
            if (falseOriginEast < geoCoordShape.coord_ref.falseX)
                falseOriginEast = geoCoordShape.coord_ref.falseX;
            falseNoffset = -90.0;
            if (falseNoffset < geoCoordShape.coord_ref.falseY)
                falseNoffset = geoCoordShape.coord_ref.falseY;
            filterbound.minx = falseOriginEast * Math.PI / 180.0;
            filterbound.miny = falseNoffset * Math.PI / 180.0;
            filterbound.maxx = Math.PI;
            filterbound.maxy = Math.PI / 2.0;
            filterbound.minx = filterbound.minx / unitFactor;
            filterbound.miny = filterbound.miny / unitFactor;
            filterbound.maxx = filterbound.maxx / unitFactor;
            filterbound.maxy = filterbound.maxy / unitFactor;

            // Non-polygons go straight to rectangle clipping. Polygons need a horizon shape, so
            // the rectangle is wrapped in a kind-0 pseudo horizon that sg_getClippedGeoHorizon can
            // consume. That call also receives the entity type and unitFactor.
            if (polygonEntity != cloneEntity)
                teResult = sg_clipShapeToHorizonRect(geoCoordShape, ref filterbound,
                                                           clippedShape);
            else
            {
                clippedShapes = null;
                pseudoHorizonRecord = new SgHorizonList();
                pseudoHorizon = new PeHorizon();
                /*make a rectangle to adapt to global routines*/
                pseudoHorizonRecord.envelope = filterbound;
                pseudoHorizonRecord.horizon = pseudoHorizon;
                pseudoHorizon.setKind(0);
                teResult = sg_getClippedGeoHorizon(ref pseudoHorizonRecord, geoCoordShape.coord_ref, cloneEntity,
                                                    unitFactor, ref filterEnvelope);
                if (0 != teResult)
                {
                    sg_deletePolygon(clippedShape);
                    return teResult;
                }
                // Sets bit 0x0001 of status_mask on the caller's shape before clipping. The bit
                // stays set after return, and every later clip in this method does the same.
                geoCoordShape.status_mask = (short)(geoCoordShape.status_mask | 0x0001);
                teResult = sg_clipShape(geoCoordShape, filterEnvelope, out clippedShapes);
                if (0 != teResult)
                {
                    sg_deletePolygon(clippedShape);
                    return teResult;
                }
                if (clippedShapes != null && clippedShapes[0] != null)
                    teResult = te_CopyShapeRecord(clippedShapes[0], clippedShape);
                else
                    sg_deletePolygon(clippedShape);
            }
            return teResult;
        }

        // In the projected path, envelope entries are built from the geographic horizons with the
        // same rules as in the projected method. Kinds other than 0 and 1 add no entry.
        gcsPeHorizons = ((PeProjcs)geoCoordShape.coord_ref.cs).horizonGcsGenerate();
        horizonLists = new SgHorizonList[gcsPeHorizons[0].getNump()];
        horizonCountGcs = 0;
        horizonCount = horizonCountGcs;
        for (j = 0, k = 0; j < gcsPeHorizons[0].getNump(); j++)
        {
            switch (gcsPeHorizons[j].getKind())
            {
                case 0: /* If rectangle */
                    {
                        horizonLists[k].horizon = gcsPeHorizons[j];
                        horizonLists[k].fromPe = 1;
                        horizonLists[k].envelope.minx = gcsPeHorizons[j].getCoord()[0, 0];
                        horizonLists[k].envelope.miny = gcsPeHorizons[j].getCoord()[0, 1];
                        horizonLists[k].envelope.maxx = gcsPeHorizons[j].getCoord()[1, 0];
                        horizonLists[k].envelope.maxy = gcsPeHorizons[j].getCoord()[1, 1];
                        k++;
                        horizonCount++;
                    }
                    break;
                case 1: /* If polygon */
                    {
                        horizonLists[k].horizon = gcsPeHorizons[j];
                        horizonLists[k].fromPe = 1;
                        bounds = gcsPeHorizons[j].getCoord();
                        horizonLists[k].envelope.minx = bounds[0, 0];
                        horizonLists[k].envelope.miny = bounds[0, 1];
                        horizonLists[k].envelope.maxx = bounds[0, 0];
                        horizonLists[k].envelope.maxy = bounds[0, 1];
                        horizonCountPe = gcsPeHorizons[j].getSize();
                        for (i = 1; i < horizonCountPe; i++)
                        {
                            if (bounds[i, 0] < horizonLists[k].envelope.minx)
                                horizonLists[k].envelope.minx = bounds[i, 0];
                            if (bounds[i, 1] < horizonLists[k].envelope.miny)
                                horizonLists[k].envelope.miny = bounds[i, 1];
                            if (bounds[i, 0] > horizonLists[k].envelope.maxx)
                                horizonLists[k].envelope.maxx = bounds[i, 0];
                            if (bounds[i, 1] > horizonLists[k].envelope.maxy)
                                horizonLists[k].envelope.maxy = bounds[i, 1];
                        }
                        k++;
                        horizonCountGcs++;
                    }
                    break;
            }
        }
        /*split horizons that cross dateline*/
        flags = 0;
        // A replicate value of 1 splits the horizon with mode 1, and 2 splits with mode 2. A value
        // of 3 splits with mode 2 and then, if that succeeded, with mode 1. horizonLists and k are
        // passed by reference. replicatedCount (0 to 2) is added to the counter of that PE
        // horizon's kind, so each split counts as one more horizon of the same kind.
        for (i = 0; i < gcsPeHorizons[0].getNump(); i++)
        {
            teResult = 0;
            replicatedCount = 0;
            switch (gcsPeHorizons[i].getReplicate())
            {
                case 2:
                case 3:
                    teResult = sg_splitHorizon(i, 2, unitFactor, ref horizonLists, ref k);
                    replicatedCount++;
                    if (2 == gcsPeHorizons[i].getReplicate()) break;
                    goto case 1;
                case 1:
                    if (0 == teResult)
                    {
                        teResult = sg_splitHorizon(i, 1, unitFactor, ref horizonLists, ref k);
                        replicatedCount++;
                    }
                    break;
            }
            // A failed split empties the output before returning.
            if (0 != teResult)
            {
                sg_deletePolygon(clippedShape);
                return teResult;
            }

            switch (gcsPeHorizons[i].getKind())
            {
                case 0:
                    horizonCount += replicatedCount;
                    break;
                case 1:
                    horizonCountGcs += replicatedCount;
                    break;
            }
        }
        // After the splits, entries that miss the shape's filter envelope are dropped, using the
        // same overlap test as the projected method.
        flags = sg_getClippingFilterEnvelope(geoCoordShape, 0, ref boundedEnvelope);
        if (0 != flags)
        {
            sg_deletePolygon(clippedShape);
            return flags;
        }
        for (j = 0; j < k; j++)
        {
            if (boundedEnvelope.minx > horizonLists[j].envelope.maxx
                || boundedEnvelope.miny > horizonLists[j].envelope.maxy
                || boundedEnvelope.maxx < horizonLists[j].envelope.minx
                || boundedEnvelope.maxy < horizonLists[j].envelope.miny
                )
            {
                n = horizonLists[j].horizon.getKind();
                switch (n)
                {
                    case 0:
                        horizonCount--;
                        break;
                    case 1:
                        horizonCountGcs--;
                        break;
                }
                horizonLists[j].horizon = null;
            }
        }
        // Same rule as the projected method, judged by the first geographic horizon's inclusive
        // flag.
        if (horizonCountGcs + horizonCount == 0)
        {
            teResult = 0;
            if (gcsPeHorizons[0].getInclusive() != 0)
                sg_deletePolygon(clippedShape);
            else
                teResult = te_CopyShapeRecord(geoCoordShape, clippedShape);
            return teResult;
        }
        // The same containment pruning as in the projected method, now also covering the entries
        // added by the splits.
        if (horizonCount > 0 && horizonCount + horizonCountGcs > 1)
        {
            for (i = 0; i < k; i++)
            {
                if (horizonLists[i].horizon == null || horizonLists[i].horizon.getKind() != 0)
                    continue;
                for (j = 0; j < k; j++)
                {
                    if (j == i || horizonLists[j].horizon == null)
                        continue;
                    if (horizonLists[i].envelope.minx <= horizonLists[j].envelope.minx
                        && horizonLists[i].envelope.miny <= horizonLists[j].envelope.miny
                        && horizonLists[i].envelope.maxx >= horizonLists[j].envelope.maxx
                        && horizonLists[i].envelope.maxy >= horizonLists[j].envelope.maxy
                        )
                    {
                        kind1 = horizonLists[j].horizon.getKind();
                        switch (kind1)
                        {
                            case 0:
                                horizonCount--;
                                break;
                            case 1:
                                horizonCountGcs--;
                                break;
                        }
                        horizonLists[j].horizon = null;
                    }
                }
            }
        }
        // The single-horizon path matches the projected method, but the horizon is built with
        // cloneEntity and unitFactor. The status bit is set before both the inclusive and the
        // exclusive clip. No false-origin shift is applied in this method.
        if (horizonCount + horizonCountGcs == 1)
        {
            j = 0;
            while (true)
            {
                if (null != horizonLists[j].horizon)
                    break;
                else
                    j++;
            }
            kind = horizonLists[j].horizon.getKind();
            switch (kind)
            {
                case 0: /* Rectangle */
                    if (horizonLists[j].horizon.getInclusive() == 0
                        || polygonEntity == cloneEntity
                        )
                        goto case 1;
                    teResult = sg_clipShapeToHorizonRect(geoCoordShape, ref horizonLists[j].envelope, clippedShape);
                    return teResult;
                case 1: /* Polygon */
                    clippedShapes1 = null;
                    teResult = sg_getClippedGeoHorizon(ref horizonLists[j], geoCoordShape.coord_ref, cloneEntity, unitFactor,
                                                ref horizonShape1);
                    if (0 != teResult)
                    {
                        sg_deletePolygon(clippedShape);
                        return teResult;
                    }
                    if (horizonLists[j].horizon.getInclusive() != 0)
                    {
                        geoCoordShape.status_mask = (short)(geoCoordShape.status_mask | 0x0001);
                        teResult = sg_clipShape(geoCoordShape, horizonShape1, out clippedShapes1);
                        if (0 != teResult)
                        {
                            sg_deletePolygon(clippedShape);
                            return teResult;
                        }
                        if (clippedShapes1 != null && clippedShapes1[0] != null)
                            teResult = te_CopyShapeRecord(clippedShapes1[0], clippedShape);
                        else
                            sg_deletePolygon(clippedShape);
                    }
                    else
                    {
                        geoCoordShape.status_mask = (short)(geoCoordShape.status_mask | 0x0001);
                        teResult = sg_clipCoordShapeExclHorizon(geoCoordShape, horizonShape1, clippedShape);
                        if (0 != teResult)
                        {
                            sg_deletePolygon(clippedShape);
                            return teResult;
                        }
                    }
                    return teResult;
            }
        }
        // The multi-horizon join uses the same order as the projected method: build, join into
        // geoCoordShape2, delete the union, copy it back, clear the scratch record.
        flags = te_CreateShapeRecord(geoCoordShape.coord_ref, out geoCoordShape2);
        if (0 != flags)
        {
            sg_deletePolygon(clippedShape);
            return flags;
        }
        j = 0;
        while (true)
        {
            if (null != horizonLists[j].horizon)
                break;
            else
                j++;
        }
        flags = sg_getClippedGeoHorizon(ref horizonLists[j], geoCoordShape.coord_ref, cloneEntity, unitFactor, ref filterEnvelope);
        if (0 != flags)
        {
            sg_deletePolygon(clippedShape);
            return flags;
        }
        for (j++; j < k; j++)
        {
            if (horizonLists[j].horizon == null)
                continue;
            flags = sg_getClippedGeoHorizon(ref horizonLists[j], geoCoordShape.coord_ref, cloneEntity, unitFactor,
                                            ref tempHorizonRecord);
            if (0 != flags)
            {
                sg_deletePolygon(clippedShape);
                return flags;
            }
            flags = sg_joinEnvelope(filterEnvelope, tempHorizonRecord, geoCoordShape2);
            if (0 != flags)
            {
                sg_deletePolygon(clippedShape);
                return flags;
            }
            sg_deletePolygon(filterEnvelope);
            flags = te_CopyShapeRecord(geoCoordShape2, filterEnvelope);
            if (0 != flags)
            {
                sg_deletePolygon(clippedShape);
                return flags;
            }
            sg_deletePolygon(geoCoordShape2);
        }
        horizonShape1 = filterEnvelope;
        clippedShapesExclHorizon = null;
        for (j = 0; j < k; j++)
        {
            if (horizonLists[j].horizon == null)
                continue;
            break;
        }
        // The first surviving horizon's inclusive flag again chooses between sg_clipShape, using
        // only its first result, and sg_clipCoordShapeExclHorizon.
        if (horizonLists[j].horizon.getInclusive() != 0)
        {
            geoCoordShape.status_mask = (short)(geoCoordShape.status_mask | 0x0001);
            teResult = sg_clipShape(geoCoordShape, horizonShape1, out clippedShapesExclHorizon);
            if (0 != teResult)
            {
                sg_deletePolygon(clippedShape);
                return teResult;
            }
            if (clippedShapesExclHorizon != null && clippedShapesExclHorizon[0] != null)
                teResult = te_CopyShapeRecord(clippedShapesExclHorizon[0], clippedShape);
            else
                sg_deletePolygon(clippedShape);
        }
        else
        {
            geoCoordShape.status_mask = (short)(geoCoordShape.status_mask | 0x0001);
            teResult = sg_clipCoordShapeExclHorizon(geoCoordShape, horizonShape1, clippedShape);
            if (0 != teResult)
            {
                sg_deletePolygon(clippedShape);
                return teResult;
            }
        }
        return teResult;
    }
    /// <summary>
    /// Unprojects pointCount points through the PCS into geographic coordinates, optionally
    /// applying a geographic transformation. The results are written into projectedPoints with
    /// longitudes made continuous, and duplicateShift is set. Needs pointCount of at least 1 and at
    /// least pointCount rows in projectedPoints. Returns 0 or invalidTransformError.
    /// </summary>
    internal static int sg_unprojectPointsAcrossDateline(SgCoordRefRecord coordRef, PeGeogtran geogTran, int tranMode,
              PePCSInfo pcsInfo, int srcType, int pointCount, SgSimpleShapePoint[] points,
              double[,] projectedPoints, ref SgDuplicateShift duplicateShift)
    {
        const int genusMask = 255;
        const int polygonEntity = 8;
        const int geog2ToGeog1Mode = 4;
        const int invalidTransformError = -2026;
        int count,
            den_x;
        double xLow,
            xHigh,
            andDenX,
            unitFactor;
        double dateLine,
            dateLine360,
            xDiff;
        int px,
            i,
            clippedCentralMeridian = 0;
        double xnew,
            prevX,
            prevY,
            wrapTriggerSum;
        double xy_difference;
        int isAnomalyX = 0;
        double gridEdgeEpsilon;

        // dateLine is half a turn in the geographic unit: with degrees, π divided by π/180 gives
        // 180. It is snapped to exactly 180 when within 1e-10. gridEdgeEpsilon is 2e-7 radians in
        // the same unit, about 1.15e-5 degrees.
        unitFactor = ((PeProjcs)coordRef.cs).getGeogcs().getUnit().getUnitFactor();
        dateLine = Math.PI / unitFactor;
        if (Math.Abs(dateLine - 180) < 1.0e-10)
        {
            dateLine = 180;
        }
        dateLine360 = dateLine * 2.0;
        gridEdgeEpsilon = 2.0e-7 / unitFactor;
        // The points are copied into the two-column array that the engine transforms in place.
        for (px = 0; px < pointCount; px++)
        {
            projectedPoints[px, 0] = points[px].x;
            projectedPoints[px, 1] = points[px].y;
        }
        // If projToGeog converts fewer points than given, the whole call fails.
        count = ESRI.ArcGIS.PE.PeCSTransformations.projToGeog((PeProjcs)coordRef.cs, pointCount, projectedPoints);
        if (pointCount != count)
        {
            return invalidTransformError;
        }
        // tranMode 0 skips the datum step. Mode 4 runs geog2ToGeog1, and any other nonzero mode
        // runs geog1ToGeog2. A returned count of 0 is accepted here, unlike after projToGeog.
        if (0 != tranMode)
        {
            if (geog2ToGeog1Mode == tranMode)
                count = ESRI.ArcGIS.PE.PeGTTransformations.geog2ToGeog1(geogTran, pointCount, projectedPoints, null);
            else
                count = ESRI.ArcGIS.PE.PeGTTransformations.geog1ToGeog2(geogTran, pointCount, projectedPoints, null);
            if (pointCount != count && count != 0)
            {
                return invalidTransformError;
            }
        }
        // Unwrapping state. andDenX is the previous stored longitude, xDiff is the offset added to
        // raw longitudes, and den_x counts jumps in the current ring. prevX and prevY hold the
        // ring's first raw point, and xLow and xHigh track the stored range.
        xnew = projectedPoints[0, 0];
        prevX = xnew;
        prevY = projectedPoints[0, 1];
        xLow = xnew;
        xHigh = xLow;
        andDenX = xLow;
        xDiff = 0.0;
        den_x = 0;
        for (i = 1; i < pointCount; i++)
        {
            xnew = projectedPoints[i, 0] + xDiff;
            // A step longer than 1.18 half-turns (212.4 in degrees) is taken as a wrap. xDiff
            // moves by a full turn, with the sign PE_SGN takes from previous minus current. In
            // degrees, a previous value of 179 and a raw -179 differ by 358, so a positive sign
            // stores 181. clippedCentralMeridian remembers the first point shifted while the
            // offset was zero.
            if (Math.Abs(andDenX - xnew) > 1.18 * dateLine)
            {
                den_x++;
                if (0.0 == xDiff)
                {
                    clippedCentralMeridian = i;
                }
                xDiff += PeMacros.PE_SGN(dateLine360, (andDenX - xnew));
                xnew = projectedPoints[i, 0] + xDiff;
            }
            projectedPoints[i, 0] = xnew;
            andDenX = xnew;
            if (xnew < xLow)
            {
                xLow = xnew;
            }
            else if (xnew > xHigh)
            {
                xHigh = xnew;
            }
            // Compares the ring's first raw point with the current raw point (xnew minus xDiff).
            // For polygons, both differences falling under gridEdgeEpsilon marks the point that
            // closes the ring.
            wrapTriggerSum = prevX - (xnew - xDiff);
            xy_difference = prevY - projectedPoints[i, 1];
            if (((srcType & genusMask) == polygonEntity) && (Math.Abs(wrapTriggerSum) < gridEdgeEpsilon)
                && (Math.Abs(xy_difference) < gridEdgeEpsilon))
            {
                // If the closing point, once shifted, still lies far from the ring's first point,
                // this counts as one more jump.
                if (Math.Abs(andDenX - xDiff - prevX) > 1.18 * dateLine)
                {
                    den_x++;
                }
                // When a closed ring has exactly one jump, the shift is undone for points from
                // clippedCentralMeridian through i. The state is then reset and isAnomalyX is set.
                // A ring with two jumps keeps its shifted values.
                if (1 == den_x)
                {
                    for (; ; )
                    {
                        if (clippedCentralMeridian > i)
                            break;
                        px = clippedCentralMeridian;
                        clippedCentralMeridian++;
                        projectedPoints[px, 0] -= xDiff;
                    }
                    den_x = 0;
                    isAnomalyX = 1;
                    xDiff = 0;
                    // i advances here and again in the for loop. The next ring's first point is
                    // therefore stored unshifted, becomes the new reference, and checks resume
                    // with the point after it.
                    i++;
                    if (i >= pointCount)
                        break;
                    andDenX = projectedPoints[i, 0];
                    prevX = andDenX;
                    prevY = projectedPoints[i, 1];
                }
            }
        }
        // Once any shift has been undone, the range is recomputed over all stored points, because
        // the unshifted values can lie outside the range gathered in the loop.
        if (isAnomalyX != 0)
        {
            prevX = projectedPoints[0, 0];
            xLow = prevX;
            xHigh = xLow;
            for (i = 1; i < pointCount; i++)
            {
                if (projectedPoints[i, 0] < xLow)
                    xLow = projectedPoints[i, 0];
                else if (projectedPoints[i, 0] > xHigh)
                    xHigh = projectedPoints[i, 0];
            }
        }

        // A range straddling +dateLine asks for a copy shifted by -360, and a range straddling
        // -dateLine asks for a copy shifted by +360. If both hold, the second wins. Example in
        // degrees: a range of 170..190 gives the negative shift.
        duplicateShift = SgDuplicateShift.SgNoDuplicate;
        if (xHigh > dateLine && xLow < dateLine)
            duplicateShift = SgDuplicateShift.SgDuplicateAndShiftNegative360;
        if (xLow < -dateLine && xHigh > -dateLine)
            duplicateShift = SgDuplicateShift.SgDuplicateAndShiftPositive360;
        return 0;
    }
}
