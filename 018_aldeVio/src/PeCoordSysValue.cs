/*
 * Wraps a projection-engine coordinate system and lazily derives, then caches, values that depend
 * on it: unit factors, geographic and projected horizons, pole positions, the XY domain, the prime
 * meridian, current and old well-known IDs, and pannability. Most getters read their cache under
 * m_criSec and, while it still holds its sentinel, compute the value outside the lock and store it
 * under the lock, so two threads may compute the same value but writes stay serialized. Type code
 * 1 is handled as a geographic system and 2 as a projected one. Horizons and poles build on
 * GetOneDegreeGCSUnit and GetPCSInfo, and Dispose deletes the wrapped coordinate system, so the
 * instance owns the object passed to its constructor.
 */
using ESRI.ArcGIS.PE;
using System;

namespace aldeVio
{
	internal class PeCoordSysValue : IDisposable
	{
		/// <summary>
		/// Lock object for every cached field below; GetPrimeMeridian and IsPannable do their whole
		/// computation while holding it.
		/// </summary>
		private object m_criSec;
		private Geometry m_pcsHorizon;
		private Geometry m_gcsHorizon;
		private Point2D m_northPole;
		private Point2D m_southPole;
		private Envelope2D m_domain;
		private double m_primeMeridian;
		private int m_hashCode;
		private int m_wkid;
		private int m_old_wkid;
		private bool m_GCSHorisonIsInclusive = false;
		/// <summary>
		/// Zero means not yet computed for this and the other two unit caches, so a computed zero
		/// would be recomputed on each call.
		/// </summary>
		private double m_oneMeterPCS = 0.0;
		private double m_oneDegreeGCS = 0.0;
		private bool m_polesUpdated = false;
		private double m_oneMillimeter = 0.0;
		private PePCSInfo m_pPCSInfo = null;
		/// <summary>
		/// Tri-state cache: -1 unknown, 0 not pannable, 1 pannable.
		/// </summary>
		private int m_isPannable = -1;
		public ESRI.ArcGIS.PE.PeCoordsys m_peCoordSys = null;

		public PeCoordSysValue (ESRI.ArcGIS.PE.PeCoordsys cs)
		{
			this.m_domain.xmin = (this.m_domain.ymin = double.NaN);
			this.m_domain.xmax = (this.m_domain.ymax = 0.0);
			this.m_peCoordSys = cs;
			int code = cs.getCode();
			string wkt = InternalUtils.GetWKT (cs);
			// The hash comes from the WKT text, so two instances built from coordinate systems
			// with identical WKT return the same GetHashCode.
			this.m_hashCode = wkt.GetHashCode ();
			// NaN marks a pole the projection does not have; GetPole overwrites only the poles
			// that PCS info reports as present.
			this.m_northPole.x = (this.m_northPole.y = (this.m_southPole.x = (this.m_southPole.y = double.NaN)));
			this.m_primeMeridian = double.NaN;
			// A positive code from the coordinate system wins; otherwise the factory is asked, and
			// any negative result is clamped to 0 so GetLatestID never returns a negative ID.
			if (code > 0) {
				this.m_wkid = code;
			} else {
				this.m_wkid = ESRI.ArcGIS.PE.PeFactory.getCode (cs);
			}
			if (this.m_wkid < 0) {
				this.m_wkid = 0;
			}
			// Any negative value makes GetOldID compute and cache the old ID on first use.
			this.m_old_wkid = -1973;
			this.m_criSec = new object ();
		}

		public double GetOneMeterPCSUnit ()
		{
			double oneMeter;
			using (new ScopedAutoLock (this.m_criSec)) {
				oneMeter = this.m_oneMeterPCS;
			}
			if (oneMeter == 0.0) {
				int type = this.m_peCoordSys.getType ();
				// Only projected systems have a linear unit; for others 0 is returned and nothing
				// is cached, so the check repeats on every call.
				if ((type & 2) == 0) {
					return 0.0;
				}
				double unitFactor = ((PeProjcs)this.m_peCoordSys).getUnit ().getUnitFactor ();
				// The unit factor is meters per unit, so its reciprocal is units per meter, e.g.
				// feet with factor 0.3048 give about 3.2808.
				oneMeter = 1.0 / unitFactor;
				using (new ScopedAutoLock (this.m_criSec)) {
					this.m_oneMeterPCS = oneMeter;
				}
			}
			return oneMeter;
		}

