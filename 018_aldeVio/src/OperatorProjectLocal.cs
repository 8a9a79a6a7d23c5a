/*
 * Projects geometries and point arrays between spatial references, and folds geometries on a
 * pannable reference into one 360-degree range. An identity transform short-circuits every entry
 * point. Point-array transforms scale directly for projected-to-local pairs. Otherwise they wrap
 * the points in a MultiPoint and send it through Execute, which drives OperatorProjectCursor.
 * Folding turns envelopes and single segments into multipaths, clips the top and bottom, then
 * picks the geographic or projected folding helper. The geodetic variant first inserts points at
 * pannable-extent boundaries and then reuses FoldInto360Range.
 */
using System;
using System.Diagnostics;
namespace aldeVio
{
	internal class OperatorProjectLocal : OperatorProject
	{
		public OperatorProjectLocal(OperatorFactory engine) :
			base(engine)
		{
		}

		public override Geometry Execute(Geometry inputGeom, ProjectionTransformation transform, ProgressTracker progressTracker)
		{
			// The input instance itself is returned, not a copy, so the caller receives the same
			// object it passed in.
			if (transform.IsIdentity())
				return inputGeom;

			// The single geometry is wrapped in a one-item cursor, and the first projected result
			// is taken.
			return new OperatorProjectCursor(new SimpleGeometryCursor(inputGeom), transform, progressTracker).Next();
		}

		public override GeometryCursor Execute(GeometryCursor inputGeoms, ProjectionTransformation transform, ProgressTracker progressTracker)
		{
			if (transform.IsIdentity())
				return inputGeoms;

			// we cannot clone input geoms here since it might be a GeometryFromVertexCursor which 
			// operates on clean geometry. OperatorProjectCursor will only keep a reference to this
			// geometry until a new geometry is read... however the input cursor can be sleeping and
			// not return until the OperatorProjectCursor is finished with the input geometry
			// and if the project cursor decides to generate a new geometry, then it will stay in the cursor
			// (that includes singular vs multipart packet method return)
			return new OperatorProjectCursor(inputGeoms, transform, progressTracker);
		}

		public override int Transform(ProjectionTransformation transform, Point3D[] pointsIn, int count, Point3D[] pointsOut)
		{
			if (transform.IsIdentity())
			{
				// pointsOut must hold at least count elements, because the identity path copies
				// exactly count points.
				Array.Copy(pointsIn, pointsOut, count);
				return count;
			}

			SpatialReferenceImpl src = (SpatialReferenceImpl)(transform.GetInputSR());
			SpatialReferenceImpl dst = (SpatialReferenceImpl)(transform.GetOutputSR());
			SpatialReference.CSType srcType = src.GetCoordinateSystemType();
			SpatialReference.CSType dstType = dst.GetCoordinateSystemType();
			if (srcType == SpatialReference.CSType.Projected && dstType == SpatialReference.CSType.Local)
			{
				// The ratio of the two unit factors maps source units to destination units. For
				// example, factors 1 and 0.5 give f = 2, so (3, 4, 1) becomes (6, 8, 2).
				double f = src.m_unit.GetUnitToBaseFactor() / dst.m_unit.GetUnitToBaseFactor();
				Transformation3D scaleTrans = new Transformation3D();
				scaleTrans.SetScale(f, f, f);
				scaleTrans.Transform(pointsIn, count, pointsOut);
				return count;
			}

			MultiPoint geomIn = new MultiPoint();
			// Z is added before the points, so the Point3D Z values are stored and come back out
			// of the projection.
			geomIn.AddAttribute(VertexDescription.Semantics.Z);
			geomIn.AddPoints(pointsIn, count, 0, -1);

			// No progress tracker is passed. A null result yields zero transformed points.
			MultiPoint geomOut = (MultiPoint)(Execute(geomIn, transform, null));
			if (geomOut == null)
				return 0;

			geomOut.QueryCoordinates(pointsOut, count, 0, -1);
			// The returned count comes from the projected geometry and can differ from the
			// requested count.
			return geomOut.GetPointCount();
		}

		public override int Transform(ProjectionTransformation transform, Point2D[] pointsIn, int count, Point2D[] pointsOut)
		{
			if (transform.IsIdentity())
			{
				Array.Copy(pointsIn, pointsOut, count);
				return count;
			}

			SpatialReferenceImpl dst = (SpatialReferenceImpl)(transform.GetOutputSR());
			SpatialReferenceImpl src = (SpatialReferenceImpl)(transform.GetInputSR());
			SpatialReference.CSType srcType = src.GetCoordinateSystemType();
			SpatialReference.CSType dstType = dst.GetCoordinateSystemType();
			if (srcType == SpatialReference.CSType.Projected && dstType == SpatialReference.CSType.Local)
			{
				double f = src.m_unit.GetUnitToBaseFactor() / dst.m_unit.GetUnitToBaseFactor();
				Transformation2D scaleTrans = new Transformation2D();
				scaleTrans.SetScale(f, f);
				scaleTrans.Transform(pointsIn, count, pointsOut);
				return count;
			}

			MultiPoint geomIn = new MultiPoint();
			geomIn.AddPoints(pointsIn, count, 0, -1);

			MultiPoint geomOut = (MultiPoint)(Execute(geomIn, transform, null));
			// Unlike the 3D overload, an empty result is also reported as zero points.
			if (geomOut == null || geomOut.IsEmpty())
				return 0;

			geomOut.QueryCoordinates(pointsOut, count, 0, -1);

			return geomOut.GetPointCount();
		}

