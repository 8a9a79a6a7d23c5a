/*
 * Projects points with Mollweide on a sphere derived from the ellipsoid. A spheroid that PE_SPHERE
 * accepts goes straight to PePrjMollweide. Otherwise parm[12] picks the sphere radius r, and
 * forward and inverse call PePrjMollweide with the sphere {r, 0}. The authalic latitude type also
 * swaps latitudes through PeMath3, whose series constants are stored after the two Mollweide
 * values. forward and inverse work in place on coord and build the constants themselves when
 * dconst is null.
 */
using System;

using ESRI.ArcGIS.PE;

namespace ESRI.ArcGIS.PE
{
	class PePrjMollweideAuxiliarySphere
	{
		/// <summary>
		/// These are the values parm[12] takes after rounding; any other value falls back to radius
		/// pa, as type 0 does.
		/// </summary>
		private const int AUXILIARY_SPHERE_TYPE_RADIUS_OF_CONFORMAL_SPHERE_AT_ORIGIN_LATITUDE = 0;
		private const int AUXILIARY_SPHERE_TYPE_RADIUS_OF_EQUIVALENT_SPHERE_AT_ORIGIN_LATITUDE = 1;
		private const int AUXILIARY_SPHERE_TYPE_RADIUS_OF_AUTHALIC_SPHERE = 2;
		private const int AUXILIARY_SPHERE_TYPE_LATITUDE_ON_AUTHALIC_SPHERE = 3;
		private const double SQRT2 = 1.4142135623730951;
		private const double HALF_PI = Math.PI / 2.0;

		internal static PeProjListEntry vector = new PeProjListEntry(
		   43109,
		   "ESRI", "10.1.0", "Mollweide_Auxiliary_Sphere",
		   PePrjMollweideAuxiliarySphere.forward,
		   PePrjMollweideAuxiliarySphere.inverse,
		   PePrjMollweideAuxiliarySphere.constants);
		
		internal static int forward(double[] sph, double[] parm, int n_in,
						   double[,] coord, int[] iconst, double[] dconst)
		{
		   PeConstants c = null;
		   double	pa, e;
		   double[] b = null;
		   int	   method;
		   double   r;
		   int	   sflag=0;
		   int	   i, n;
		   double[] pnt = new double[2];

		   pa = sph[0];
		   e = sph[1];
		   
		   // On a sphere no radius choice or latitude swap happens, and dconst, possibly null, is
		   // passed through unchanged.
		   if (PeMacros.PE_SPHERE(e))
		   {
		      n = PePrjMollweide.forward(sph, parm, n_in, coord, iconst, dconst);
		   }
		   else
		   {
		      // Adding 0.001 before truncating absorbs rounding in the stored parameter: 2.9996
		      // becomes 3.
		      method = (int)(parm[12] + 0.001);
		      if (dconst == null)
		      {
		         if ((c=constants(sph, parm)) == null) return 0;
		         dconst = c.getDvals();
		         iconst = c.getIvals();
		      }
		
		      // dconst slots from index 2 onward hold the authalic series constants. For every
		      // type except the authalic latitude one, constants makes dconst two long, so b is
		      // empty.
		      b = new double[dconst.Length - 2];
		      Array.Copy(dconst, 2, b, 0, b.Length);
		
		      switch (method)
		      {
		      case AUXILIARY_SPHERE_TYPE_RADIUS_OF_CONFORMAL_SPHERE_AT_ORIGIN_LATITUDE:
		         r = pa;
		         break;
		      
		      case AUXILIARY_SPHERE_TYPE_RADIUS_OF_EQUIVALENT_SPHERE_AT_ORIGIN_LATITUDE:
		         r =  pa * System.Math.Sqrt(1.0 - e);
		         break;
		         
		      case AUXILIARY_SPHERE_TYPE_RADIUS_OF_AUTHALIC_SPHERE:
		         r = PeMath.auth_r(pa, e);
		         break;
		         
		      case AUXILIARY_SPHERE_TYPE_LATITUDE_ON_AUTHALIC_SPHERE:
		         r = PeMath.auth_r(pa, e);
		         sflag = 1;
		         break;
		         
		      default:
		         r = pa;
		         break;
		      }
		      // For the authalic latitude type, each input latitude in coord is replaced by its
		      // authalic latitude before projecting on the sphere.
		      if (sflag != 0)
		      {
		         for (i=0;i<n_in;i++)
		            coord[i,1] = PeMath3.phi_to_beta_wconst(e, coord[i,1], b);
		      }
		      pnt[0] = r;
		      pnt[1] = 0.0;
		      n = PePrjMollweide.forward(pnt, parm, n_in, coord, iconst, dconst);
		      // If PePrjMollweide reports no points, the latitudes changed above are turned back
		      // with beta_to_phi_wconst.
		      if (n == 0) 
		         if (sflag != 0)
		         {
		            for (i=0;i<n_in;i++)
		               coord[i,1] = PeMath3.beta_to_phi_wconst(e, coord[i,1], b);
		         }
		   }
		   return n;
		}