		public double GetOneDegreeGCSUnit ()
		{
			double oneDegree;
			using (new ScopedAutoLock (this.m_criSec)) {
				oneDegree = this.m_oneDegreeGCS;
			}
			if (oneDegree == 0.0) {
				int type = this.m_peCoordSys.getType ();
				System.Diagnostics.Debug.Assert ((type & 3) != 0);
				double unitFactor = ((type != 1) ? ((PeProjcs)this.m_peCoordSys).getGeogcs () : ((PeGeogcs)this.m_peCoordSys)).getUnit ().getUnitFactor ();
				// The angular unit factor is radians per unit: degrees (π/180) give exactly 1,
				// radians (factor 1) give π/180 ≈ 0.01745, and grads (π/200) give 200/180 ≈ 1.111.
				oneDegree = 3.1415926535897931 / (unitFactor * 180.0);
				// Snaps results within 1e-10 of 1 to exactly 1 so degree-based systems get an
				// exact factor despite rounding in π/180.
				if (System.Math.Abs (oneDegree - 1.0) < 9.9999999999999995E-11) {
					oneDegree = 1.0;
				}
				using (new ScopedAutoLock (this.m_criSec)) {
					this.m_oneDegreeGCS = oneDegree;
				}
			}
			return oneDegree;
		}

		public double GetUnitsPerMillimiter ()
		{
			double oneMillimeter;
			using (new ScopedAutoLock (this.m_criSec)) {
				oneMillimeter = this.m_oneMillimeter;
			}
			if (oneMillimeter == 0.0) {
				int type = this.m_peCoordSys.getType ();
				System.Diagnostics.Debug.Assert ((type & 3) != 0);
				if (type == 2) {
					// Projected case: 0.001 meters divided by meters per unit, e.g. 0.001 for a
					// meter-based system.
					oneMillimeter = 0.001 / ((PeProjcs)this.m_peCoordSys).getUnit ().getUnitFactor ();
				} else {
					PeGeogcs geogcs = (PeGeogcs)this.m_peCoordSys;
					double unitFactor = geogcs.getUnit ().getUnitFactor ();
					double unitsPerRadian = 1.0 / unitFactor;
					PeSpheroid spheroid = geogcs.getDatum ().getSpheroid ();
					spheroid.getFlattening ();
					double flattening = spheroid.getFlattening ();
					double axis = spheroid.getAxis ();
					Point2D point2D = default(Point2D);
					PeDouble lon = new PeDouble ();
					PeDouble lat = new PeDouble ();
					// Geographic case: walks a geodesic of length 0.001, in the spheroid's axis
					// units, from latitude and longitude 0 at azimuth π/2, with the squared
					// eccentricity passed as f(2 − f); the resulting offset, converted from
					// radians to the system's angular unit, has its length taken as units per
					// millimeter.
					PeLineType.geodesic_coordinate (axis, (2.0 - flattening) * flattening, 0.0, 0.0, 0.001, 1.5707963267948966, lon, lat);
					double x = lon.val * unitsPerRadian;
					double y = lat.val * unitsPerRadian;
					point2D.x = x;
					point2D.y = y;
					oneMillimeter = point2D.Length ();
				}
				System.Diagnostics.Debug.Assert (oneMillimeter != 0.0);
				using (new ScopedAutoLock (this.m_criSec)) {
					this.m_oneMillimeter = oneMillimeter;
				}
			}
			return oneMillimeter;
		}