		public override Geometry FoldInto360Range(Geometry geom, SpatialReference pannableSR)
		{
			// A null geometry, a null reference or a non-pannable reference is rejected. When the
			// assert flag is set, it asserts before throwing.
			if (geom == null || pannableSR == null || !pannableSR.IsPannable())
			{
				if (GeometryException.m_assertOnException) Debug.Assert(false);
				throw new GeometryException(GeometryException.Reason.invalid_argument);
			}

			if (geom.IsEmpty())
				return geom;

			Geometry clipped;
			Geometry.GeometryType gt = geom.GetGeometryType();
			if (gt == Geometry.GeometryType.enumEnvelope)
			{
				Polygon poly = new Polygon(geom.GetDescription());
				// The envelope becomes a polygon so that the clipping and folding helpers receive
				// a multipath.
				poly.AddEnvelope((Envelope)geom, false);
				clipped = poly;
			}
			else if (((int)gt & 0x100) != 0)
			{
				Polyline poly = new Polyline(geom.GetDescription());
				// When this bit is set, the geometry is cast to Segment and wrapped in a
				// one-segment polyline.
				poly.AddSegment((Segment)geom, true);
				clipped = poly;
			}
			else
				clipped = geom;

			clipped = InternalUtils.ClipGeometryFromTopAndBottom(clipped, pannableSR);
			if (clipped.IsEmpty())
				return clipped;

			// This is a reference comparison. It is true whenever conversion or clipping produced
			// a new object.
			bool bClippingNecessary = clipped != geom;

			if (pannableSR.GetCoordinateSystemType() == SpatialReference.CSType.Geographic)
			{
				bool bClippingNecessary2 = (clipped != geom);
				return InternalUtils.FoldInto360DegreeRange(clipped, (SpatialReferenceImpl)pannableSR, 0, bClippingNecessary2);
			}

			return InternalUtils.FoldInto360DegreePCSRange(clipped, (SpatialReferenceImpl)pannableSR, 0, bClippingNecessary);

		}

		public override Geometry FoldInto360RangeGeodetic(Geometry geom, SpatialReference pannableSR, GeodeticCurve.Type curveType)
		{
			if (geom == null || pannableSR == null || !pannableSR.IsPannable())
			{
				if (GeometryException.m_assertOnException) Debug.Assert(false);
				throw new GeometryException(GeometryException.Reason.invalid_argument);
			}

			if (geom.IsEmpty())
				return geom;

			Geometry geom2 = geom;
			Geometry.GeometryType gt = geom.GetGeometryType();
			// When this bit is clear, envelopes and segments are converted and re-entered
			// recursively. Other types fall through with geom2 unchanged.
			if (((int)gt & 0x400) == 0)
			{
				if (gt == Geometry.GeometryType.enumEnvelope)
				{
					Polygon poly = new Polygon(geom.GetDescription());
					poly.AddEnvelope((Envelope)geom, false);
					return FoldInto360RangeGeodetic(poly, pannableSR, curveType);
				}
				if (((int)gt & 0x100) != 0)
				{
					Polyline poly = new Polyline(geom.GetDescription());
					poly.AddSegment((Segment)geom, true);
					return FoldInto360RangeGeodetic(poly, pannableSR, curveType);
				}
			}
			else
			{
				Geometry clipped = InternalUtils.ClipGeometryFromTopAndBottom(geom, pannableSR);

				Envelope2D env = new Envelope2D();
				clipped.QueryEnvelope(ref env);

				double vicinity = InternalUtils.CalculateToleranceFromGeometry(pannableSR, env, false);
				Envelope2D ext = new Envelope2D();
				ext = ((SpatialReferenceImpl)pannableSR)._GetPannableExtent();
				double wid = ext.xmax - ext.xmin;
				// Start snaps down to the nearest extent boundary at or below env.xmin. For
				// example, ext.xmin -180, wid 360 and env.xmin 200 give floor(380/360) = 1, so
				// start = 180.
				double start = Math.Floor((env.xmin - ext.xmin) / wid) * wid + ext.xmin;

				MultiPath mp = (MultiPath)clipped;
				while (start < env.xmax)
				{
					// Boundaries within the tolerance of either envelope edge are skipped, so
					// points are inserted only at crossings strictly inside the geometry.
					if (start > env.xmin + vicinity && start < env.xmax - vicinity)
					{
						mp = InternalUtils.InsertGeodeticPoints(mp, (SpatialReferenceImpl)pannableSR, curveType, true, start);
					}
					start += wid;
				}

				geom2 = mp;
			}

			// The densified multipath, or the unchanged geometry, is folded by the non-geodetic
			// routine.
			return FoldInto360Range(geom2, pannableSR);
		}
	}
}
