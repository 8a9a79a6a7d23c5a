/*
 * Connects the EGM84 vertical grid to the shared vertical-transform routine. forward and inverse
 * differ only in the direction flag they pass to one transform. That transform takes its grid
 * header either from precomputed constants or from a dataset file opened by name. constants
 * derives those precomputed values from the same file, and defaults fills in the dataset name
 * parameter.
 */
using System; using System.Diagnostics; using System.IO;
namespace ESRI.ArcGIS.PE {
internal class PeVtmEGM84
	{
	static int transform (double[] sph, double unit_factor,
		double longitude, double axis1_direction, double axis2_direction,
		double[] parm, String dataset_name, int[] iconst, float[] fconst, double[] dconst,
		int transform_direction, int interp,
		int n, double[,] coord, double[] h)
		{
		PeVtmHdr Hdr = new PeVtmHdr();
		int retval = 0;
		// Precomputed data is used only when all three arrays are present. Otherwise the dataset
		// file is opened, described with the fixed EGM84 header, used and closed.
		if ((iconst != null)&&(fconst != null)&&(dconst != null))
			{
			// A header that cannot be built, or a file that cannot be opened, leaves retval at 0,
			// which is the count the caller receives.
			if (Hdr.from_data(iconst, fconst, dconst) == 0)
				retval = PeVtm.std_transform(Hdr, interp, unit_factor, longitude, axis1_direction, axis2_direction, transform_direction, n, coord, h);
			}
		else
			{
			if (PeVtmEGM84Hdr.file_open(Hdr, dataset_name) == 0)
				{
				if (PeVtmEGM84Hdr.from_file(Hdr, 0/*VtmFileType.BIN_FILE*/) == 0)
					retval = PeVtm.std_transform(Hdr, interp, unit_factor, longitude, axis1_direction, axis2_direction, transform_direction, n, coord, h);
				Hdr.close();
				}
			}
		return retval;
		}

	internal static int forward (double [] sph, double unit_factor, 
		double longitude, double axis1_direction, double axis2_direction,
		double[] parm, String dataset_name, int[] iconst, float[] fconst, double[] dconst,
		int n, double[,] coord, double[] h)
		{
		return transform(sph, unit_factor, longitude, axis1_direction, axis2_direction, parm, dataset_name, iconst, fconst, dconst, 0/*VtmDirection.FORWARD*/, 1/*PeInterpolation.PE_BILINEAR*/, n, coord, h);
		}

	internal static int inverse (double [] sph, double unit_factor, 
		double longitude, double axis1_direction, double axis2_direction, double[] parm,
		String dataset_name, int[] iconst, float[] fconst, double[] dconst,
		int n, double[,] coord, double[] h)
		{
		return transform(sph, unit_factor, longitude, axis1_direction, axis2_direction, parm, dataset_name, iconst, fconst, dconst, 1/*VtmDirection.INVERSE*/, 1/*PeInterpolation.PE_BILINEAR*/, n, coord, h);
		}

	internal static PeConstants constants (String dataset_name)
		{
		// This stays null when the file cannot be opened or its header cannot be set up, so
		// callers get no constants in that case.
		PeConstants constants = null;
		PeVtmHdr Hdr = new PeVtmHdr();
		if (Hdr != null)
			{
			if (PeVtmEGM84Hdr.file_open(Hdr, dataset_name) == 0)
				{
				if (PeVtmEGM84Hdr.from_file(Hdr, 0/*VtmFileType.BIN_FILE*/) == 0)
					constants = Hdr.std_load_constants();
				Hdr.close();
				}
			}
		return constants;
		}

	internal static int defaults (PeParameter [] parms)
		{
		parms[(int)PeParameterDefs.PE_PAR_NAME_DATASET] = PeParmList.getParameter(100047);
		return 1;
		}

	internal static PeVTMethListEntry vector = new PeVTMethListEntry(129861, "ESRI", "10.1.0", "EGM84" /* name */,
		    new PeVTMethodFunction(forward), new PeVTMethodFunction(inverse),
		    new PeVTConstFunction(constants), new PeVTDefaultsFunction(defaults));
	}
}