		public Geometry GetGCSHorizon ()
		{
			Geometry gcsHorizon;
			using (new ScopedAutoLock (this.m_criSec)) {
				gcsHorizon = this.m_gcsHorizon;
			}
			if (gcsHorizon != null) {
				return gcsHorizon;
			}
			// Only projected systems have a geographic horizon; null results are not cached, so
			// non-projected systems repeat this check on every call.
			if (this.m_peCoordSys.getType () != 2) {
				return null;
			}
			PeProjcs peProjcs = (PeProjcs)this.m_peCoordSys;
			PeGeogcs geogcs = peProjcs.getGeogcs ();
			PeHorizon[] horizons = peProjcs.horizonGcsGenerate ();
			if (horizons == null) {
				return null;
			}
			int nump = horizons [0].getNump ();
			int kind = horizons [0].getKind ();
			bool inclusive = horizons [0].getInclusive () > 0;
			double oneDegreeGCSUnit = this.GetOneDegreeGCSUnit ();
			double degrees90 = oneDegreeGCSUnit * 90.0;
			this.GetOneDegreeGCSUnit ();
			double degrees180 = oneDegreeGCSUnit * 180.0;
			double degrees360 = oneDegreeGCSUnit * 360.0;
			double degrees370 = oneDegreeGCSUnit * 370.0;
			// For degrees this base is 180·2e-7/π ≈ 1.146e-5, and the kind-0 branch scales it by a
			// further 1e-7 to about 1.146e-12 degrees.
			double poleToleranceBase = degrees180 * 2E-07 / System.Math.PI;
			Geometry geometry;
			// Kind 0 is a rectangular horizon given by two corner points, turned into an Envelope.
			if (kind == 0) {
				System.Diagnostics.Debug.Assert (nump == 1);
				System.Diagnostics.Debug.Assert (inclusive);
				PeHorizon peHorizon = horizons [0];
				PeCoordinateArray peCoordinateArray = new PeCoordinateArray (peHorizon.getCoord (), peHorizon.getSize ());
				Envelope2D extent = default(Envelope2D);
				extent.SetFromPoints (peCoordinateArray.m_coords, 2);
				double poleTolerance = poleToleranceBase * 1E-07;
				// Snaps an extent edge that lies within tolerance of a pole to exactly ±90 degrees
				// in the system's unit.
				if (System.Math.Abs (extent.ymax - degrees90) < poleTolerance) {
					extent.ymax = degrees90;
				}
				if (System.Math.Abs (extent.ymin + degrees90) < poleTolerance) {
					extent.ymin = -degrees90;
				}
				// An extent wider than 370 degrees is replaced in x by a wide fixed range: for
				// degrees, xmin is -400 and xmax is -400 + 5·360 = 1400, with y left as is.
				if (extent.xmax - extent.xmin > degrees370) {
					double newXmin = oneDegreeGCSUnit * -400.0;
					double newXmax = degrees360 * 5.0 + newXmin;
					extent.SetCoords (newXmin, extent.ymin, newXmax, extent.ymax);
				}
				geometry = new Envelope (extent);
				using (new ScopedAutoLock (this.m_criSec)) {
					this.m_gcsHorizon = geometry;
					this.m_GCSHorisonIsInclusive = inclusive;
				}
			} else {
				// Kind 1 horizons are polygons; each kind-1 part contributes one ring, passed with
				// size − 1 points because the ring is added as closed.
				System.Diagnostics.Debug.Assert (kind == 1);
				OperatorUnion operatorUnion = (OperatorUnion)OperatorFactoryLocal.GetInstance ().GetOperator (Operator.OperatorType.Union);
				OperatorSimplify operatorSimplify = (OperatorSimplify)OperatorFactoryLocal.GetInstance ().GetOperator (Operator.OperatorType.Simplify);
				Polygon polygon = new Polygon ();
				bool multiOverlap = this.GetPCSInfo ().isGcsHorizonMultiOverlap ();
				SpatialReferenceImpl spatialReference = SpatialReferenceImpl.CreateImpl (geogcs, null, SpatialReferencePrecisionDescriptor.Precision.enumInteger64);
				System.Diagnostics.Debug.Assert (!inclusive || !multiOverlap);
				int i = 0;
				if (i < nump) {
					do {
						if (horizons [i].getKind () == 1) {
							int size = horizons [i].getSize ();
							PeCoordinateArray peCoordinateArray2 = new PeCoordinateArray (horizons [i].getCoord (), size);
							System.Diagnostics.Debug.Assert ((horizons [i].getInclusive () > 0) == inclusive);
							// When PCS info reports overlapping parts, each ring is unioned into
							// the result instead of appended, so the stored polygon has the
							// overlaps merged.
							if (multiOverlap) {
								Polygon part = new Polygon ();
								part.AddPath (peCoordinateArray2.m_coords, size - 1, true);
								polygon = (Polygon)operatorUnion.Execute (polygon, part, spatialReference, null);
							} else {
								polygon.AddPath (peCoordinateArray2.m_coords, size - 1, true);
							}
						}
						i++;
					} while (i < nump);
				}
				if (this.m_GCSHorisonIsInclusive) {
					OperatorFactoryLocal.GetInstance ().GetOperator (Operator.OperatorType.Intersection).AccelerateGeometry (polygon, null, GeometryAccelerationDegree.enumMedium);
				}
				using (new ScopedAutoLock (this.m_criSec)) {
					this.m_gcsHorizon = polygon;
					this.m_GCSHorisonIsInclusive = inclusive;
					geometry = polygon;
				}
			}
			// The horizon array comes from the projection engine and is deleted once its
			// coordinates have been copied into geometries.
			PeHorizon.Delete (horizons);
			return geometry;
		}

