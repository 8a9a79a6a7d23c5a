/*
 * Supplies the horizon and metadata callbacks for the Behrmann cylindrical equal-area projection
 * and registers them together in one entry keyed 43017. The geographic horizon comes from the
 * shared normal-cylindrical routine. The projected horizon is a rectangle computed directly from
 * the radius sph[0] and eccentricity squared sph[1]. The defaults callback fills three parameter
 * slots and returns that count. pcsinfo reports both poles as lines on the rectangle's edge and
 * derives the central meridian from parm[2].
 */
using System;

namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Behrmann Cylindrical Equal Area
	/// </summary>
	internal class PeHznBehrmann
	{
		//	EPSG:43017
		//	name: Behrmann
		//	param: Central_Meridian
		//	param-xyz: 2
		//	param-xypart: 2

		internal static PeHorzListEntry vector=new PeHorzListEntry(43017,new PeHorizonFunction(horizonGCS),new PeHorizonFunction(horizonPCS),null,null,new PePCSDefaultsFunction(defaults),new PePCSInfoFunction(pcsinfo));

		internal static PeHorizon[] 
		horizonGCS(double[] sph,double[] parm)
		{
			return PeHorizonGCSrtns.normalCylindrical(sph,parm);
		}
		internal static PeHorizon[] 
		horizonPCS(double[] sph,double[] parm)
		{
			PeHorizon[] r=null;
			double radius;
			double es;
			double sqrt_es;
			double ab;
			double a,y;
			double HALF_PI=PeDefs.PE_PI2;
			double minY,maxY;
			double minX,maxX;

			radius=sph[0];
			es=sph[1];
            // On a unit sphere this gives a half-width of about 0.8660·π ≈ 2.7207 and a
            // half-height of about 1/0.8660 ≈ 1.1547, so width shrinks and height grows by the
            // same factor and area is kept.
            ab=Math.Sqrt(0.75); //Math.cos(PeDefs.PE_PI/6.0);

	        if(PeMacros.PE_SPHERE(es))
	        {
		        minX=-radius*ab*PeDefs.PE_PI;
		        maxX=-minX;
		        minY= -radius/ab;
		        maxY=-minY;
	        }
	        else
	        {
		        sqrt_es=Math.Sqrt(es);
		        // In the ellipsoidal case ab is divided by PeMath.w evaluated at 30°, and the
		        // result replaces ab as the scale on x and its inverse on y.
		        a=ab/PeMath.w(es,HALF_PI/3.0);
		        // y is 1 − (1 − e²)/(2e)·ln((1 − e)/(1 + e)), the authalic q term at the pole, so
		        // minY and maxY are where ±90° projects.
		        y=1.0-Math.Log((1.0-sqrt_es)/(1.0+sqrt_es))/(2.0*sqrt_es)*(1.0-es);
		        minX=-radius*a*PeDefs.PE_PI;
		        maxX=-minX;
		        minY= -radius/(2.0*a)*y;
		        maxY=-minY;
	        }

			r=new PeHorizon[1];
			if(r!=null)
			{
				r[0]=new PeHorizon();
				r[0].nump=1;
				r[0].kind=0;
				r[0].inclusive=1;
				r[0].replicate=0;
				r[0].size=2;
				r[0].coord=new double[r[0].size,2];
				if(r[0].coord!=null)
				{
					// The two coordinates are opposite corners of the rectangle (size 2). The x
					// limits are pulled in by 1.0e-6 on each side while y keeps its full extent.
					r[0].coord[0,0]=minX+1.0e-6;
					r[0].coord[0,1]=minY;
					r[0].coord[1,0]=maxX-1.0e-6;
					r[0].coord[1,1]=maxY;
				}
				else
				{
					r=null;
				}
			}
			return r;
		}
		internal static int 
		defaults(PeParameter[] parms)
		{
			parms[0]=PeParmList.getParameter(PeParameterDefs.PE_PAR_FALSE_EASTING);
			parms[1]=PeParmList.getParameter(PeParameterDefs.PE_PAR_FALSE_NORTHING);
			parms[2]=PeParmList.getParameter(PeParameterDefs.PE_PAR_CENTRAL_MERIDIAN);
			return 3;
		}

		internal static int 
		pcsinfo(PePCSInfo pcsinfo,PeProjcs projcs,double[] sph,double ang,double[] parm)
		{
			pcsinfo.north_pole_location=((int)PePCSInfo.POLE_LOCATION.EDGE_PCS);
			pcsinfo.north_pole_geometry=((int)PePCSInfo.POLE_GEOMETRY.LINE);
			pcsinfo.south_pole_location=((int)PePCSInfo.POLE_LOCATION.EDGE_PCS);
			pcsinfo.south_pole_geometry=((int)PePCSInfo.POLE_GEOMETRY.LINE);
			pcsinfo.is_horizon_convex_hull=true;
			pcsinfo.is_entire_world=true;
			pcsinfo.is_central_meridian_vertical=true;
			pcsinfo.is_pannable_rectangle=true;
			// The reported central meridian is parm[2] divided by ang, not the raw parameter.
			pcsinfo.central_meridian=parm[2]/ang;
			return 0;
		}

	} // class PeHznBehrmann
}	// namespace
