using System;
namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Coordinate Frame geographic transformation method; delegates to the Bursa-Wolf method.
	/// </summary>
	internal class PeMthCoordinateFrame 
	{
		/// <summary>Performs the forward transformation.
		/// </summary>
		/// <param name="geogtran">The geographic transformation being applied.
		/// </param>
		/// <param name="sph1">Semimajor axis and eccentricity squared of the datum to transform from.
		/// </param>
		/// <param name="sph2">Semimajor axis and eccentricity squared of the datum to transform to.
		/// </param>
		/// <param name="parm">An array for holding varies transformation parameters.
		/// </param>
		/// <param name="n">Number of points to forward transformed.
		/// </param>
		/// <param name="coord">An array to hold the coordinates.  Input and output.
		/// </param>
		/// <param name="h">The vertical component.
		/// </param>
		/// <returns>Returns the number of coordinate pairs successfully transformed.</returns>
		internal static int forward (PeGeogtran geogtran, double[] sph1, double[] sph2, double[] parm, 
			int n, double[,] coord, double[] h)
		{
			//
			// Forward coordinate frame method function
			//
			return PeMthBursaWolf.forward (geogtran, sph1, sph2, parm, n, coord, h); 
		}

		/// <summary>Performs the inverse transformation.
		/// </summary>
		/// <param name="geogtran">The geographic transformation being applied.
		/// </param>
		/// <param name="sph1">Semimajor axis and eccentricity squared of the datum to transform from.
		/// </param>
		/// <param name="sph2">Semimajor axis and eccentricity squared of the datum to transform to.
		/// </param>
		/// <param name="parm">An array for holding varies transformation parameters.
		/// </param>
		/// <param name="n">Number of points to inverse transformed.
		/// </param>
		/// <param name="coord">An array to hold the coordinates.  Input and output.
		/// </param>
		/// <param name="h">The vertical component.
		/// </param>
		/// <returns>Returns the number of coordinate pairs successfully transformed.</returns>
		internal static int inverse (PeGeogtran geogtran, double[] sph1, double[] sph2, double[] parm, 
			int n, double[,] coord, double[] h) 
		{
			//
			// Inverse coordinate frame method function
			//
			return (PeMthBursaWolf.inverse (geogtran, sph1, sph2, parm, n, coord, h));
		}

		/// <summary>Provides the default parameters: three axis translations, three
		/// axis rotations and the scale difference.
		/// </summary>
		/// <param name="parms">Array of output parameters.
		/// </param>
		/// <returns>Number of default parameters supplied.</returns>
		internal static int defaults(PeParameter[] parms)
		{
			int count;

			// Codes 100040-100046: X, Y and Z axis translations, X, Y and Z axis rotations and the
			// scale difference.
			parms[0] = PeParmList.getParameter(100040);
			parms[1] = PeParmList.getParameter(100041);
			parms[2] = PeParmList.getParameter(100042);
			parms[3] = PeParmList.getParameter(100043);
			parms[4] = PeParmList.getParameter(100044);
			parms[5] = PeParmList.getParameter(100045);
			parms[6] = PeParmList.getParameter(100046);
			// The caller's array must have room for at least 7 entries.
			count = 7;
			return count;
		}  // defaults 

		/// <summary>
		/// The forward and inverse both pass straight to the Bursa-Wolf method with the same
		/// arguments.
		/// </summary>
		internal static PeMethListEntry vector = new PeMethListEntry(
			9607,
			"EPSG", "7.8.4",
			"Coordinate_Frame", 
			new PeMethodFunction(forward), 
			new PeMethodFunction(inverse), 
			null, 
			new PeGTDefaultsFunction(defaults));
	}
}
