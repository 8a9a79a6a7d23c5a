/*
 * Gives the azimuthal equidistant projection its horizon and pole description. The horizon is the
 * region the projection accepts: geographic from horizonGCS, projected from horizonPCS. pcsinfo
 * reports whether each pole falls inside, on the edge of, or outside that region. All three read
 * the spheroid from sph (sph[0] semimajor axis, sph[1] flattening) and the center from parm, with
 * PE_PARM_LAM0 as longitude and slot 6 as latitude. defaults fills those same slots. The static
 * vector entry registers these callbacks under the projection's identifier.
 */
using System;
namespace ESRI.ArcGIS.PE
{
	internal class PeHznAzimuthalEquidistant
	{
		static internal PeHorizon[] horizonGCS(double[] sph, double[] parm)
		{
			PeHorizon[] hrzn = null;
			double a = sph[0];
			double f = sph[1];
			double pi = PeDefs.PE_2PI;
			double d2r = PeDefs.PE_PI180;
			double lamc = parm[PeDefs.PE_PARM_LAM0];
			double phic = parm[6];
			// A center within 2e-7 radians of either pole is handled as polar. The whole globe
			// except a sliver at the far pole is then valid, so a simple rectangle is used instead
			// of a circle.
			if(PeDefs.PE_PI2 - PeMacros.PE_ABS(phic) < 2.0e-7)
			{
				// The x limits are PE_2PI widened by 2e-7 on each side, so longitudes that wrap
				// slightly past the seam still count as inside.
				double xlim0 = -pi - 2.0e-7;
				double xlim1 = +pi + 2.0e-7;
				double ylim;
				double ylim1;
				// Only the pole opposite the center loses a 2e-7 band. A north-polar center keeps
				// latitudes above -PE_PI2 + 2e-7, and a south-polar center mirrors this.
				if(phic > 0.0)
				{
					ylim = -PeDefs.PE_PI2 + 2.0e-7;
					ylim1 = PeDefs.PE_PI2;
				}
				else
				{
					ylim = -PeDefs.PE_PI2;
					ylim1 = PeDefs.PE_PI2 - 2.0e-7;
				}
				hrzn = new PeHorizon[1];
				if(hrzn != null)
				{
					hrzn[0] = new PeHorizon();
					hrzn[0].nump = 1;
					hrzn[0].kind = PeDefs.PE_HORIZON_RECT;
					hrzn[0].inclusive = PeDefs.PE_HORIZON_INCLUSIVE;
					hrzn[0].replicate = PeDefs.PE_HORIZON_REPLICATE_NONE;
					hrzn[0].size = 2;
					hrzn[0].coord = new double[hrzn[0].size, 2];
					if(hrzn[0].coord != null)
					{
						hrzn[0].coord[0,0] = xlim0;
						hrzn[0].coord[0,1] = ylim;
						hrzn[0].coord[1,0] = xlim1;
						hrzn[0].coord[1,1] = ylim1;
					}
					else
					{
						hrzn = null;
					}
				}
			}
			else
			{
				// es comes from the flattening. On a sphere (f = 0), es = 1 - sqrt(1) = 0, so r =
				// PE_PI minus a margin of PE_QUARTER degrees: almost the whole distance to the
				// antipode. A larger flattening makes es larger and the radius smaller, most of
				// all near the equator, where cos(phic) is largest.
				double es = 1.0 - Math.Sqrt(1.0 - f);
				double r = (PeDefs.PE_PI*(1.0 - es * Math.Cos(phic))) - PeMath.PE_QUARTER*d2r;
				// The horizon is a circle of angular radius r around (lamc, phic), traced in
				// PE_QUARTER steps. pcsinfo computes its boundary angle with the same formula, so
				// the two must change together.
				hrzn = PeHorizonGCSrtns.circleSetup(a, 0.0, lamc, phic, r, PeMath.PE_QUARTER);
			}
			return hrzn;
		}
		static internal PeHorizon[] horizonPCS(double[] sph, double[] parm)
		{
			PeHorizon[] hrzn = null;
			double a = sph[0];
			double f = sph[1];
			double lamc = parm[PeDefs.PE_PARM_LAM0];
			double phic = parm[6];
			double step = PeMath.PE_QUARTER;
			double d2r = PeDefs.PE_PI180;
			double x,xstep;
			double y;
			int k,n;
			if(PeDefs.PE_PI2 - PeMacros.PE_ABS(phic) < 2.0e-7)
			{
				// The polar horizon is a ring of constant latitude on the side opposite the
				// center. The sign is taken from phic, so a north-polar center gives a ring in the
				// southern hemisphere.
				y = -1.5707961267948964*PeMacros.PE_SGN(1.0, phic);
				// The point count comes from rounding 360 / step. A step of 0.25 would give 1440
				// points, and one extra slot is allocated to close the ring.
				n = (int)(360.0/step + 0.5);
				hrzn = new PeHorizon[1];
				if(hrzn != null)
				{
					hrzn[0] = new PeHorizon();
					hrzn[0].nump = 1;
					hrzn[0].kind = PeDefs.PE_HORIZON_POLY;
					hrzn[0].inclusive = PeDefs.PE_HORIZON_INCLUSIVE;
					hrzn[0].replicate = PeDefs.PE_HORIZON_REPLICATE_NONE;
					hrzn[0].size = n+1;
					hrzn[0].coord = new double[hrzn[0].size , 2];
					if(hrzn[0].coord != null)
					{
						// The ring starts at longitude PE_PI with the sign of phic and steps by
						// step degrees against that sign. The direction of travel therefore flips
						// between north- and south-polar centers.
						x = PeMacros.PE_SGN(PeDefs.PE_PI, phic);
						xstep = d2r * (-PeMacros.PE_SGN(step, phic));
						for(k=0; k < n; k++)
						{
							hrzn[0].coord[k,0] = x;
							hrzn[0].coord[k,1] = y;
							x += xstep;
						}
						// After the loop, k equals n, so the spare last slot repeats the first
						// point and closes the polygon.
						hrzn[0].coord[k,0] = hrzn[0].coord[0,0];
						hrzn[0].coord[k,1] = hrzn[0].coord[0,1];
					}
					else
					{
						hrzn = null;
					}
				}
			}
			else
			{
				double es = 1.0 - Math.Sqrt(1.0 - f);
				double r = (PeDefs.PE_PI*(1.0 - es * Math.Cos(phic))) - PeMath.PE_QUARTER*d2r;
				hrzn = PeHorizonPCSrtns.circleSetup(a, 0.0, lamc, phic, r, PeMath.PE_QUARTER);
			}
			if(hrzn != null)
			{
				// Whichever branch built it, the geographic ring is run through the forward
				// projection, so the returned horizon is in projected coordinates.
				n = PePrjAzimuthalEquidistant.forward(sph, parm, hrzn[0].size, hrzn[0].coord, null, null);
			}
			return hrzn;
		}
		static internal int defaults(PeParameter[] parms)
		{
			// Four slots are filled: false easting, false northing, central meridian and slot 6
			// with parameter 100021. The returned 4 is that count.
			parms[PeDefs.PE_PARM_X0] = PeParmList.getParameter(PeParameterDefs.PE_PAR_FALSE_EASTING);
			parms[PeDefs.PE_PARM_Y0] = PeParmList.getParameter(PeParameterDefs.PE_PAR_FALSE_NORTHING);
			parms[PeDefs.PE_PARM_LAM0] = PeParmList.getParameter(PeParameterDefs.PE_PAR_CENTRAL_MERIDIAN);
			parms[6] = PeParmList.getParameter(100021);
			return 4;
		}
		static internal int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double []sph, double ang, double []parm)
		{
			double phic = parm[6];
			pcsinfo.is_horizon_convex_hull = true;
			// This angle is compared below against the angular distance from the center to each
			// pole, which is PE_PI2 - phic for the north pole and PE_PI2 + phic for the south
			// pole.
			double angular_validity_boundary;		// angle from the focal point to the horizon
			if(PeDefs.PE_PI2 - PeMacros.PE_ABS(phic) < 2.0e-7)
			{
				// In the polar case the boundary is just short of PE_PI, less the center's small
				// offset from the exact pole, and the projection is flagged as covering the entire
				// world.
				angular_validity_boundary = (PeDefs.PE_PI - 2.0e-7) - PeMacros.PE_ABS(PeDefs.PE_PI2 - PeMacros.PE_ABS(phic));
				pcsinfo.is_entire_world = true;
			}
			else
			{
				double f = sph[1];
				double es = 1.0 - Math.Sqrt(1.0 - f);

				// This matches the horizon radius in horizonGCS and horizonPCS. The projection
				// counts as entire-world only when the boundary exceeds 179 degrees, which holds
				// for a sphere at any center.
				angular_validity_boundary = PeDefs.PE_PI*(1.0 - es * Math.Cos(phic)) - PeMacros.PE_DEG_TO_RAD(0.25);

				es = PeMacros.PE_DEG_TO_RAD(179.0);
				pcsinfo.is_entire_world = (angular_validity_boundary > es);
			}
			// A boundary past PE_PI2 always reaches the nearer pole. The subtraction leaves B -
			// PE_PI2, and the farther pole (distance PE_PI2 + |phic|) is inside only while |phic|
			// is below that. Example: a sphere centered on the equator gives B = PE_PI - 0.25
			// degrees, so both poles are inside.
			if(angular_validity_boundary > PeDefs.PE_PI2)
			{
				angular_validity_boundary -= PeDefs.PE_PI2;
				if(PeMacros.PE_ABS(phic) < angular_validity_boundary)
				{
					pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
					pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.POINT;
					pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
					pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.POINT;
				}
				else if(PeMacros.PE_EQ(PeMacros.PE_ABS(phic), angular_validity_boundary))
				{
					if(phic > 0.0)
					{
						pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
						pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.POINT;
						pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
						pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.POINT;
					}
					else
					{
						pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
						pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.POINT;
						pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
						pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.POINT;
					}
				}
				else
				{
					if(phic > 0.0)
					{
						pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
						pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.POINT;
						pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS;
						pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.NONE;
					}
					else
					{
						pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS;
						pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.NONE;
						pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
						pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.POINT;
					}
				}
			}
			else if(PeMacros.PE_EQ(angular_validity_boundary, PeDefs.PE_PI2))
			{
				// With the boundary exactly PE_PI2, an equatorial center puts both poles on the
				// edge. Otherwise the nearer pole is inside and the farther one outside.
				if(PeMacros.PE_ZERO(phic))
				{
					pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
					pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.POINT;
					pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
					pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.POINT;
				}
				else if(phic > 0.0)
				{
					pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
					pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.POINT;
					pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS;
					pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.NONE;
				}
				else
				{
					pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS;
					pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.NONE;
					pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
					pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.POINT;
				}
			}
			else  // angular_validity_boundary < PeDefs.PE_PI2
			{
				// Below PE_PI2 the farther pole is never reached. The nearer pole (distance PE_PI2
				// - |phic|) is inside only when |phic| exceeds PE_PI2 - B, so an equatorial center
				// leaves both poles outside.
				angular_validity_boundary = PeDefs.PE_PI2 - angular_validity_boundary;
				if(PeMacros.PE_ABS(phic) < angular_validity_boundary)
				{
					pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS;
					pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.NONE;
					pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS;
					pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.NONE;
				}
				else if(PeMacros.PE_EQ(PeMacros.PE_ABS(phic), angular_validity_boundary))
				{
					if(phic > 0.0)
					{
						pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
						pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.POINT;
						pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS;
						pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.NONE;
					}
					else
					{
						pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS;
						pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.NONE;
						pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
						pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.POINT;
					}
				}
				else
				{
					if(phic > 0.0)
					{
						pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
						pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.POINT;
						pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS;
						pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.NONE;
					}
					else
					{
						pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS;
						pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.NONE;
						pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
						pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.POINT;
					}
				}
			}
			pcsinfo.is_central_meridian_vertical = true;
			// The central meridian is reported from parm[PE_PARM_LAM0] divided by ang.
			pcsinfo.central_meridian = parm[PeDefs.PE_PARM_LAM0]/ang;
			return 0;
		}
		/// <summary>
		/// Registers these callbacks under the projection identifier. The two null slots supply no
		/// callback for those positions.
		/// </summary>
		static internal PeHorzListEntry vector = new PeHorzListEntry(
			PeProjectionDefs.PE_PRJ_AZIMUTHAL_EQUIDISTANT,
			horizonGCS,
			horizonPCS,
			null,
			null,
			defaults,
			pcsinfo
		);
	}
}