		public bool GCSHorisonIsInclusive ()
		{
			// Called for its side effect of setting the inclusive flag; for non-projected systems
			// the flag stays false.
			this.GetGCSHorizon ();
			return this.m_GCSHorisonIsInclusive;
		}

		public Geometry GetPCSHorizon ()
		{
			Geometry pcsHorizon;
			using (new ScopedAutoLock (this.m_criSec)) {
				pcsHorizon = this.m_pcsHorizon;
			}
			if (pcsHorizon != null) {
				return pcsHorizon;
			}
			if (this.m_peCoordSys.getType () != 2) {
				return null;
			}
			// Same lazy pattern as GetGCSHorizon, but in projected coordinates; null results are
			// not cached.
			PeHorizon[] horizons = ((PeProjcs)this.m_peCoordSys).horizonPcsGenerate ();
			if (horizons == null) {
				return null;
			}
			this.GetPCSInfo ();
			int kind = horizons [0].getKind ();
			int nump = horizons [0].getNump ();
			System.Diagnostics.Debug.Assert (horizons [0].getInclusive () != 0);
			Envelope2D extent = default(Envelope2D);
			bool isPolygon = false;
			if (kind == 0) {
				System.Diagnostics.Debug.Assert (nump == 1);
				PeHorizon peHorizon = horizons [0];
				PeCoordinateArray peCoordinateArray = new PeCoordinateArray (peHorizon.getCoord (), peHorizon.getSize ());
				extent.SetFromPoints (peCoordinateArray.m_coords, 2);
				using (new ScopedAutoLock (this.m_criSec)) {
					pcsHorizon = new Envelope (extent);
				}
			} else {
				int partIndex = -1;
				int i = 0;
				if (i < nump) {
					do {
						// Exactly one part is expected to be of kind 1, and only that part becomes
						// the polygon.
						if (horizons [i].getKind () == 1) {
							System.Diagnostics.Debug.Assert (partIndex == -1);
							partIndex = i;
						}
						i++;
					} while (i < nump);
				}
				System.Diagnostics.Debug.Assert (partIndex > -1);
				int size = horizons [partIndex].getSize () - 1;
				PeHorizon peHorizon = horizons [partIndex];
				PeCoordinateArray peCoordinateArray = new PeCoordinateArray (peHorizon.getCoord (), peHorizon.getSize ());
				pcsHorizon = new Polygon ();
				((MultiPath)pcsHorizon).AddPath (peCoordinateArray.m_coords, size, true);
				isPolygon = true;
			}
			if (this.GetPCSInfo ().isDensificationNeeded ()) {
				System.Diagnostics.Debug.Assert (kind != 0);
				OperatorFactoryLocal.GetInstance ();
				OperatorDensifyByLength operatorDensifyByLength = (OperatorDensifyByLength)OperatorFactoryLocal.GetInstance ().GetOperator (Operator.OperatorType.DensifyByLength);
				double oneMeterPCSUnit = this.GetOneMeterPCSUnit ();
				// Densifies so no segment exceeds 100,000 meters (100 km) expressed in the
				// projection's linear unit.
				double segmentLength = oneMeterPCSUnit * 100000.0;
				pcsHorizon = operatorDensifyByLength.Execute (pcsHorizon, segmentLength, null);
			}
			PeHorizon.Delete (horizons);
			if (isPolygon) {
				// Polygons get a medium-degree acceleration for the intersection operator before
				// being cached and shared.
				OperatorFactoryLocal.GetInstance ().GetOperator (Operator.OperatorType.Intersection).AccelerateGeometry (pcsHorizon, null, GeometryAccelerationDegree.enumMedium);
			}
			using (new ScopedAutoLock (this.m_criSec)) {
				this.m_pcsHorizon = pcsHorizon;
			}
			return pcsHorizon;
		}

