namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Facts about a projected coordinate system that the horizon code knows: where the poles go,
	/// the central meridian, the shape of the horizon and the projected domain.
	/// </summary>
	public class PePCSInfo
	{
		/// <summary>Where a pole lies relative to the projected area.</summary>
		public enum POLE_LOCATION { OUTSIDE_PCS = 0, EDGE_PCS = 1, INSIDE_PCS = 2 }

		/// <summary>How a pole is drawn when it lies in the projected area.</summary>
		public enum POLE_GEOMETRY { NONE = 0, POINT = 1, LINE = 2 }

		/// <summary>Mode bit for generate: also work out the projected domain from the horizon.</summary>
		public const int PE_PCSINFO_DOMAIN = 1;

		public int north_pole_location;
		public int north_pole_geometry;
		public int south_pole_location;
		public int south_pole_geometry;
		public double central_meridian;
		public bool is_entire_world;
		public bool is_horizon_convex_hull;
		public bool is_central_meridian_vertical;
		public bool is_densification_needed;
		public bool is_horizon_edge_duplicated;
		public bool is_pannable_rectangle;
		public bool is_gcs_horizon_multi_overlap;
		public bool is_pcs_line_horizon_present;

		private bool mDomainPresent;
		private double mMinx, mMiny, mMaxx, mMaxy;

		public static PePCSInfo generate(PeProjcs projcs)
		{
			return generate(projcs, PE_PCSINFO_DOMAIN);
		}

		/// <summary>
		/// Runs the projection's info routine with the parameters in radians and metres, as the
		/// horizon generators get them. Returns null for a null system or a projection without
		/// an info routine.
		/// </summary>
		public static PePCSInfo generate(PeProjcs projcs, int mode)
		{
			if (projcs == null)
				return null;
			PeProjection projection = projcs.getProjection();
			PePCSInfoFunction func = (projection != null) ? PeHorzList.getInfoFunc(projection) : null;
			if (func == null)
				return null;

			PeGeogcs geogcs = projcs.getGeogcs();
			PeSpheroid spheroid = geogcs.getDatum().getSpheroid();
			double d2r = geogcs.getUnit().getUnitFactor();
			double u2m = projcs.getUnit().getUnitFactor();
			double[] sph = new double[2];
			sph[0] = spheroid.getAxis();
			sph[1] = spheroid.getFlattening();
			sph[1] = sph[1] * (2 - sph[1]);

			PeParameter[] pm = projcs.getParameters();
			double[] pv = new double[PeDefs.PE_PARM_MAX];
			for (int i = 0; i < PeDefs.PE_PARM_MAX; i++)
				pv[i] = (pm[i] != null) ? pm[i].getValue() : 0.0;
			int[] angular = { 2, 3, 4, 6, 7, 8, 9, 10, 11, 14 };
			foreach (int i in angular)
				pv[i] *= d2r;
			pv[0] *= u2m;
			pv[1] *= u2m;
			if (pm[15] != null && pm[15].getCode() == PeParameterDefs.PE_PAR_HEIGHT)
				pv[15] *= u2m;
			if (pm[5] == null) pv[5] = 1.0;
			if (pm[4] == null) pv[4] = pv[3];

			PePCSInfo info = new PePCSInfo();
			info.is_densification_needed = true;
			func(info, projcs, sph, d2r, pv);

			if ((mode & PE_PCSINFO_DOMAIN) != 0)
				info.setDomain(projcs.horizonPcsGenerate());
			return info;
		}

		private void setDomain(PeHorizon[] horizons)
		{
			if (horizons == null || horizons.Length == 0)
				return;
			mMinx = mMiny = double.MaxValue;
			mMaxx = mMaxy = -double.MaxValue;
			for (int n = 0; n < horizons[0].nump; n++)
			{
				for (int m = 0; m < horizons[n].size; m++)
				{
					double x = horizons[n].coord[m, 0], y = horizons[n].coord[m, 1];
					if (double.IsNaN(x) || double.IsNaN(y)) continue;
					mMinx = System.Math.Min(mMinx, x); mMaxx = System.Math.Max(mMaxx, x);
					mMiny = System.Math.Min(mMiny, y); mMaxy = System.Math.Max(mMaxy, y);
				}
			}
			mDomainPresent = mMinx <= mMaxx && mMiny <= mMaxy;
		}

		public int getNorthPoleLocation() { return north_pole_location; }
		public int getNorthPoleGeometry() { return north_pole_geometry; }
		public int getSouthPoleLocation() { return south_pole_location; }
		public int getSouthPoleGeometry() { return south_pole_geometry; }
		public double getCentralMeridian() { return central_meridian; }
		public bool isEntireWorld() { return is_entire_world; }
		public bool isHorizonConvexHull() { return is_horizon_convex_hull; }
		public bool isCentralMeridianVertical() { return is_central_meridian_vertical; }
		public bool isDensificationNeeded() { return is_densification_needed; }
		public bool isHorizonEdgeDuplicated() { return is_horizon_edge_duplicated; }
		public bool isPannableRectangle() { return is_pannable_rectangle; }
		public bool isGcsHorizonMultiOverlap() { return is_gcs_horizon_multi_overlap; }
		public bool isDomainPresent() { return mDomainPresent; }
		public double getDomainMinx() { return mMinx; }
		public double getDomainMiny() { return mMiny; }
		public double getDomainMaxx() { return mMaxx; }
		public double getDomainMaxy() { return mMaxy; }
	}
}
