using System;
namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// EGM96 geoid height method: reads the grid either from supplied constants or from a dataset
	/// file under the vertical data home.
	/// </summary>
	class PeVtmEGM96
	{
		static internal PeVTMethListEntry	vector = new PeVTMethListEntry(
		129661,
		"ESRI",
		"10.1.0",
		"EGM96",
		new PeVTMethodFunction(forward),
		new PeVTMethodFunction(inverse),
		new PeVTConstFunction(constants),
		new PeVTDefaultsFunction(defaults)
		); 

		/// <summary>
		/// Returns how many points were shifted; 0 covers a header that failed to load, a file that
		/// would not open and points outside the grid alike.
		/// </summary>
		static int transform(
		double[] sph,			/* roundoff array */
		double unit_factor,	/* linear unit conversion factor */
		double longitude,
		double axis1_direction,
		double axis2_direction,
		double[] parm,
		String dataset_name,/* used when the constants are not supplied */
		int[] iconst,		/* integer constants */
		float[] fconst,		/* float constants */
		double[] dconst,	/* double constants */
		int transform_direction,
		int interp,
		int n,
		double[,] coord,		/* coordinates */
		double[] h			/* heights */
		)
		{
			int rc = 0;
			PeVtmHdr hdr = new PeVtmHdr();

			// All three constant arrays must be present to use them; if any one is null the
			// dataset file is read instead.
			if (iconst != null && fconst != null && dconst != null)
			{
				if (hdr.from_data(iconst, fconst, dconst) == 0)
				{
					rc = PeVtm.std_transform(hdr, interp, unit_factor, longitude, axis1_direction, axis2_direction, transform_direction, n, coord, h);
				}
			}
			else
			{
				if (PeVtmEGM96Hdr.file_open(hdr, dataset_name) == 0)
				{
					if (PeVtmEGM96Hdr.from_file(hdr, PeVtm.PE_VTM_FILE_HDR_LEN) == 0)
					{
						rc = PeVtm.std_transform(hdr, interp, unit_factor, longitude, axis1_direction, axis2_direction, transform_direction, n, coord, h);
					}
					// The file is closed whether or not its header was read.
					hdr.close();
				}
			}

			return rc;
		}
		/* external table based forward function interpolates geoid heights - PeVTMethodFunction type */
		internal static int forward(
		double[] sph,			/* roundoff array */
		double unit_factor,	/* linear unit conversion factor */
		double longitude,
		double axis1_direction,
		double axis2_direction,
		double[] parm,
		String dataset_name,/* used when the constants are not supplied */
		int[] iconst,		/* integer constants */
		float[] fconst,		/* float constants */
		double[] dconst,	/* double constants */
		int n,
		double[,] coord,		/* coordinates */
		double[] h			/* heights */
		)
		{
			// Forward and inverse differ only in direction 0 and 1; both always use natural-spline
			// interpolation.
			return transform(sph, unit_factor, longitude, axis1_direction, axis2_direction, parm, dataset_name, iconst, fconst, dconst, 0, PeVtm.PE_VTM_INTERP_NAT_SPLINE, n, coord, h);
		}
		/* external table based inverse function interpolates geoid heights - PeVTMethodFunction type */
		internal static int inverse(
		double[] sph,			/* roundoff array */
		double unit_factor,	/* linear unit conversion factor */
		double longitude,
		double axis1_direction,
		double axis2_direction,
		double[] parm,
		String dataset_name,/* used when the constants are not supplied */
		int[] iconst,		/* integer constants */
		float[] fconst,		/* float constants */
		double[] dconst,	/* double constants */
		int n,
		double[,] coord,		/* coordinates */
		double[] h			/* heights */
		)
		{
			return transform(sph, unit_factor, longitude, axis1_direction, axis2_direction, parm, dataset_name, iconst, fconst, dconst, 1, PeVtm.PE_VTM_INTERP_NAT_SPLINE, n, coord, h);
		}
		/* external table based constants function - PeVTConstFunction type */
		internal static PeConstants constants(
		String dataset_name/* name of vertical shift data set */
		)
		{
			// Gives back null when the dataset can't be opened or its header can't be read.
			PeConstants pc = null;
			PeVtmHdr hdr = new PeVtmHdr();

			if (hdr != null)
			{
				if (PeVtmEGM96Hdr.file_open(hdr, dataset_name) == 0)
				{
					if (PeVtmEGM96Hdr.from_file(hdr, PeVtm.PE_VTM_FILE_HDR_LEN) == 0)
					{
						pc = hdr.std_load_constants();
					}
					hdr.close();
				}
			}
			return pc;
		}
		/* external table based defaults function - PeVTDefaultsFunction type */
		static internal int defaults(PeParameter[] parms)
		{
			// Only parameter slot 15 is set; it returns 1 for the single default it filled.
			parms[15] = PeParmList.getParameter(100047);
			return 1;
		}
	}
}