		public Point2D GetPole (bool south)
		{
			Point2D point2D = default(Point2D);
			bool polesUpdated;
			using (new ScopedAutoLock (this.m_criSec)) {
				if (this.m_polesUpdated) {
					point2D = (south ? this.m_southPole : this.m_northPole);
				}
				polesUpdated = this.m_polesUpdated;
			}
			if (polesUpdated) {
				return point2D;
			}
			if (this.m_peCoordSys.getType () == 2) {
				// Projects the north pole (0, 90°) and south pole (0, -90°) with one call; the two
				// rows of the array hold the projected points afterwards.
				double degrees90 = this.GetOneDegreeGCSUnit () * 90.0;
				PeCoordinateArray peCoordinateArray = new PeCoordinateArray (2);
				peCoordinateArray.m_coords [0, 0] = 0.0;
				peCoordinateArray.m_coords [0, 1] = degrees90;
				peCoordinateArray.m_coords [1, 0] = 0.0;
				peCoordinateArray.m_coords [1, 1] = -degrees90;
				PeCSTransformations.geogToProj ((PeProjcs)this.m_peCoordSys, 2, peCoordinateArray.m_coords);
				// A zero pole location from PCS info leaves that pole NaN, which callers see as no
				// pole in this projection.
				bool hasNorthPole = this.GetPCSInfo ().getNorthPoleLocation () != 0;
				bool hasSouthPole = this.GetPCSInfo ().getSouthPoleLocation () != 0;
				using (new ScopedAutoLock (this.m_criSec)) {
					if (hasNorthPole) {
						this.m_northPole.x = peCoordinateArray.m_coords [0, 0];
						this.m_northPole.y = peCoordinateArray.m_coords [0, 1];
					}
					if (hasSouthPole) {
						this.m_southPole.x = peCoordinateArray.m_coords [1, 0];
						this.m_southPole.y = peCoordinateArray.m_coords [1, 1];
					}
					this.m_polesUpdated = true;
					point2D = (south ? this.m_southPole : this.m_northPole);
				}
			} else {
				// Non-projected systems just mark the poles as computed and return the NaN points
				// set in the constructor.
				using (new ScopedAutoLock (this.m_criSec)) {
					this.m_polesUpdated = true;
					point2D = (south ? this.m_southPole : this.m_northPole);
				}
			}
			return point2D;
		}

		public Envelope2D GetDomainXY ()
		{
			int type = this.m_peCoordSys.getType ();
			// Geographic systems get a square of ±400 degrees in their own unit, e.g. xmin −400
			// and xmax 400 for degrees; Normalize keeps min ≤ max for units with a negative sign.
			if (type == 1) {
				double degrees400 = this.GetOneDegreeGCSUnit () * 400.0;
				Envelope2D domain = new Envelope2D {
					xmin = -degrees400, 
					ymin = -degrees400, 
					xmax = degrees400, 
					ymax = degrees400
				};
				domain.Normalize ();
				return domain;
			}
			// Types other than 1 and 2 raise an internal-error GeometryException, asserting first
			// in debug builds when m_assertOnException is set.
			if (type != 2) {
				if (GeometryException.m_assertOnException) {
					System.Diagnostics.Debug.Assert (false);
				}
				throw new GeometryException (GeometryException.Reason.internal_error);
			}
			PePCSInfo pcsInfo = this.GetPCSInfo ();
			return Envelope2D.Construct (pcsInfo.getDomainMinx (), pcsInfo.getDomainMiny (), pcsInfo.getDomainMaxx (), pcsInfo.getDomainMaxy ());
		}

