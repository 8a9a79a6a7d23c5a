using System;

namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Class for managing Molodensky - Abridged. 
	/// Coordinate Operation method code EPSG 9605
	/// </summary>
	internal class PeMthMolodenskyAbridged
	{
		/// <summary Method forward method />		
		/// <param name="geogtran"> geographic transformation parameters being applied to source ellipsoid data </param>
		/// <param name="sph1"> set of spheroidal parameters associated with the source ellipsoid </param>
		/// <param name="sph2"> set of spheroidal parameters associated with the target ellipsoid </param>
		/// <param name="parm"> set of projection parameters specific to this transformation </param>
		/// <param name="n"> count of points to transform </param>
		/// <param name="coord"> arrays of input lon / lat </param>
		/// <param name="h"> arrays of input height </param>
		/// <returns> count of points transformed</returns>
		internal static int forward(PeGeogtran geogtran, double[] sph1, double[] sph2, double[] parm, int n, double[,] coord, double[] h)
		{
			double a1 = sph1[0];
			double rf1 = sph1[1];
			double a2 = sph2[0];
			double rf2 = sph2[1];
			double lat, lon;
			double xshift, yshift, zshift;
			double rm, rn, slat, clat, slon, clon;
			double da, df, e1, e2;

			xshift = parm[0];yshift = parm[1];zshift = parm[2];
			// sph[1] is used as e² here. The term 1 - sqrt(1 - e²) is then the flattening, so df
			// is the change in flattening.
			e1 = 1.0-System.Math.Sqrt(1.0-rf1);
			e2 = 1.0-System.Math.Sqrt(1.0-rf2);
			da = a2-a1; df = e2-e1;

			int i;
			{
				double dlat, dlon, dh, ht;
				for (i=0; i<n; i++)
				{
					lat = coord[i,1];
					lon = coord[i,0];
					// With no height array, the points are shifted at height 0 and dh is computed
					// but thrown away.
					ht = h!=null?h[i]:0.0;
					slat = System.Math.Sin(lat);
					clat = System.Math.Cos(lat);
					slon = System.Math.Sin(lon);
					clon = System.Math.Cos(lon);
					rm = PeMath.m(a1, rf1, lat);
					rn = PeMath.n(a1, rf1, lat);
					dlat = (-slat*clon*xshift - slat*slon*yshift + clat*zshift + 2.0*(a1*df+e1*da)*slat*clat)/rm;
					// At the poles cos(lat) = 0, so the longitude change is set to 0 to avoid
					// dividing by zero.
					dlon = PeMacros.PE_EQ(clat,0.0)?0.0:(-slon*xshift + clon*yshift)/(clat*rn);
					dh = clat*clon*xshift + clat*slon*yshift + slat*zshift + (a1*df+e1*da)*slat*slat - da;

					lat = lat+dlat;
					lon = lon+dlon;
					ht = ht+dh;
					// The shifted latitude is clamped to ±π/2 and the longitude is wrapped back
					// into range.
					coord[i,1] = lat>PeDefs.PE_PI2?PeDefs.PE_PI2:(lat<-PeDefs.PE_PI2?-PeDefs.PE_PI2:lat);
					coord[i,0] = PeMath.delta(lon);
					if(h!=null) h[i] = (ht);
				}
			}

			return n;
		}

		/// <summary Method inverse method />		
		/// <param name="geogtran"> geographic transformation parameters being applied to source ellipsoid data </param>
		/// <param name="sph1"> set of spheroidal parameters associated with the source ellipsoid </param>
		/// <param name="sph2"> set of spheroidal parameters associated with the target ellipsoid </param>
		/// <param name="parm"> set of projection parameters specific to this transformation </param>
		/// <param name="n"> count of points to transform </param>
		/// <param name="coord"> arrays of input lon / lat </param>
		/// <param name="h"> arrays of input height </param>
		/// <returns> count of points transformed</returns>
		internal static int inverse(PeGeogtran geogtran, double[] sph1, double[] sph2, double[] parm, int n, double[,] coord, double[] h)
		{
			double[] invparams = new double[16];
			for(var i = 0; i < 16; ++i)
				invparams[i] = 0;

			// The inverse runs forward with the shifts negated and the ellipsoids swapped. This
			// only approximates the true inverse, so a round trip does not return the exact input.
			invparams[0] = -parm[0];
			invparams[1] = -parm[1];
			invparams[2] = -parm[2];

			return forward(geogtran, sph2, sph1, invparams, n, coord, h);
		}

		/// <summary Method defaults method />		
		/// <param name="parms"> array of predefined parameters that is used to populate the parameter values.
		/// The parms array must be long enough to support all parameters needed by this method.</param>
		/// <returns> the count of parameters for this transformation</returns>
		internal static int defaults(PeParameter[] parms)
		{
			// Parameter order must match forward: X, Y, Z shift in parm[0..2].
			parms[0] = PeParmList.getParameter(100040);
			parms[1] = PeParmList.getParameter(100041);
			parms[2] = PeParmList.getParameter(100042);
			return 3;
		}

		internal static PeMethListEntry vector = new PeMethListEntry(
			9605, "EPSG", "7.8.4", "Molodensky_Abridged",
			new PeMethodFunction(PeMthMolodenskyAbridged.forward),
			new PeMethodFunction(PeMthMolodenskyAbridged.inverse), null,
			new PeGTDefaultsFunction(PeMthMolodenskyAbridged.defaults));

		
	}

}
