using System;
namespace ESRI.ArcGIS.PE
{

	/// <summary>
	/// Projection: Gnomonic_Auxiliary_Sphere

	/// </summary>
	internal class PePrjGnomonicAuxiliarySphere
	{
		/// <summary Projection forward method />	
		/// <param name="sph"> set of spheroidal parameters associated with the ellipsoid </param>
		/// <param name="parm"> set of projection parameters specific to this transformation </param>
		/// <param name="n_in"> count of points to transform </param>
		/// <param name="coord"> arrays of input x/y or lon/lat </param>
		/// <param name="iconst"> array containing ivals stored as a part of PeConstants </param>
		/// <param name="dconst"> array containing dvals stored as a part of PeConstants </param>
		/// <returns> count of points transformed</returns>
		internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			PeConstants consts = null;
			double a, rf;
			double sradius = 0;
			double[] wC_values = null;
			int form;
			bool bConvert = false;

			int n_out;

			double[] d = new double[2];

			a = sph[0]; rf = sph[1];

			// A sphere needs no auxiliary surface, so it goes straight to the plain gnomonic
			// projection with the constants as given.
			if(PeMacros.PE_SPHERE(rf))
				n_out = PePrjGnomonic.forward(sph, parm, n_in, coord, iconst, dconst);
			else
			{
				// parm[12] selects the auxiliary sphere; the +0.001 stops a stored 2.9999 from
				// being cut down to 2. Unknown values act like 0, radius a.
				form = ((int)(parm[12]+0.001));
				if(dconst == null)
				{
					consts = constants(sph, parm);
					if (consts==null) return 0;
					dconst = consts.getDvals();
					iconst = consts.getIvals();
				}
				// For form 3, slots 2 and up hold the authalic series from constants(); slots 0
				// and 1 hold cos/sin of the origin latitude.
				wC_values = new double[dconst.Length-2];
				Array.Copy(dconst,2,wC_values,0,wC_values.Length);
				switch(form)
				{
					case 0:
						sradius = a;
						break;
					case 1:
						sradius = a*System.Math.Sqrt(1-rf);
						break;
					case 2:
						sradius = PeMath.auth_r(a, rf);
						break;
					case 3:
						sradius = PeMath.auth_r(a, rf);
						// This overwrites the caller's parm[11] with the authalic latitude, and
						// that change stays after the call.
						parm[11] = PeMath3.phi_to_beta_wconst(rf, parm[11], wC_values);
						bConvert = true;
						break;
					default:
						sradius = a;
						break;
				}
				if(bConvert)
				{
					for (int i = 0; i<n_in; i++)
						coord[i,1] = PeMath3.phi_to_beta_wconst(rf, coord[i,1], wC_values);
				}
				// The gnomonic routine is called with a sphere of radius sradius and flattening 0.
				d[0] = sradius;d[1] = 0.0;
				n_out = PePrjGnomonic.forward(d, parm, n_in, coord, iconst, dconst);
				// When nothing was projected, the input latitudes are changed back from authalic
				// to geodetic so the caller sees the same values.
				if(n_out == 0)
				{
					if(bConvert)
					{
						for (int i = 0; i< n_in;i++)
							coord[i,1] = PeMath3.beta_to_phi_wconst(rf, coord[i,1], wC_values);
					}
				}

			}

			return n_out;
		}


		/// <summary Projection inverse method />
		/// <param name="sph"> set of spheroidal parameters associated with the ellipsoid </param>
		/// <param name="parm"> set of projection parameters specific to this transformation </param>
		/// <param name="n_in"> count of points to transform </param>
		/// <param name="coord"> arrays of input x/y or lon/lat </param>
		/// <param name="iconst"> array containing ivals stored as a part of PeConstants </param>
		/// <param name="dconst"> array containing dvals stored as a part of PeConstants </param>
		/// <returns> count of points transformed</returns>
		internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			PeConstants consts = null;
			double a, rf;
			double sradius = 0;
			double[] wC_values = null;
			int form;
			bool bConvert = false;

			int n_out;

			double[] d = new double[2];

			a = sph[0]; rf = sph[1];

