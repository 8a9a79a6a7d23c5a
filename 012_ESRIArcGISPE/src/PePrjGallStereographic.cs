/*
 * Converts coord rows in place between longitude/latitude and x/y for the Gall stereographic
 * projection. Two constants derived only from the radius sph[0] drive both directions.
 */
using System;
namespace ESRI.ArcGIS.PE
{	
	internal class PePrjGallStereographic {
		internal static Int32 forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst) {
			PeConstants cons = null;
			_ = sph[0];
			double lon0 = parm[2];
			if(dconst == null) {
				cons = constants(sph, parm);
				if(cons == null)
					return (0);
				dconst=cons.getDvals();
				iconst=cons.getIvals();
			}
			double lon, lat, x, y;
			double a0 = dconst[0];
			double a1 = dconst[1];
			int i;
			int nn = 0;
			for(i=0; i < n_in; i++) {
				lat=coord[i,1];
				lon=PeMath.delta(coord[i,0]-lon0);
				x = a0*lon;
				// With a = 1, a0 ≈ 0.7071 and a1 ≈ 1.7071. Latitude 90° gives tan(45°) = 1, so y =
				// a1 at the top edge.
				y = a1*Math.Tan(lat*0.5);
				coord[i,0]=x;
				coord[i,1]=y;
				nn++;
			}
			return(nn);
		}

		internal static Int32 inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst) {
			PeConstants cons = null;
			_ = sph[0];
			double lon0 = parm[2];
			if(dconst == null) {
				cons = constants(sph, parm);
				if(cons == null)
					return (0);
				dconst = cons.getDvals();
				iconst = cons.getIvals();
			}
			double lon, lat, x, y;
			double a0 = dconst[0];
			double a1 = dconst[1];
			int i;
			int nn = 0;
			for(i=0; i < n_in; i++) {
				x = coord[i,0];
				y = coord[i,1];
				// Atan2(y, a1) inverts y = a1·tan(lat/2) because a1 is positive; doubling the
				// angle gives latitude.
				lat = 2.0*Math.Atan2(y, a1);
				lon = x/a0;
				coord[i,1]=lat;
				coord[i,0]=PeMath.delta(lon+lon0);
				nn++;
			}
			return(nn);
		}

		internal static PeConstants constants(double[] sph, double[] parm) {
			PeConstants cons = new PeConstants();
			double a = sph[0];
			double cosphi1, maxu;
			int nn = 2;
			int mm = 2;
			cons.ivals=new int[nn];
			cons.dvals=new double[mm];
			cons.ivals[0]=nn;
			cons.ivals[1]=mm;

			// dvals[0] = a/sqrt(2) scales longitude, and dvals[1] = a + a/sqrt(2) scales
			// tan(lat/2).
			cosphi1 = a/Math.Sqrt(2.0);
			maxu = a + cosphi1;
			cons.dvals[0]=cosphi1;
			cons.dvals[1]=maxu;
			return(cons);
		}
		internal static PeProjListEntry vector =
			new PeProjListEntry(43016, "ESRI", "10.1.0", "Gall_Stereographic",
				new PeProjectionFunction(forward),
				new PeProjectionFunction(inverse),
				new PePCSConstFunction(constants));
	}
}
