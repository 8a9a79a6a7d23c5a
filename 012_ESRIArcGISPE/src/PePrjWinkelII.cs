/*
 * Converts longitude/latitude to a Winkel II plane and back in closed form, rewriting coord in
 * place and returning the point count without using precomputed constants.
 */
using System; using System.Diagnostics; using System.IO;
namespace ESRI.ArcGIS.PE {
class PePrjWinkelII {
	internal static int forward (double [] sph, double [] parm, int n_in, double [,] coord, int[] iconst, double[] dconst)
	{
	double radius = sph[0];
	double central_meridian = parm[2];
	double standard_parallel = parm[3];
	double width, height, longitude, latitude;
	int i;
	int retval = 0;
	double tmp;

	for (i=0; i<n_in; i++)
	  {
		latitude = coord[i,1];
		longitude = PeMath.delta(coord[i,0]-central_meridian);
		tmp = 2.0*latitude/Math.PI;
		// tmp = 2·lat/π is clamped to [-1, 1] so the square root stays real beyond ±π/2. At lat =
		// π/2, tmp = 1 and the width reduces to radius·lon·cos(standard_parallel)/2.
		tmp = (Math.Abs(tmp)<=1.0)?tmp:((tmp>0.0)?1:-1);
		width = radius*longitude*
		  (Math.Sqrt(1.0-tmp*tmp)+Math.Cos(standard_parallel))/2.0;
		height = radius*latitude;
		coord[i,0] = width;
		coord[i,1] = height;
		retval++;
	  }
	return retval;
	}

	internal static int inverse (double [] sph, double [] parm, int n_in, double [,] coord, int[] iconst, double[] dconst)
	{
  	double radius = sph[0];
	double central_meridian = parm[2];
	double standard_parallel = parm[3];
	double longitude, latitude, input_long, input_lat, tmp;
	int i;
	int retval = 0;
		
	for (i=0; i<n_in; i++)
	  {
		input_long = coord[i,0];
		input_lat = coord[i,1];
		// Height is linear in latitude, so latitude comes straight from y/radius, and the width
		// formula is then solved for longitude by one division.
		latitude = input_lat/radius;
		tmp = 2.0*latitude/Math.PI;
		tmp = (Math.Abs(tmp)<=1.0)?tmp:((tmp>0.0)?1:-1);
		longitude = 2.0*input_long/(radius*
		  (Math.Sqrt(1.0-tmp*tmp)+Math.Cos(standard_parallel)));

		coord[i,1] = latitude;
		coord[i,0] = PeMath.delta(longitude+central_meridian);
		retval++;
	  }
	return retval;
	}

	internal static PeProjListEntry vector = new PeProjListEntry(
	  (int) (PeProjectionDefs.PE_PRJ_WINKEL_II) /* code */,
	  "ESRI" /* pe_id_authority */,
	  "10.1.0" /* pe_version */,
	  "Winkel_II" /* name */,	
	  new PeProjectionFunction (forward),
	  new PeProjectionFunction (inverse),
	  null);
	}
}
