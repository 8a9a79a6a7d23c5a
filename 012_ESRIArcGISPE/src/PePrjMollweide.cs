/*
 * Converts point arrays between geographic coordinates in radians and Mollweide plane coordinates
 * on a sphere of radius sph[0], in place, with parm[2] as the longitude origin. constants derives
 * two scale factors from the radius. forward and inverse read those scales from dconst, or compute
 * them through constants when dconst is null. forward finds each auxiliary angle by handing fun to
 * PeMath.zeroin. vector ties the three routines into one projection entry.
 */
namespace ESRI.ArcGIS.PE
{
    using System;

    internal class PePrjMollweide
    {
        internal static int forward(/*[in]*/double[] sph,
                                  /*[in]*/double[] parm,
                                  /*[in]*/int n_in,
                                  /*[in,out]*/double[,] coord,
                                  /*[out]*/int[] iconst,
                                  /*[out]*/double[] dconst)
        {
            PeConstants consts = null;
            double lon0, theta, delta_lon, x, y;
            double[] sin_theta = new double[1];
            double a = sph[0];
            lon0 = parm[2];

            if (dconst == null)
            {
                consts = constants(sph, parm);
                if (consts == null)
                    return 0;

                // These arrays exist only inside this call, so a caller passing null gets the
                // constants recomputed on every call.
                dconst = consts.getDvals();
                iconst = consts.getIvals();	
            }

            {
                double x_scale, y_scale;

                //first get constants
                x_scale = dconst[0];
                y_scale = dconst[1];

                //next calculate coordinates
                int i; int k = 0;
                for (i = 0; i < n_in; i++)
                {
                    theta = coord[i, 1]; // Get lattitude
                    // PeMath.delta brings the longitude offset back into range before it scales x.
                    delta_lon = PeMath.delta(coord[i, 0] - lon0);  //get longitude

                    // The target is pi*sin|lat|, and fun is solved for theta with 2*theta +
                    // sin(2*theta) equal to it. The absolute value keeps the target in [0, pi],
                    // and the next line restores the sign of the latitude.
                    sin_theta[0] = Math.PI * System.Math.Sin(PeMacros.PE_ABS(theta));
                    theta = PeMath.zeroin(sin_theta, new PeMathFunc(fun));
                    theta = PeMacros.PE_SGN(theta, coord[i, 1]);

                    // With a = 1, a point on the equator at offset pi/2 gets theta 0, so x =
                    // 0.90032 * pi/2 = 1.41421 and y = 0.
                    x = y_scale * System.Math.Cos(theta) * delta_lon;
                    y = x_scale * System.Math.Sin(theta);
                    coord[i, 0] = x;
                    coord[i, 1] = y;
                    // k counts every point the loop processes, so the count returned equals n_in.
                    k++;
                }
                return k;
            }
        }
        internal static int inverse(/*[in]*/ double[] sph,
                                 /*[in]*/ double[] parm,
                                 /*[in]*/ int n_in,
                                 /*[in,out]*/ double[,] coord,
                                 /*[out]*/ int[] iconst,
                                 /*[out]*/ double[] dconst)
        {
            PeConstants consts = null;
            double a = sph[0];
            double lon0, lon;
            double lat, theta, x, y;

            lon0 = parm[2];

            if (dconst == null)
            {
                consts = constants(sph, parm);
                if (consts == null)
                    return 0;

                dconst = consts.getDvals();
                iconst = consts.getIvals();
            }
            {
                double x_scale;
                double x1, y1;       
                //get constants
                x_scale = dconst[0];

                //calculate coordinates
                int i; int k = 0;
                for (i = 0; i < n_in; i++)
                {
                    x = coord[i, 0];
                    y = coord[i, 1];
                    x1 = y / x_scale; // y / x_scale

                    // This clamps rounding overshoot into [-1, 1] so Asin cannot return NaN; the
                    // same clamp is applied again before the latitude.
                    x1 = PeMacros.PE_ABS(x1) <= 1 ? x1 : (x1 > 0 ? 1 : -1);
                    theta = Math.Asin(x1);
                    // This reverses the forward equation. For example, y = x_scale gives theta =
                    // pi/2, then y1 = (pi + 0)/pi = 1, so lat = pi/2.
                    x1 = 2 * theta;

                    y1 = (x1 + Math.Sin(x1)) / Math.PI;
                    y1 = PeMacros.PE_ABS(y1) <= 1 ? y1 : (y1 > 0 ? 1 : -1);
                    lat = Math.Asin(y1);

                    // At the poles cos(theta) is zero, so the longitude formula would divide by
                    // zero. The point takes the origin longitude instead.
                    if (PeMacros.PE_EQ(PeMacros.PE_ABS(theta), Math.PI / 2)) //at poles
                        lon = lon0;
                    else
                    {
                        lon = Math.PI / 2 * x / (x_scale * Math.Cos(theta));
                        lon = PeMath.delta((lon) + lon0);
                    }

                    coord[i, 1] = lat;
                    coord[i, 0] = lon;
                    k++;
                }
                return k;
            }
        }
        internal static PeConstants constants(double[] sph, double[] parm)
        {
            PeConstants consts = new PeConstants();
            double a = sph[0];
            double x_scale;
            double y_scale;
            int ncs = 2, ndbl = 2;

            consts.ivals = new int[ncs];
            consts.dvals = new double[ndbl];

            consts.ivals[0] = ncs;
            consts.ivals[1] = ndbl;

            // For a = 1, x_scale = 1.41421 and y_scale = 2*sqrt2/pi = 0.90032. dvals[0] scales the
            // y output and dvals[1] scales the x output.
            x_scale = a * System.Math.Sqrt(2.0);
            y_scale = a * System.Math.Sqrt(2) / (Math.PI / 2.0);

            consts.dvals[0] = x_scale;
            consts.dvals[1] = y_scale;
            return consts;
        }
        internal static PeProjListEntry vector =
          new PeProjListEntry(43009, "ESRI",
                  "10.1.0", "Mollweide", forward, inverse, constants);
        /// <summary>
        /// This returns zero where 2x + sin(2x) equals args[0]. The left side increases across [0,
        /// pi/2], so each target in [0, pi] has one root there.
        /// </summary>
        internal static double fun(/*[in]*/double x,
              /*[in]*/double[] args)
        {
            return (2 * x + Math.Sin(2 * x) - args[0]);
        }
    }
}
