using System;

namespace ESRI.ArcGIS.PE
{
    class PePrjVanderGrintenI
    {
#region PeProjectionInfo

        internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
        {
            double R = sph[0];
            double lon0 = parm[2];
            double x, y, lat, del_lon, s, z, g, mm, pp, qq, n1_, xx, yy, x1;
            int n_out = 0;
            for (int ii = 0; ii < n_in; ii++)
            {
                lat = coord[ii, 1];
                del_lon = PeMath.delta(coord[ii, 0] - lon0);
 
                // On the equator the general formulas are skipped and x is the arc length
                // R*del_lon; for example, del_lon = pi/2 gives x = pi*R/2.
                if (PeMacros.PE_EQ(lat, 0.0))
                {
                   // Handle special case for equator
                   x = R*del_lon;
                   y = 0.0;
                }
                else if (PeMacros.PE_EQ(del_lon, 0.0) || PeMacros.PE_EQ(PeMacros.PE_ABS(lat), Math.PI/2.0))
                {
                   // Handle special case on y axis or poles
                   z = PeMacros.PE_ABS(lat/(Math.PI/2.0));
                   // Clamping stops rounding past |lat| = pi/2 from making Asin return NaN; at a
                   // pole g = pi/2, so y = pi*R*tan(pi/4) = pi*R.
                   z = (z>1.0)?1.0:z;
                   g = Math.Asin(z);
                   x = 0.0;
                   y = Math.PI*R*Math.Tan(g/2.0);
                   y = lat<0.0?-y:y;
                }
                else
                {
                // This branch excludes del_lon = 0, so the division is defined; for del_lon =
                // pi/2, mm becomes |2 - 0.5|/2 = 0.75.
                mm = Math.PI/del_lon;

                mm = PeMacros.PE_ABS(mm - 1.0/mm)/2.0;

                z = PeMacros.PE_ABS(lat/(Math.PI/2.0));
                z = (z>1.0)?1.0:z;
                g = Math.Asin(z);

                s = Math.Sin(g);
                n1_ = Math.Cos(g);
                pp = n1_/(s+n1_-1);
                qq = pp*(2.0/s-1);
                xx = mm*mm+pp;
                yy = pp-qq*qq;

                x1 = (mm*yy + Math.Sqrt(mm*mm*yy*yy - (pp*pp-qq*qq)*(mm*mm+qq*qq)))/(mm*mm+qq*qq);
 
                x = Math.PI*R*x1;
                // The formulas work with magnitudes, so the signs of x and y are restored from
                // del_lon and lat.
                x = del_lon<0.0?-x:x;
                y = Math.PI*R*(qq*xx-mm*Math.Sqrt((mm*mm+1.0)*(mm*mm+qq*qq)-xx*xx))/(mm*mm+qq*qq);
                y = lat<0.0?-y:y;
                }

                coord[ii, 1] = y;
                coord[ii, 0] = x;

                n_out++;
            }

            return n_out;
        }

        internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
        {
            double R = sph[0];
            double lon0 = parm[2];
            double x, y, lat, lon, xn, yn, xx, yy, cc, bb, pp, qq, qq2, dd, tt, tt2;
            int n_out = 0;
            double sr = Math.PI*R;

            for (int ii = 0; ii < n_in; ii++)
            {
                x = coord[ii, 0];
                y = coord[ii, 1];

                // Normalising by pi*R matches the forward scale, where a pole maps to |yn| = 1.
                xn = x/sr;
                yn = y/sr;

                xx = xn*xn;
                yy = yn*yn;
                cc = -PeMacros.PE_ABS(yn)*(1+xx+yy);
                bb = cc-2*yy+xx;
                dd = -2*cc+1+2*yy+(xx+yy)*(xx+yy);
                // pp and qq are the coefficients of the cubic in latitude; it is built from |yn|,
                // so the sign is taken from y afterwards.
                pp = (yy/dd)+((bb/dd)*(2.0*(bb/dd)*(bb/dd)-9.0*(cc/dd)))/27.0;
                qq = (cc-((bb*bb)/(3.0*dd)))/dd;
 
                qq2 = PeMacros.PE_ABS(qq)/3.0;
                tt2 = 2*Math.Sqrt(qq2);
                // A zero tt2 would make the division below fail, so latitude falls back to 0.
                if (PeMacros.PE_EQ(tt2, 0.0))
                {
                   lat = 0.0;
                }
                else
                {
                   tt = ((3.0*pp)/(qq*tt2));
                   // Clamping keeps the Acos argument inside [-1, 1] despite rounding.
                   tt = (tt>1.0)?1.0:(tt<-1.0)?-1.0:tt;
                   tt = Math.Acos(tt)/3.0;
                   lat = Math.PI*(-tt2*Math.Cos( tt + Math.PI/3.0) - (bb/(3.0*dd)));
                   lat = y<0.0?-lat:lat;
                }

                // xn = 0 is the central meridian, so longitude is 0 there and the division by xn
                // is avoided.
                lon = PeMacros.PE_EQ(xn, 0.0)?0.0:Math.PI/2.0*(xx + yy - 1.0 +Math.Sqrt(1.0+2.0*(xx-yy)+(xx+yy)*(xx+yy)))/xn;
 
                coord[ii, 1] = lat;
                coord[ii, 0] = PeMath.delta(lon + lon0);

                n_out++;                
            }

            return n_out;
        }
#endregion

        /// <summary>
        /// Pairs forward and inverse as delegates under code 43029 and this projection name, with
        /// null as the last argument.
        /// </summary>
        internal static PeProjListEntry vector = new PeProjListEntry(
            43029,
            "ESRI", "10.1.0",

            "Van_der_Grinten_I",
            new PeProjectionFunction(forward),
            new PeProjectionFunction(inverse),
            null
        );
    }
}
