/*
 * Projects coord rows in place with a table-driven Robinson variant read through
 * PePrjRobinson.interpolate. forward looks up a length factor and a y factor for |lat|. inverse
 * bisects on the y factor to find latitude, then divides x by the length factor. Only sph[0] and
 * parm[2] are read, and no constants function is registered.
 */
using System;

namespace ESRI.ArcGIS.PE
{
	internal class PePrjRobinsonARCINFO {
		private const double PI36 = (Math.PI / 36.0);
		internal static Int32 forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst) {	
			double a, lon0, lon, lat;
			// PI36 is 5° in radians, so the nodes run from -5° to 90°. The -5° row mirrors the +5°
			// row in both value tables, which gives the interpolation a symmetric neighbour at the
			// equator.
			double[] xlr = {-1.0*PI36, 0.0*PI36, 1.0*PI36, 2.0 *PI36, 3.0 * PI36,4.0 *PI36,
				5.0*PI36,6.0*PI36, 7.0*PI36,8.0 *PI36, 9.0 * PI36,10.0 *PI36,
				11.0*PI36,12.0*PI36, 13.0*PI36,14.0 *PI36, 15.0 * PI36,16.0 *PI36,
				17.0*PI36,18.0*PI36};
			double[] yr = {.9844, .9858, .9844, .9813, .9759, .9682,
				.9591, .9463, .9293, .9085, .8835, .8556,
				.8231, .7872, .7489, .7084, .6636, .6125,
				.5641, .5246};
			double[] dfu = {-.0620, .0000, .0620, .1240, .1860, .2480,
				.3100, .3720, .4340, .4958, .5571, .6176,
				.6769, .7346, .7903, .8435, .8936, .9394,
				.9761, 1.0000};
			int n = 20;
			int i;
			int nn = 0;
			double delta,fu,yv,yx;

			a = sph[0];
			lon0 = parm[2];
			delta = a * Math.PI / 2.0;

			for (i = 0; i < n_in; i++) {
				lat = coord[i, 1];
				lon = PeMath.delta(coord[i, 0]-lon0);
				yv = PeMacros.PE_ABS(lat);
				// At lat = 90° the tables give 0.5246 and 1.0, so x = 0.5246·a·lon and y = a·pi/2.
				yx = a * lon  * PePrjRobinson.interpolate(xlr, yr, n, yv);
				fu = delta * PePrjRobinson.interpolate(xlr, dfu, n, yv);
				fu = lat < 0 ? -fu : fu;
				coord[i, 0] = yx;
				coord[i, 1] = fu;
				nn++;
			}
			return(nn);
		}

		internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst) {
			double	a, lon0, lon, lat,yx,fu,phix,yv,tempval,d,c,b;
			double[] xlr = {-1.0*PI36, 0.0*PI36, 1.0*PI36, 2.0 *PI36, 3.0 * PI36,4.0 *PI36,
				5.0*PI36,6.0*PI36, 7.0*PI36,8.0 *PI36, 9.0 * PI36,10.0 *PI36,
				11.0*PI36,12.0*PI36, 13.0*PI36,14.0 *PI36, 15.0 * PI36,16.0 *PI36,
				17.0*PI36,18.0*PI36};

			double[] yr ={.9844, .9858, .9844, .9813, .9759, .9682,
				.9591, .9463, .9293, .9085, .8835, .8556,
				.8231, .7872, .7489, .7084, .6636, .6125,
				.5641, .5246};
			double[] dfu ={-.0620, .0000, .0620, .1240, .1860, .2480,
				.3100, .3720, .4340, .4958, .5571, .6176,
				.6769, .7346, .7903, .8435, .8936, .9394,
				.9761, 1.0000};
			int n = 20;
			int i;
			int nn = 0;

			a = sph[0];
			lon0 = parm[2];
			phix = a * Math.PI / 2;

			for(i = 0; i < n_in; i++) {
				fu = coord[i, 1];
				yx = coord[i, 0];
				yv = PeMacros.PE_ABS(fu) / phix;
				c = 0.0;
				d = Math.PI / 2.0;
				// Bisection on [0, pi/2] works because dfu rises steadily from 0 to 1. The loop
				// stops when the difference, or c against d, compares equal under PE_EQ.
				while (true) {
					lat = (c + d) / 2.0;
					tempval = PePrjRobinson.interpolate(xlr, dfu, n, lat) - yv;
					if (PeMacros.PE_EQ(tempval, 0.0)  || PeMacros.PE_EQ(c, d))
						break;
					if (tempval < 0)
						c = lat;
					else
						d = lat;
				}
				b = fu >= 0 ? lat : -lat;
				lon = yx / (a * PePrjRobinson.interpolate(xlr, yr, n, lat));
				// With a zero central meridian, a longitude past pi by under 1e-15 is snapped to
				// exactly ±pi.
				if(lon0 == 0.0 && PeMacros.PE_ABS(lon) > Math.PI) {
					lon = PeMacros.PE_ABS(lon) - Math.PI < 1e-15 ? PeMacros.PE_SGN(Math.PI, lon) : lon;
				}
				coord[i, 1] = b;
				coord[i, 0] = PeMath.delta(lon+lon0);
				nn++;
			}
			return(nn);
		}
		internal static PeProjListEntry vector =
			new PeProjListEntry(43057, "ESRI", "10.1.0", "Robinson_ARC_INFO",
				new PeProjectionFunction(forward),
				new PeProjectionFunction(inverse), null);
	}
}
