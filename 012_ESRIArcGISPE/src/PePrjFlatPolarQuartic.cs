/*
 * Forward, inverse and constants routines for the flat polar quartic projection (43045). constants
 * scales the radius sph[0] into the two factors both transforms read; eccentricity is ignored.
 * forward finds an auxiliary angle θ per point by Newton iteration on sin(θ/2) + sin θ = r1·sin φ
 * and then applies closed forms. inverse recovers θ/2 directly from y. Longitudes are measured
 * from parm[2].
 */
using System;

namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Flat Polar Quartic
	/// </summary>
    internal class PePrjFlatPolarQuartic
    {
        //	EPSG:43045
        //	name: Flat_Polar_Quartic

        internal static PeProjListEntry vector=new PeProjListEntry(43045,"ESRI","10.1.0","Flat_Polar_Quartic",new PeProjectionFunction(forward),new PeProjectionFunction(inverse),new PePCSConstFunction(constants));

        internal static int
        forward(double[] sph,double[] parm,int n_in,double[,] coord,int[] iconst,double[] dconst)
        {
	        PeConstants r=null;
	        double radius,cm,r1,r2,costheta,x,y,lat,delta_lat,term,term2;
	        double val;
			double c=0.0;
			double s=0.0;
			double t=0.0;

	        radius=sph[0];
	        cm=parm[2];
	        r1=1.7071067811865475;
	        if(dconst==null)
	        {
				r=constants(sph,parm);
				if(r==null)
					return 0;
				dconst=r.getDvals();
				iconst=r.getIvals();
	        }
	        r2=dconst[0];
	        val=dconst[1];

	        int i, count=0;
			for(i=0;i<n_in;i++)
	        {
		       x=PeMath.delta(coord[i,0]-cm);
		       y=coord[i,1];
		       term=r1*Math.Sin(y);
		       lat=y;
		       // Repeats Newton steps θ ← θ − f/f′ until a step is 1e-13 or smaller, with no fixed
		       // iteration limit. A NaN step also ends the loop, since the comparison is false.
		       for(;n_in>0;)
		       {
			       // t is first θ/2 and then, after the next lines, sin(θ/2). s holds cos(θ/2) and
			       // c holds cos θ from the last iteration.
			       t=lat/2.0;
			       c=System.Math.Cos(lat);
			       s=System.Math.Cos(t);
			       t=System.Math.Sin(t);
			       term2=term-t-System.Math.Sin(lat);
			       costheta=(-0.5*s-c);
			       delta_lat=term2/costheta;
			       if(!(PeMacros.PE_ABS(delta_lat)>1.0e-13))
					   break;
			       lat-=delta_lat;
		       }

		       // Uses the final iteration's values. At the equator θ stays 0, so x = 3·r2·Δλ and y
		       // = 0.
		       x=r2*x*(1.0+(2.0*c)/s);
		       y=val*t;

	           coord[i,0]=x;
	           coord[i,1]=y;
	           count++;
	        }

	        return count;
        }

        internal static int
        inverse(double[] sph,double[] parm,int n_in,double[,] coord,int[] iconst,double[] dconst)
        {
	        PeConstants r=null;
	        double radius;
	        double cm;
	        double x, y, sinz, r1, r2, lat, lon, val;
			double z, z2;

	        radius=sph[0];
	        cm=parm[2];
	        r1=1.7071067811865475;
	        if(dconst==null)
	        {
		        r=constants(sph,parm);
		        if(r==null)
			        return 0;
		        dconst=r.getDvals();
		        iconst=r.getIvals();
	        }
	        r2=dconst[0];
	        val=dconst[1];

	        int i, count=0;
	        for(i=0;i<n_in;i++)
	        {
		        x=coord[i,0];
		        y=coord[i,1];
				// sin z = y/val gives z = θ/2. The longitude and latitude formulas invert the
				// forward expressions with θ = 2z, using the same r1.
				sinz=y/val;
		        z=Math.Asin(sinz);
		        z2=2.0*z;
		        lon=x/(r2*(1.0+2.0*Math.Cos(z2)/Math.Cos(z)));
				lat=Math.Asin((sinz+Math.Sin(z2))/r1);
	           coord[i,0]=PeMath.delta(lon+cm);
	           coord[i,1]=lat;
	           count++;
	        }

	        return count;
        }

        internal static PeConstants
        constants(double[] sph,double[] parm)
        {
	        double radius;
	        PeConstants r=new PeConstants();
	        int ni=2;
	        int nd=2;

	        radius=sph[0];
	        r.ivals=new int[ni];
	        r.dvals=new double[nd];
	        r.ivals[0]=ni;
	        r.ivals[1]=nd;
	        // Both factors depend only on the radius, one dividing it and one multiplying it by a
	        // fixed constant.
	        r.dvals[0]=radius/3.2004125807650623;
	        r.dvals[1]=radius*1.874758284622695;

	        return r;
        }

    } // class PePrjFlatPolarQuartic
}//namespace
