/*
 * Working state for area clipping: CLIPINFO bundles flag bytes, intersection points, two feature
 * specs and a callback target; OVDATA holds a point buffer with counters.
 */
using System;

namespace SolriRo.areaclip
{
	internal class CLIPINFO
	{
		public byte[] flagbase;
		public INTERSECTPOINT[] ipbase;
		public int iintersect_point;
		public SE_FEATURESPEC pf;
		public SE_FEATURESPEC sf;
		public FeatureCallback userfunk;
		public SgShapeRecord userfeat;
		public Object argument;
		public CLIPINFO()
		{
			pf = new SE_FEATURESPEC();
			sf = new SE_FEATURESPEC();
		}
	};

	internal class OVDATA
	{
		public SgIntPoint[] pbase;
		public int arraysize, count, pieces, common, remainder, error;
	};
}
