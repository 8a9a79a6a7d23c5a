using System;

namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// On an ellipsoid, projects on a sphere whose radius depends on parm[12]; option 3 also moves
	/// latitudes to the authalic sphere and back around the call.
	/// </summary>
	internal class PePrjVanderGrintenIAuxiliarySphere
	{
		// Forward Projector for Van der Grinten I Auxiliary Sphere
		static internal int forward(double[] sph, double[] parm, int n_in, double[,] coord,int[] iconst,double[] dconst)
		{ 
			PeConstants prjc = null;
			double a;
			double esinp;
			double[] dc = null;
			int spht;
			bool convBetaToAuth = false;
			int nc;
			int j;
			double[] secondaryespheroid = new double[2];

			a = sph[0];
			esinp = sph[1];

			if (PeMacros.PE_SPHERE(esinp)) 
			{
				nc = PePrjVanderGrintenI.forward(sph,parm,n_in,coord,iconst,dconst);
			}
			else
			{
				//	Define a sphere for the main computation, then convert for spherical harmonics.
				spht = (int) (parm[12]+0.001);
				if (dconst == null)
				{
					//	Compute the constants
					prjc = constants(sph,parm);
					// Returning 0 here reports that no points were projected.
					if (prjc == null) return 0;
					dconst = prjc.getDvals();
					iconst = prjc.getIvals();
				}
				if (dconst != null) dc = dconst;
				switch (spht)
				{
				case 0: // No approximation
					secondaryespheroid[0] = a;
					break;
				case 1: // Semiminor axis
					secondaryespheroid[0] = a*Math.Sqrt(1.0-esinp);
					break;
				case 2: // Radius from the authalic function, latitude dependent
					secondaryespheroid[0] = PeMath.auth_r(a, esinp);
					break;
				case 3: // Radius from the authalic function, Approximate latitudes
					secondaryespheroid[0] = PeMath.auth_r(a, esinp);
					convBetaToAuth = true;
					break;
				default:
					secondaryespheroid[0] = a;
					break;
				}
				if (convBetaToAuth)
				{
					//	Beta to authalic conversion is being done
					for (j = 0; j < n_in; j++)
					{
						coord[j,1] = PeMath3.phi_to_beta_wconst(esinp,coord[j,1],dc);
					}
				}
				secondaryespheroid[1] = 0.0;
				//	Do the coordinate transform as if it were a sphere with calculated radius.
				nc = PePrjVanderGrintenI.forward(secondaryespheroid,parm,n_in,coord,iconst,dconst);
				// Latitudes are restored only when the spherical projection returns 0.
				if (nc == 0)
				{
					//	Reset the coordinate	
					if (convBetaToAuth)
					{
						for (j = 0; j < n_in; j++)
						{
							coord[j,1] = PeMath3.beta_to_phi_wconst(esinp,coord[j,1],dc);
						}
					}
				}
			}
			
			return nc;
		}

		/* Inverse projector for Van der Grinten I Auxiliary Sphere */
		static internal int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			PeConstants prjc = null;
			double a;
			double esinp;
			int spht;
			double[] dc = null;
			bool convBetaToAuth = false;
			int nc;
			int j;
			double[] secondaryespheroid = new double[2];

			a = sph[0];
			esinp = sph[1];
			
			if (PeMacros.PE_SPHERE(esinp)) 
			{
				nc = PePrjVanderGrintenI.inverse(sph,parm,n_in,coord,iconst,dconst);
			}
			else
			{
				spht = (int) (parm[12]+0.001);
				if (dconst == null)
				{
					//	Compute the constants
					prjc = constants(sph,parm);
					if (prjc == null) return 0;
					dconst = prjc.getDvals();
					iconst = prjc.getIvals();
				}
				dc = dconst;
				switch (spht)
				{
				case 0: // No approximation
					secondaryespheroid[0] = a;
					break;
				case 1: // Semiminor axis
					secondaryespheroid[0] = a*Math.Sqrt(1.0-esinp);
					break;
				case 2: // Radius from the authalic function, latitude dependent
					secondaryespheroid[0] = PeMath.auth_r(a, esinp);
					break;
				case 3: // Radius from the authalic function, Approximate latitudes
					secondaryespheroid[0] = PeMath.auth_r(a, esinp);
					convBetaToAuth = true;
					break;
				default:
					secondaryespheroid[0] = a;
					break;
				}
				secondaryespheroid[1] = 0.0;

				//	Do the coordinate transform as if it were a sphere with calculated radius.
				nc = PePrjVanderGrintenI.inverse(secondaryespheroid,parm,n_in,coord,iconst,dconst);
				// After the inverse, latitudes come back on the authalic sphere and are turned
				// back into geodetic latitudes.
				if (nc != 0)
				{
					//	Reset the coordinate	
					if (convBetaToAuth)
					{
						for (j = 0; j < n_in; j++)
						{
							coord[j,1] = PeMath3.beta_to_phi_wconst(esinp,coord[j,1],dc);
						}
					}
				}
			}

			return nc;
		}

		/* Compute constants for Van der Grinten I Auxiliary Sphere */
		static internal PeConstants constants(double[] sph, double[] parm)
		{
			int[] iparms = null;
			double[] wparms = null;
			double esinp;
			double unit;
			double[] dc = null;
			int spht;

			unit = sph[0];
			esinp = sph[1];
			spht = (int) (parm[12]+0.001);
			
			int iv,dv;
			if (PeMacros.PE_SPHERE(esinp)) 
			{
				dv = 0;
			}
			else
			{
				switch (spht)
				{
				case 3:
					// Need constants for the beta to auth function
					dv = 18;
					break;
				default:
					dv = 0;
					break;
				}
			}
			if (dv > 0)
			{
				iv = 2;
				iparms = new int[iv];
				wparms = new double[dv];
				if (iparms == null || wparms == null) return null;
				iparms[0] = iv;
				iparms[1] = dv;
				switch (spht)
				{
				case 3:
					// Compute wparms
					dc = wparms;
					PeMath3.beta_authalic_constants(esinp,dc,0);
					break;
				default:
					break;
				}
			}
			return new PeConstants() { ivals = iparms, dvals = wparms };
		}

		/* Projection entry in coordinate system table */
		static internal PeProjListEntry vector = new PeProjListEntry(
			43129,
			"ESRI",
			"10.1.0",
			"Van_der_Grinten_I_Auxiliary_Sphere",
			new PeProjectionFunction(forward),
			new PeProjectionFunction(inverse),
			new PePCSConstFunction(constants));
	}
}
