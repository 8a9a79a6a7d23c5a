/*
 * Plate Carrée projection. Forward takes longitude relative to parm[2], wraps it with delta and
 * multiplies both angles by the radius sph[0]. Inverse divides by the radius and adds parm[2]
 * back. For example, with radius 6378137 a latitude of 0.5 rad gives y = 3189068.5. Every point is
 * converted in place and counted.
 */
namespace ESRI.ArcGIS.PE
{
	internal class PePrjPlateCarree
	{
		static internal int forward(double[] sph,double[] parm,int n_in,double[,] coord,int[] iconst,double[] dconst)
		{
			double a = sph[0];
			double lon_0 = parm[2];
			double lat;
			double ldlam;
			double x;
			double y;
			int i;
			int nc = 0;
		
			//C    LAMBDA IS LONGITUDE, PHI IS LATITUDE

			for (i=0;i < n_in;i++)
			{
				lat=coord[i,1];
				ldlam = PeMath.delta(coord[i,0] - lon_0);
				x = ldlam*a; // x is displacement east for east rotated sphere -n
				y = lat*a;
				coord[i,0] = x;
				coord[i,1] = y;
				nc++;
			}
	        return nc;
		}

		static internal int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			double a;
			double lon_0;
			double lat,ldlam;
			double x,y;
			int i;
			int nc = 0;
			a = sph[0];
			lon_0 = parm[2];
			for (i=0;i < n_in;i++)
			{
				x = coord[i,0];
				y = coord[i,1];
				lat = y/a;
				ldlam = x/a;
				coord[i,1] = lat;
				coord[i,0] = PeMath.delta(ldlam + lon_0);
				nc++;
			}
			return nc;
		}

		/// <summary>
		/// No constants function is registered, because nothing is precomputed.
		/// </summary>
		static internal PeProjListEntry vector = new PeProjListEntry(43001,"ESRI","10.1.0",	"Plate_Carree",
			new PeProjectionFunction(forward),
			new PeProjectionFunction(inverse),
			null);
	}
}
