using System;
using System.Diagnostics;
using System.Linq;

namespace aldeVio
{
	/// <summary>
	/// Geometry cursor that densifies every input geometry along geodetic
	/// curves, so that no segment is longer than the given length.
	/// </summary>
	/// <remarks>
	/// The class implements the <see cref="GeometryCursor"/>
	/// interface and can be used to execute the operator progressively.
	/// </remarks>
	class OperatorGeodeticDensifyByLengthCursor 
				: GeometryCursor, IDisposable
	{
		GeometryCursor m_inputGeoms;
		// cached for performance, not owned
		private ProjectionTransformation m_projTransformPG, m_projTransformGP;

		double m_maxLength;
		SpatialReferenceImpl m_gcs;
		SpatialReferenceImpl m_sr;
		GeodeticCurve.Type m_curveType;
		int m_index;
		// cached for performance (not owned)
		ESRI.ArcGIS.PE.PeDouble m_param1ptr, m_param2ptr;
		double m_eSquared, m_a, m_rpu;
		ProgressTracker m_progressTracker;

		void _NormalizePoint(ref Point2D pt)
		{
			// Folds the angle into [-π, π]; e.g. 4 becomes 4 − 2π = -2.283.
			double new_val_lon = MathUtils.FMod(pt.x, 2 * Math.PI);
			if (Math.Abs(new_val_lon) > Math.PI)
			{
				if (new_val_lon < 0)
					new_val_lon += 2 * Math.PI;
				else
					new_val_lon -= 2 * Math.PI;
			}
			pt.x = new_val_lon;

			double new_val_lat = MathUtils.FMod(pt.y, 2 * Math.PI);
			if (Math.Abs(new_val_lat) > Math.PI)
			{
				if (new_val_lat < 0)
					new_val_lat += 2 * Math.PI;
				else
					new_val_lat -= 2 * Math.PI;
			}
			pt.y = new_val_lat;
		}

		// Densify one segment, appending it to the output geometry "geom".
		// Returns the last longitude (useful for fixing the 180 meridian cases).
		double _DensifySegmentImpl(Segment seg, MultiPath geom, 
			bool bStartNewPath, /* forces a new path to be started */
			bool bIsClosing, /* true if the last segement of the path */
			double lastLon /* last longitude value for this polypath
							*             in the destination geometry
							*/)
		{
			Debug.Assert(geom != null);

			Point2D seg_start = new Point2D()
			{
				x = seg.m_xStart,
				y = seg.m_yStart
			};
			double rpu_seg = m_rpu;
			seg_start.x = seg_start.x * rpu_seg;
			seg_start.y = seg_start.y * rpu_seg;

			if (!bStartNewPath)
			{
				// When continuing a path, the start longitude is taken from the previous segment's
				// unwrapped end rather than the vertex, so the output never jumps by 2π at the 180
				// meridian.
				seg_start.x = lastLon;
			}

			Point2D seg_end = new Point2D()
			{
				x = seg.m_xEnd,
				y = seg.m_yEnd
			};
			double rpu_seg2 = m_rpu;
			seg_end.x = seg_end.x * rpu_seg2;
			seg_end.y = seg_end.y * rpu_seg2;

			// Find out the distance (in meters) between the vertices and the
			// azimuth from the start to the end.
			ESRI.ArcGIS.PE.PeLineType.geodetic_distance(m_a, m_eSquared, seg_start.x, seg_start.y,
				seg_end.x, seg_end.y, m_param1ptr, m_param2ptr, null, (int)m_curveType);

			// These holders are overwritten by every PE call, so the results are read straight
			// away.
			double seg_length = m_param1ptr.val; // compute the seg length
			double azimuth = m_param2ptr.val;
			
			Debug.Assert(seg_length >= 0.0);

			// Find out how many segments are needed.
			double nsegs;
			// Example: 2500 m with a 1000 m limit gives 3 pieces of 833.33 m each.
			if (seg_length > 0.0)
				nsegs = Math.Ceiling(seg_length / m_maxLength);
			else
				nsegs = 0.0;

			Point start = new Point(seg.GetDescription());
			if (bStartNewPath)
			{
				seg.QueryStart(start);
				geom.StartPath(start);
				Debug.Assert(NumberUtils.IsNaN(lastLon));
			}

			// the last point written to the output, in radians
			Point2D curpt = seg_start;

			// A zero-length closing segment still closes the path; a repeated vertex adds nothing.
			if (nsegs == 0.0)
			{
				if (bIsClosing)
				{
					geom.ClosePathWithLine();
					return curpt.x;
				}

				if (seg_start.x == seg_end.x && seg_start.y == seg_end.y)
					return curpt.x;

				// zero length but different longitudes: the segment lies on a pole
				Debug.Assert(Math.Abs(seg_start.y - seg_end.y) < 1e-10);
				Debug.Assert(Math.Abs(seg_start.y) - Math.PI < 1e-10);
				seg.QueryEnd(start);
				// Pole points about half a turn apart get an extra point at the mean longitude, so
				// the run along the pole is split in two.
				if (Math.Abs(seg_start.x - seg_end.x) > Math.PI - 2e-7)
				{
					start.SetX((seg_end.x + seg_start.x) * 0.5 / m_rpu);
					geom.LineTo(start);
					seg.QueryEnd(start);
				}
				geom.LineTo(start);
				return seg_end.x;
			}

			// There are nsegs+1 points: nsegs-1 intermediate ones, the starting
			// and ending ones. The starting point is already in the geometry.
			Point2D normpt = new Point2D();
			Point2D oldnormpt = seg_start;
			double incr = seg_length / (double)nsegs;

			for (int k = 1, nsegsi = (int)nsegs; k <= nsegsi; k++)
			{
				const int ncb_step = 1000;
				// Cancellation is checked every 1000 points, and once per segment by the caller.
				if (k % ncb_step == 0 && m_progressTracker != null && !m_progressTracker.Progress(-1, -1))
					throw new GeometryException(GeometryException.Reason.user_canceled);

				// Each point is computed from the segment start with the full distance k*incr
				// rather than from the previous point, so rounding does not build up along the
				// segment.
				double dStepInMeters = k * incr;

				ESRI.ArcGIS.PE.PeLineType.geodetic_coordinate(m_a, m_eSquared,
					seg_start.x, seg_start.y, // copied
					dStepInMeters, azimuth, // copied
					m_param1ptr, m_param2ptr, (int)m_curveType);
					
				normpt.x = m_param1ptr.val;
				normpt.y = m_param2ptr.val;

				double deltaval = normpt.x - oldnormpt.x;
				double abs_deltaval = Math.Abs(deltaval);

				// if we are at the last segment of the path, check if we
				// need to close it:
				bool isLastSeg = (k == nsegsi);

				// if the delta value is within 2e-7 to PI, the segment is passing
				// over a pole. In this case, we go up to the pole, along the pole
				// and down again on the other side:
				if (Math.Abs(abs_deltaval - Math.PI) <= 2e-7)
				{
					Point2D endpt_SP = new Point2D();
					endpt_SP.x = normpt.x + curpt.x - oldnormpt.x;
					double lat_nm2 = normpt.y + curpt.y - oldnormpt.y;
					endpt_SP.y = lat_nm2;
					Point2D endpt_SP_new = new Point2D();
					Point2D midpt = new Point2D();
					Point2D endpt_NP = new Point2D();

					endpt_NP.x = curpt.x;
					endpt_SP_new.x = endpt_SP.x;

					// The pole latitude ±π/2 takes the sign of the latitude on the far side.
					double lat_nm1 = MathUtils.CopySign(Math.PI / 2, lat_nm2);
					endpt_NP.y = lat_nm1;
					endpt_SP_new.y = lat_nm1;

					midpt.y = lat_nm1;
					double arc_len = endpt_SP_new.x + endpt_NP.x;
					midpt.x = arc_len * 0.5;
					seg.QueryCoord(dStepInMeters / seg_length, start);
					start.SetXY(
					(endpt_NP.x) / m_rpu,
					        lat_nm1 / m_rpu);
					// Up to the pole at the current longitude, along the pole through the mean
					// longitude, then down at the far longitude; the regular point is written
					// after.
					geom.LineTo(start);

					start.SetXY(
						(midpt.x) / m_rpu,
						(midpt.y) / m_rpu);
					geom.LineTo(start);

					start.SetXY(
						(endpt_SP_new.x) / m_rpu,
					        lat_nm1 / m_rpu);
					geom.LineTo(start);

					curpt = endpt_SP;
				}
				else
				{
					// A longitude jump beyond 1.1π is a wrap across the 180 meridian and is undone
					// by 2π; e.g. 3.1 then -3.1 gives -6.2, so -3.1 becomes 3.18. The margin keeps
					// jumps near π in the pole branch above.
					if (deltaval > Math.PI * 11.0 / 10.0)
						normpt.x = normpt.x - 2 * Math.PI;
					else if (deltaval < -Math.PI * 11.0 / 10.0)
						normpt.x = normpt.x + 2 * Math.PI;

					// curpt adds up the deltas and may run past ±π; this unwrapped value is
					// returned as lastLon for the next segment.
					curpt.x = normpt.x - oldnormpt.x + curpt.x; // longitude
					curpt.y = normpt.y - oldnormpt.y + curpt.y; // latitude
				}

				seg.QueryCoord(dStepInMeters / seg_length, start);
				start.SetXY(curpt.x / m_rpu, curpt.y / m_rpu);

				if (isLastSeg)
				{
					// If the last computed point is within π/1000 rad of the segment end, the
					// exact input vertex is written so geodetic rounding does not move vertices.
					if (Math.Abs(seg_end.x - curpt.x) < Math.PI / 1000.0 &&
						Math.Abs(seg_end.y - curpt.y) < Math.PI / 1000.0)
					{
						if (bIsClosing)
						{
							geom.ClosePathWithLine();
						}
						else
						{
							// Add the end point only
							seg.QueryEnd(start);
							geom.LineTo(start);

							// Continue the next segment from the exact end vertex, in radians.
							curpt = start.GetXY();
							double rpu_start2 = m_rpu;
							curpt.x = curpt.x * rpu_start2;
							curpt.y = curpt.y * rpu_start2;
						}
					}
					else
					{
						geom.LineTo(start);
						if (bIsClosing)
						{
							geom.ClosePathWithLine();
						}
					}
				}
				else
					geom.LineTo(start);

				oldnormpt = normpt;
			}

			return curpt.x;
		}
		
		// Returns the densified input geometry as a new geometry.
		Geometry _DensifyByLength(Geometry geom)
		{
			// For empty or 0D geometries, do nothing.
			if (geom.IsEmpty() || geom.GetDimension() < 1)
				return geom;

			// Check the input geometry's spatial reference. If it is not
			// geographic, we need to project it to a geographic (geodetic)
			// SR.
			Debug.Assert(m_sr.GetCoordinateSystemType() != SpatialReference.CSType.Local);

			SpatialReferenceImpl geom_sr = m_sr;
			SpatialReferenceImpl tmpgcs = m_gcs;
			// Same object means the input is already geographic and nothing is projected. The
			// transforms are built once and kept for every later geometry.
			if ((object)geom_sr != (object)tmpgcs)
			{
				if (m_projTransformPG == null)
				{
					// pg_tr here is not owned
					ProjectionTransformation pg_tr 
						= ProjectionTransformation.CreateEx(geom_sr, tmpgcs, null);
					m_projTransformPG = pg_tr;
					m_projTransformGP = pg_tr.GetInverse();
				}
			}// if (geom_sr != gcs)

			Geometry.GeometryType gt = geom.GetGeometryType();

			// Types with bit 10 set are handled as MultiPath; the rest are returned unchanged.
			if ((((int)gt >> 10) & 1) != 0)
			{
				// Loop through paths and segments. The output geometry type is the
				// same as the input one, always.

				MultiPath mpOut_geom = (MultiPath)geom;

				// return geom : Densified (Multipath) geometry
				return _DensifyMultiPath(mpOut_geom);
			}
			else
			{
				// Cannot handle points, for now
				Debug.Assert((((int)gt >> 5) & 1) != 0);
				// Nothing to do, pass the input to the output
				return geom;
			}
		}

		//Unversal version for polyline/polygon  
		Geometry _DensifyMultiPath(MultiPath geom)
		{
            OperatorProject op_project = (OperatorProject)OperatorFactoryLocal.GetInstance().GetOperator(Operator.OperatorType.Project);

			MultiPath mp_geom = geom;
			Transformation2D pan_tr = new Transformation2D();
			double dx_to_pan = 0.0;

			if (m_sr.IsPannable())
			{
				Envelope2D geom_env_2d = new Envelope2D();
				geom.QueryEnvelope(ref geom_env_2d);
				Envelope2D bsr_pannable_env_2d = m_sr._GetPannableExtent();

				// The geometry is shifted in X so its centre meets the extent centre; e.g. extent
				// [-180,180] and geometry [170,250] give dx_to_pan -210 and range [-40,40]. The
				// shift is undone at the end.
				if (!bsr_pannable_env_2d.Contains(geom_env_2d))
				{
					double bsr_shift = (bsr_pannable_env_2d.xmax + bsr_pannable_env_2d.xmin) * 0.5;
					dx_to_pan = bsr_shift - (geom_env_2d.xmax + geom_env_2d.xmin) * 0.5;
					pan_tr.SetShift(dx_to_pan, 0.0);
					// Cloned so the caller's geometry is not changed by the shift.
					mp_geom = (MultiPath)geom.Clone();
					mp_geom.ApplyTransformation(pan_tr);
					geom_env_2d.Move(dx_to_pan, 0.0);

					Envelope1D bsr_pannable_env_1d_x = new Envelope1D();
					bsr_pannable_env_2d.QueryIntervalX(ref bsr_pannable_env_1d_x);
					Envelope1D geom_env_1d_x = new Envelope1D();
					geom_env_2d.QueryIntervalX(ref geom_env_1d_x);

					if ((geom_env_1d_x.vmin >= bsr_pannable_env_1d_x.vmin)
							&& (geom_env_1d_x.vmax <= bsr_pannable_env_1d_x.vmax))
					{
						// Cut off geometry stickout from top and bottom:
						mp_geom = (MultiPath)InternalUtils.ClipGeometryFromTopAndBottom(mp_geom,
							m_sr);
					}
					else
					{
						// Fold the geometry in the shifted location into the
						// 360 degree range:
						mp_geom = (MultiPath)op_project.FoldInto360RangeGeodetic(mp_geom,
								m_sr, m_curveType);
					}
				}
			}

			if (null != m_projTransformPG)
			{
				// may be NULL, if bsr -> gcs projection is identity
				MultiPath mp_geom3 = (MultiPath)mp_geom.CreateInstance();

				// The vertex-only projection is tried first; if it returns false, the full project
				// operator is used.
				if (InternalUtils.ProjectMultiPathVertices(m_projTransformPG, mp_geom,
					mp_geom3, m_progressTracker))
				{
					mp_geom = mp_geom3;
				}
				else
				{
					mp_geom = (MultiPath)op_project.Execute(mp_geom, m_projTransformPG,
						m_progressTracker);
				}
			}

			MultiPath mp_geom2 = (MultiPath)mp_geom.CreateInstance();

			MultiPath.SegmentIterator seg_iter = mp_geom.QuerySegmentIterator();

			if (m_param1ptr == null)
			{
				// initial allocation
				m_param1ptr = new ESRI.ArcGIS.PE.PeDouble();
				m_param2ptr = new ESRI.ArcGIS.PE.PeDouble();
			}

			// ellipsoid parameters of the geographic coordinate system
            PeCoordSysValue peCoordSysVal = m_gcs.m_peCoordSysVal;
            ESRI.ArcGIS.PE.PeSpheroid gcsSpheroid = ((ESRI.ArcGIS.PE.PeGeogcs)(peCoordSysVal == null ? null : peCoordSysVal.m_peCoordSys)).getDatum().getSpheroid();
            double f = gcsSpheroid.getFlattening();
            // e² = (2 − f)f; f = 1/298.257 gives about 0.00669.
            m_eSquared = ((2.0 - f) * f);
			m_a = gcsSpheroid.getAxis();
			// Factor from GCS units to radians; coordinates are multiplied by it before the PE
			// calls and divided by it on output.
			m_rpu = m_gcs.GetUnit().GetUnitToBaseFactor();

			if (seg_iter.m_impl.NextPath())
			{
				bool bStartNewPath;
				double lastLon; // longitude to fix in FixPolylineIn180Meridian
				do // per path
				{ 
					// set the last longitude to NaN for the start point/
					// of the new path. The first segement will always start
					// a new path:
					bStartNewPath = true; // force new path
					// The first segment of every path starts a new path with NaN lastLon, which
					// _DensifySegmentImpl asserts.
					lastLon = double.NaN;

					MultiPathImpl.SegmentIteratorImpl seg_iter2 = seg_iter.m_impl;
					if (seg_iter2.HasNextSegment())
					{
						do // segments in the path
						{
							Segment seg = seg_iter2.NextSegment();
							
							if (seg.GetGeometryType() == Geometry.GeometryType.enumLine)
							{
								bool bClosingSegment = seg_iter.m_impl.
									        IsClosingSegment();

								lastLon = _DensifySegmentImpl(seg, mp_geom2,
									bStartNewPath, 
									bClosingSegment, lastLon);
								bStartNewPath = false;
								if (m_progressTracker != null && !m_progressTracker.Progress(-1, -1))
									throw new GeometryException(GeometryException.Reason.user_canceled);
								seg_iter2 = seg_iter.m_impl;
							}
							else
							{
								// what cursors can we return?
								if (GeometryException.m_assertOnException)
									Debug.Assert(false);
								// Only straight line segments can be densified; any curve aborts
								// the whole geometry.
								throw new GeometryException(GeometryException.Reason.not_implemented);
							}
						}
						while (seg_iter2.HasNextSegment());
					}
				}
				while (seg_iter.m_impl.NextPath());
			}

			// Reproject transform back only if requires, otherwise we just return
			// the input densified geometry
			if (null != m_projTransformPG)
			{
				// Projected back before panning back, since the pan was applied in the input
				// coordinate system before projecting.
				mp_geom2 = (MultiPath)op_project.Execute(mp_geom2, m_projTransformGP,
					m_progressTracker);
			}

			// Pan back: only the X axis should be panned.
			if (dx_to_pan != 0.0)
			{
				// The whole matrix is reset so only the X shift is removed.
				pan_tr.xx = 1.0;
				pan_tr.xy = 0.0;
				pan_tr.xd = -dx_to_pan;
				pan_tr.yx = 0.0;
				pan_tr.yy = 1.0;
				pan_tr.yd = 0.0;
				mp_geom2.ApplyTransformation(pan_tr);
			}

			return mp_geom2;
		}// End of _DensifyMultiPath

		public OperatorGeodeticDensifyByLengthCursor(GeometryCursor inputGeoms, double maxLength,
			SpatialReference sr, GeodeticCurve.Type curveType, 
			ProgressTracker progressTracker) {

			// Stays -1 until the first geometry is read.
			m_index = -1;
			m_inputGeoms = inputGeoms;
			m_maxLength = maxLength;
			SpatialReferenceImpl gcs = (SpatialReferenceImpl)sr.GetGCS();
			m_gcs = gcs;
			m_sr = (SpatialReferenceImpl)sr;
			m_curveType = curveType;
			m_progressTracker = progressTracker;
			SpatialReference bsr = (SpatialReference)gcs;
			// pg_tr is not owned here:
			ProjectionTransformationImpl pg_tr
				= ProjectionTransformationImpl.CreateImpl((SpatialReferenceImpl)sr,
					(SpatialReferenceImpl)bsr, null);
			pg_tr.GetInverse();
		}

		#region GeometryCursor

		public override Geometry Next()
			{
				// call input geom without posting input progress
				Geometry geom = m_inputGeoms.Next();
				if (geom != null)
				{
					// store the current geometry id
					m_index = m_inputGeoms.GetGeometryID();
					return _DensifyByLength(geom);
				}
				else
				{
					return null;
				}
			}

		public override int GetGeometryID()
		{
			return m_index;
		}
		#endregion

		protected virtual void Dispose(bool disposing)
		{
		}

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}
		
	}
}