		public PePCSInfo GetPCSInfo ()
		{
			// Only projected systems have PCS info; callers on other types get null and must check
			// before use.
			if (this.m_peCoordSys.getType () != 2) {
				return null;
			}
			PePCSInfo pPCSInfo;
			using (new ScopedAutoLock (this.m_criSec)) {
				pPCSInfo = this.m_pPCSInfo;
			}
			if (pPCSInfo == null) {
				pPCSInfo = PePCSInfo.generate ((PeProjcs)this.m_peCoordSys, 1);
				using (new ScopedAutoLock (this.m_criSec)) {
					this.m_pPCSInfo = pPCSInfo;
				}
			}
			return pPCSInfo;
		}

		public double GetPrimeMeridian ()
		{
			double primeMeridian;
			using (new ScopedAutoLock (this.m_criSec)) {
				// NaN is the not-computed marker; the whole lookup runs under the lock, reading
				// the prime meridian longitude from the geographic system itself or from the one
				// under the projection.
				if (NumberUtils.IsNaN (this.m_primeMeridian)) {
					PeGeogcs peGeogcs;
					if (this.m_peCoordSys.getType () == 1) {
						peGeogcs = (PeGeogcs)this.m_peCoordSys;
					} else {
						peGeogcs = ((PeProjcs)this.m_peCoordSys).getGeogcs ();
					}
					this.m_primeMeridian = peGeogcs.getPrimem ().getLongitude ();
				}
				primeMeridian = this.m_primeMeridian;
			}
			return primeMeridian;
		}

		public int GetLatestID ()
		{
			// Set once in the constructor and never changed, so it is read without the lock.
			return this.m_wkid;
		}

		public int GetOldID ()
		{
			int oldWkid;
			using (new ScopedAutoLock (this.m_criSec)) {
				oldWkid = this.m_old_wkid;
			}
			if (oldWkid < 0) {
				oldWkid = 0;
				int wkid = this.m_wkid;
				// An ID of 0 has no history and yields 0; otherwise the current ID is the default
				// when no code change is found.
				if (wkid > 0) {
					oldWkid = wkid;
					PeFactoryCodechange peFactoryCodechange = new PeFactoryCodechange ();
					PeFactoryCodechange value = new PeFactoryCodechange ();
					// When queryChange returns 0, the code held by its first output object
					// replaces the default, with negatives clamped to 0.
					if (PeFactoryCodechange.queryChange (this.m_peCoordSys.getType (), this.m_wkid, peFactoryCodechange, value) == 0) {
						oldWkid = peFactoryCodechange.getCode ();
						if (oldWkid < 0) {
							oldWkid = 0;
						}
					}
				}
				// The cached value is never negative, so later calls return it without querying
				// again.
				using (new ScopedAutoLock (this.m_criSec)) {
					this.m_old_wkid = oldWkid;
				}
			}
			return oldWkid;
		}

		public override int GetHashCode ()
		{
			return this.m_hashCode;
		}

		public bool IsPannable ()
		{
			bool result;
			using (new ScopedAutoLock (this.m_criSec)) {
				int isPannable = this.m_isPannable;
				if (isPannable != -1) {
					result = (isPannable != 0);
				} else {
					// Geographic systems are always pannable; projected systems take the answer
					// from PCS info, and the result is cached as 1 or 0.
					if (this.m_peCoordSys.getType () == 1) {
						this.m_isPannable = 1;
						result = true;
					} else {
						this.m_isPannable = (this.GetPCSInfo ().isPannableRectangle () ? 1 : 0);
						result = (this.m_isPannable == 1);
					}
				}
			}
			return result;
		}

		protected virtual void Dispose (bool disposing)
		{
			// Deletes the wrapped projection-engine object, so the instance must not be used after
			// Dispose.
			if (disposing) {
				this.m_peCoordSys.Delete ();
			}
		}

		public void Dispose ()
		{
			this.Dispose (true);
			System.GC.SuppressFinalize (this);
		}
	}
}
