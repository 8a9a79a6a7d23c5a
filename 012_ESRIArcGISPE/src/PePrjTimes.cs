/*
 * Implements the Times projection for a sphere, or for an ellipsoid through a single averaged
 * radius. constants derives that radius and three scale factors. forward and inverse take these
 * from dconst, or build them when dconst is null, then convert the first n_in rows of coord in
 * place relative to the central meridian parm[2]. forward maps latitude through tan(lat/2), which
 * keeps y within ±hOER. inverse reverses this, writes NaN for rows outside that range or whose
 * longitude lands beyond ±180°, and counts only the rows it converted.
 */
using System;

using PeMath = ESRI.ArcGIS.PE.PeMath;
using PeMacros = ESRI.ArcGIS.PE.PeMacros;

namespace ESRI.ArcGIS.PE
{
    class PePrjTimes
    {
        /// <summary>
        /// Registers code 43048 with constants supplied, so dconst follows the layout built there.
        /// </summary>
        static internal PeProjListEntry vector = new PeProjListEntry
            (43048,
             "ESRI",
             "10.1.0",
             "Times",
             new PeProjectionFunction(forward),
             new PeProjectionFunction(inverse),
             new PePCSConstFunction(constants));

        static internal int forward(double[] sph, double[] parm,
            int n_in, double[,] coord, int[] iconst, double[] dconst)
        {
            double rf = sph[0];
            double e = sph[1];
            double lonc = parm[2];
            int i = 0;
            PeConstants constantsInfo = null;

            if (dconst == null)
            {
                constantsInfo = constants(sph, parm);
                if (constantsInfo == null)
                    return (0);
                dconst = constantsInfo.getDvals();
                iconst = constantsInfo.getIvals();
            }

            double theta1 = dconst[1];
            double theta2 = dconst[2];
            double hOER = dconst[3];

            double x, y;

            int rtn = 0;
            for (i = 0; i < n_in; i++)
            {
                double lon = PeMath.delta(coord[i, 0] - lonc);
                double lat = coord[i, 1];

                //Calculate tan
                double tanLat = Math.Tan(lat / 2);
                //Calculate sin
                double sinLat = Math.Sin(Math.PI / 4.0 * tanLat);

                // sinLat holds sin(π/4·tan(lat/2)), not the sine of the latitude. Example: at the
                // equator, x = lon·theta1 and y = 0. At ±90°, tan(lat/2) = ±1 and sin² = 0.5, so x
                // = lon·(theta1 − theta2/2) and y = ±hOER.
                x = lon * (theta1 - theta2 * sinLat * sinLat);
                y = hOER * tanLat;

                coord[i, 0] = x;
                coord[i, 1] = y;
                rtn++;
            }
            return rtn;
        }

        static internal int inverse(double[] sph, double[] parm,
            int n_in, double[,] coord, int[] iconst, double[] dconst)
        {
            double rf = sph[0];
            double e = sph[1];
            double lonc = parm[2];
            int i = 0;
            int rtn = 0;
            PeConstants constantsInfo = null;
            if (dconst == null)
            {
                constantsInfo = constants(sph, parm);
                if (constantsInfo == null)
                    return (0);
                dconst = constantsInfo.getDvals();
                iconst = constantsInfo.getIvals();
            }

            double theta1 = dconst[1];
            double theta2 = dconst[2];
            double hOER = dconst[3];

            double lon, lat;

            for (i = 0; i < n_in; i++)
            {
                double x = coord[i, 0];
                double y = coord[i, 1];

                double ratio = y / hOER;
                // ratio is tan(lat/2), so any point forward could produce has it within [-1, 1].
                // Values just past ±1, within PE_EQ tolerance, are snapped; others become NaN and
                // are not counted.
                if (Math.Abs(ratio) > 1.0)
                {
                    if (PeMacros.PE_EQ(Math.Abs(ratio), 1.0))
                    {
                        ratio = PeMacros.PE_SGN(1, ratio);
                    }
                    else
                    {
                        coord[i, 0] = Double.NaN;
                        coord[i, 1] = Double.NaN;
                        continue;
                    }
                }

                //Calculate sin
                double sinLat = Math.Sin(Math.PI / 4.0 * ratio);

                lon = x / (theta1 - theta2 * sinLat * sinLat);
                lat = Math.Atan(ratio) * 2.0;
                // The same rule applies to longitude: |lon| beyond π means the point lies outside
                // the map's outline at this latitude, unless it is within tolerance of π.
                if (Math.Abs(lon) > Math.PI)
                {
                    if (PeMacros.PE_EQ(Math.Abs(lon), Math.PI))
                    {
                        lon = PeMacros.PE_SGN(Math.PI, lon);
                    }
                    else
                    {
                        coord[i, 0] = Double.NaN;
                        coord[i, 1] = Double.NaN;
                        continue;
                    }
                }
                coord[i, 0] = PeMath.delta(lon + lonc);
                coord[i, 1] = lat;
                rtn++;
            }
            return rtn;
        }

        static internal PeConstants constants(double[] sph, double[] parm)
        {
            PeConstants info = new PeConstants();
            int ivalDim = 2;
            int dvalDim = 4;

            double rf = sph[0];
            double e = sph[1];
            double phi = parm[2];
            double es, theta_d, theta1, theta2, hOER;
            info.ivals = new int[ivalDim];
            info.dvals = new double[dvalDim];
            info.ivals[0] = ivalDim;
            info.ivals[1] = dvalDim;

            // For an ellipsoid the radius is the mean of rf and rf·√(1 − e), with e taken from
            // sph[1]. dvals[0] stores it, but forward and inverse read only slots 1 to 3.
            es = PeMacros.PE_SPHERE(e) ? rf
              : ((rf * Math.Sqrt(1.0 - e)) + rf) / 2.0;

            info.dvals[0] = es;

            theta_d = es / Math.PI;

            // theta1 and theta2 scale with radius/π and hOER with the radius, so doubling the
            // radius doubles every output x and y.
            theta1 = theta_d * 2.33246;
            theta2 = theta_d * 1.086778;
            hOER = es * 1.7071067811865475;

            info.dvals[1] = theta1;
            info.dvals[2] = theta2;
            info.dvals[3] = hOER;

            return info;
        }

    }
}