		/// <summary>
		/// Mirrors forward. It unprojects on the same sphere, then, for the authalic latitude type
		/// and only when some points came back, turns the authalic latitudes in coord back into
		/// geodetic ones.
		/// </summary>
		internal static int inverse(double[] sph, double[] parm, int n_in,
						   double[,] coord, int[] iconst, double[] dconst)
		{
		   PeConstants c = null;
		   double	pa, e;
		   int	   method;
		   double[] b = null;
		   double    r;
		   int	   sflag=0;
		   int     i, n;
		   double[] pnt = new double[2];

		   pa = sph[0];
		   e = sph[1];
		   
		   if (PeMacros.PE_SPHERE(e))
		   {
		      n  = PePrjMollweide.inverse(sph, parm, n_in, coord, iconst, dconst);
		   }
		   else
		   {
		      method = (int)(parm[12] + 0.001);
		      if (dconst == null)
		      {
		         if ((c=constants(sph, parm)) == null) return 0;
		         dconst = c.getDvals();
		         iconst = c.getIvals();
		      }
		
		      b = new double[dconst.Length - 2];
		      Array.Copy(dconst, 2, b, 0, b.Length);
		
		      switch (method)
		      {
		      case AUXILIARY_SPHERE_TYPE_RADIUS_OF_CONFORMAL_SPHERE_AT_ORIGIN_LATITUDE:
		         r = pa;
		         break;
		      
		      case AUXILIARY_SPHERE_TYPE_RADIUS_OF_EQUIVALENT_SPHERE_AT_ORIGIN_LATITUDE:
		         r =  pa * System.Math.Sqrt(1.0 - e);
		         break;
		         
		      case AUXILIARY_SPHERE_TYPE_RADIUS_OF_AUTHALIC_SPHERE:
		         r = PeMath.auth_r(pa, e);
		         break;
		         
		      case AUXILIARY_SPHERE_TYPE_LATITUDE_ON_AUTHALIC_SPHERE:
		         r = PeMath.auth_r(pa, e);
		         sflag = 1;
		         break;
		         
		      default:
		         r = pa;
		         break;
		      }
		      pnt[0] = r;
		      pnt[1] = 0.0;
		      if ((n = PePrjMollweide.inverse(pnt, parm, n_in, coord, iconst, dconst)) != 0)
		      {
		         if (sflag != 0)
		         {
		            for (i=0; i<n_in; i++)
		               coord[i,1] = PeMath3.beta_to_phi_wconst(e, coord[i,1], b);
		         }
		      }
		   }
		   return n;
		}
		
		/// <summary>
		/// Lays out ivals as {2, n_dvals} and dvals as r·√2 and r·√2/(π/2), where r is the chosen
		/// radius. The authalic latitude type adds 18 series constants at dvals[2..19]. With pa =
		/// 6378137 and type 0, dvals[0] is about 9.02e6 and dvals[1] about 5.74e6.
		/// </summary>
		internal static PeConstants constants(double[] sph, double[] parm)
		{
		   int[] ivals = null;
		   double[] dvals = null;
		   double pa, e;
		   int	   method;
		   double[] b;
		   int	   n_ivals, n_dvals;
		   
		   pa = sph[0];
		   e = sph[1];
		   method = (int)(parm[12] + 0.001);
		   
		   if (PeMacros.PE_SPHERE(e))
		      n_dvals = 2;
		   else
		   {
		      switch (method)
		      {
		      case AUXILIARY_SPHERE_TYPE_RADIUS_OF_CONFORMAL_SPHERE_AT_ORIGIN_LATITUDE:
		      case AUXILIARY_SPHERE_TYPE_RADIUS_OF_EQUIVALENT_SPHERE_AT_ORIGIN_LATITUDE:
		      case AUXILIARY_SPHERE_TYPE_RADIUS_OF_AUTHALIC_SPHERE:
		         n_dvals = 2;
		         break;
		      
		      case AUXILIARY_SPHERE_TYPE_LATITUDE_ON_AUTHALIC_SPHERE:
		         n_dvals = 20;
		         break;
		      default:
		         n_dvals = 2;
		         break;
		      }
		   }
		   n_ivals = 2;
		   ivals = new int[n_ivals];
		   dvals = new double[n_dvals];
		   
		   ivals[0] = n_ivals;
		   ivals[1] = n_dvals;
		   if (PeMacros.PE_SPHERE(e))
		   {
		      // A sphere always uses pa, whatever parm[12] holds.
		      dvals[0] = pa*SQRT2;
		      dvals[1] = dvals[0]/HALF_PI;
		   }
		   else
		   {
		      switch (method)
		      {
		      case AUXILIARY_SPHERE_TYPE_RADIUS_OF_CONFORMAL_SPHERE_AT_ORIGIN_LATITUDE:
		         dvals[0] = pa*SQRT2;
		         dvals[1] = dvals[0]/HALF_PI;
		         break;

		      case AUXILIARY_SPHERE_TYPE_RADIUS_OF_EQUIVALENT_SPHERE_AT_ORIGIN_LATITUDE:
		         dvals[0] = pa*System.Math.Sqrt(1.0 - e) * SQRT2;
		         dvals[1] = dvals[0]/HALF_PI;
		         break;
		         
		      case AUXILIARY_SPHERE_TYPE_RADIUS_OF_AUTHALIC_SPHERE:
		         dvals[0] = PeMath.auth_r(pa, e) * SQRT2;
		         dvals[1] = dvals[0]/HALF_PI;
		         break;
		         
		      case AUXILIARY_SPHERE_TYPE_LATITUDE_ON_AUTHALIC_SPHERE:
		         dvals[0] = PeMath.auth_r(pa, e) * SQRT2;
		         dvals[1] = dvals[0]/HALF_PI;
		         // The series is built in a scratch array first, then copied after the two
		         // Mollweide slots, at offset 2, where forward and inverse read it.
		         b = new double[dvals.Length - 2];
		         PeMath3.beta_authalic_constants(e, b, 0);
		         Array.Copy(b, 0, dvals, 2, b.Length);
		         break;
		       default:
		         dvals[0] = pa*SQRT2;
		         dvals[1] = dvals[0]/HALF_PI;
		         break;
		      }
		   }
		   PeConstants c = new PeConstants();
		   c.ivals = ivals;
		   c.dvals = dvals;
		   return c;
		}
	}
}