			if(PeMacros.PE_SPHERE(rf))
				n_out = PePrjGnomonic.inverse(sph, parm, n_in, coord, iconst, dconst);
			else
			{
				form = ((int)(parm[12]+0.001));
				if(dconst == null)
				{
					consts = constants(sph, parm);
					if (consts==null) return 0;
					dconst = consts.getDvals();
					iconst = consts.getIvals();
				}
				wC_values = new double[dconst.Length-2];
				Array.Copy(dconst,2,wC_values,0,wC_values.Length);
				switch(form)
				{
					case 0:
						sradius = a;
						break;
					case 1:
						sradius = a*System.Math.Sqrt(1-rf);
						break;
					case 2:
						sradius = PeMath.auth_r(a, rf);
						break;
					case 3:
						sradius = PeMath.auth_r(a, rf);
						parm[11] = PeMath3.phi_to_beta_wconst(rf, parm[11], wC_values);
						bConvert = true;
						break;
					default:
						sradius = a;
						break;
				}
				d[0] = sradius;d[1] = 0.0;
				n_out = PePrjGnomonic.inverse(d, parm, n_in, coord, iconst, dconst);
				// Only results that succeeded are turned back from authalic to geodetic latitude.
				if(n_out != 0)
				{
					if(bConvert)
					{
						for (int i = 0; i< n_in;i++)
							coord[i,1] = PeMath3.beta_to_phi_wconst(rf, coord[i,1], wC_values);
					}
				}
			}

			return n_out;
		}

		/// <summary Function to compute constant values required for projection />
		/// <param name="sph"> set of spheroidal parameters associated with the ellipsoid </param>
		/// <param name="parm"> set of projection parameters; parm[12] indicates the type of auxiliary surface to be used </param>
		/// <returns> an instance of PeConstants
		/// </returns>
		internal static PeConstants constants(double[] sph, double[] parm)
		{
			int[]	iString = null;
			double[]	dString = null;
			double rf, theta, th;
			int	iCount;
			double[] wC_values = null;
			int dCount;
			int form;

			rf = sph[1];
			theta = parm[11];
			form = ((int)(parm[12]+0.001));
			if(PeMacros.PE_SPHERE(rf))
				dCount = 2;
			else
			{
				switch(form)
				{
					case 0:
					case 1:
					case 2:
						dCount=2;
						break;
					case 3:
						// Form 3 stores 2 trig values plus 18 authalic series terms.
						dCount = 20;
						break;
					default:
						dCount = 2;
						break;
				}
			}

			iCount=2;
			iString = new int[iCount];
			dString = new double[dCount];
			if(iString == null || dString == null) return null;
			iString[0] = iCount;
			iString[1] = dCount;

			if(PeMacros.PE_SPHERE(rf))
			{
				dString[0] = System.Math.Cos(theta);
				dString[1] = System.Math.Sin(theta);
			}
			else
			{
				switch(form)
				{
					case 0:
					case 1:
					case 2:
						dString[0] = System.Math.Cos(theta);
						dString[1] = System.Math.Sin(theta);
						break;
					case 3:
						wC_values = new double[dString.Length-2];
						PeMath3.beta_authalic_constants(rf, wC_values, 0);
						// The origin latitude is turned to authalic first, so the stored cos/sin
						// match the auxiliary sphere.
						th = PeMath3.phi_to_beta_wconst(rf, theta, wC_values);
						Array.Copy(wC_values,0,dString,2,wC_values.Length);
						dString[0] = System.Math.Cos(th);
						dString[1] = System.Math.Sin(th);
						break;
					default:
						dString[0] = System.Math.Cos(theta);
						dString[1] = System.Math.Sin(theta);
						break;
				}
			}

			return new PeConstants { ivals = iString, dvals = dString };
		}
		internal static PeProjListEntry vector = new PeProjListEntry(
			43147, "ESRI", "10.1.0", "Gnomonic_Auxiliary_Sphere",
			new PeProjectionFunction(PePrjGnomonicAuxiliarySphere.forward),
			new PeProjectionFunction(PePrjGnomonicAuxiliarySphere.inverse),
			new PePCSConstFunction(PePrjGnomonicAuxiliarySphere.constants));
	}

}
