/*
 * Builds the valid-coordinate outline (horizon) of this projection, both in geographic coordinates
 * and in projected coordinates, and supplies default parameter slots and pole and meridian facts,
 * all bound together in the vector entry. On an ellipsoid both horizon methods follow one path:
 * derive B, alpha0 and g from the flattening and parm[11], take a 60-degree circle from
 * circleSetup, scale each longitude by 1/B and shift it by parm[10], then remap each latitude
 * through g and B before chi_to_phi. horizonPCS then projects those points in place with the
 * forward transform.
 */
using System;

namespace ESRI.ArcGIS.PE {
	//[*******************************************************************
	internal class PeHznLabordeObliqueMercator {

		//[--------------------------------------------------------------
		internal static PeHorizon[] horizonGCS (double[] sph, double[] parm) {
			PeHorizon[] output = null;
			double semimajor = sph[0];
			double f = sph[1];
			double longc = parm[10];
			double alphac = parm[11];
			double horizon = PeMacros.PE_DEG_TO_RAD(60.0);
			if (PeMacros.PE_SPHERE(f)) {
				output = PeHorizonGCSrtns.circleSetup (semimajor, f, longc, alphac, horizon, 0.25);
			} else {
				PeHorizon[] reserve = null;
				double chi, limit;
				double cos_alphac = Math.Cos(alphac);
				limit = System.Math.PI/2.0 - horizon;
				// B grows with flattening and with cos(alphac). For example, f = 0 gives B = 1,
				// and f = 0.5 with alphac = 0 gives sqrt(1 + 0.5/0.5) = sqrt(2).
				double B = Math.Sqrt (1.0 + f*cos_alphac*cos_alphac*cos_alphac*cos_alphac/(1.0 - f));
				double g, sin_chi;
				double sin_alpha0 = Math.Sin(alphac)/B;
				double alpha0 = Math.Asin(sin_alpha0);
				chi = PeMath.phi_to_chi(f, alphac);
				sin_chi = Math.Sin(chi);
				// At chi = -pi/2 the factor (1 + sin_chi) would be zero, so chi at either pole or
				// at zero takes g = 1 directly.
				if (PeMacros.PE_EQ(PeMacros.PE_ABS(chi), System.Math.PI/2.0) || PeMacros.PE_ZERO(chi)) {
					g = 1.0;
				} else {
					sin_chi = Math.Sin(chi);
					g = Math.Sqrt ((1.0 + sin_alpha0)/(1.0 - sin_alpha0)
									*Math.Pow ((1.0 - sin_chi)/(1.0 + sin_chi), B));
				}
				double phi, chi1, t, u;
				int counter;
				// When alphac is ±pi/2 the circle is centred on longitude 0 with no division by B
				// and no shift by longc, so only latitudes are remapped.
				if (PeMacros.PE_EQ(PeMacros.PE_ABS(alphac), System.Math.PI/2.0)) {
					output = PeHorizonGCSrtns.circleSetup (semimajor, 0.0, 0.0, alphac, horizon, 0.25);
					for (counter = 0; counter < output[0].size; counter++) {
						phi = output[0].coord[counter, 1];
						// The poles and the equator map straight across, which keeps (1 - t) out
						// of the denominator below. As a check, with g = 1 and B = 1, u = 2/(1 -
						// t) and chi1 = asin(t) = phi, so latitude comes back unchanged.
						if ( PeMacros.PE_EQ(PeMacros.PE_ABS(phi), System.Math.PI/2.0) ) {
							chi1 = PeMacros.PE_SGN(System.Math.PI/2.0, phi);
						} else if (PeMacros.PE_ZERO(phi)) {
							chi1 = 0.0;
						} else {
							t = Math.Sin(phi);
							u = 1.0 + Math.Pow ((1.0 + t)/((1.0 - t)*g*g), 1.0/B);
							chi1 = Math.Asin (1.0 - 2.0/u);
						}
						output[0].coord[counter, 1] = PeMath.chi_to_phi (f, chi1);
					}
				} else if (PeMacros.PE_ABS(chi) <= limit) {
					output = PeHorizonGCSrtns.circleSetup (semimajor, 0.0, 0.0, alpha0, horizon, 0.25);
					for (counter = 0; counter < output[0].size; counter++) {
						output[0].coord[counter, 0] /= B;
						output[0].coord[counter, 0] += longc;
						phi = output[0].coord[counter, 1];
						if ( PeMacros.PE_EQ(PeMacros.PE_ABS(phi), System.Math.PI/2.0) ) {
							chi1 = PeMacros.PE_SGN(System.Math.PI/2.0, phi);
						} else if (PeMacros.PE_ZERO(phi)) {
							chi1 = 0.0;
						} else {
							t = Math.Sin(phi);
							u = 1.0 + Math.Pow ((1.0 + t)/((1.0 - t)*g*g), 1.0/B);
							chi1 = Math.Asin (1.0 - 2.0/u);
						}
						output[0].coord[counter, 1] = PeMath.chi_to_phi (f, chi1);
						// Replicate is set on every pass, but it depends only on longc, so the
						// value left after the loop is the same as the first one.
						if (PeMacros.PE_ABS(longc) < System.Math.PI/2.0) {
							output[0].replicate = 3;
						} else if (longc < 0.0) {
							output[0].replicate = 1;
						} else {
							output[0].replicate = 2;
						}
					}
				} else {
					// Otherwise only the run of circle points with longitude within ±pi is kept,
					// and the outline is then closed through the pole on chi's side.
					reserve = PeHorizonGCSrtns.circleSetup (semimajor, 0.0, 0.0, alpha0, horizon, 0.25);
					int count = 0;
					int first = -99999;
					for (counter = 0; counter < reserve[0].size; counter++) {
						if (PeMacros.PE_ABS(reserve[0].coord[counter, 0]) <= System.Math.PI) {
							count++;
							if (first < 0) {
								first = counter;
							}
						}
					}
					output = new PeHorizon[1];
					if (output != null) {
						output[0] = new PeHorizon();
						output[0].nump = 1;
						output[0].kind = 1;
						output[0].inclusive = 1;
						output[0].replicate = 3;
						// The three extra slots are a pole point before the run and two pole
						// points after it. For example, count = 5 gives size 8, with index 0 at
						// the pole, 1 to 5 copied from the circle, and 6 and 7 at the pole.
						output[0].size = count + 3;
						output[0].coord = new double[output[0].size, 2];
						if (output[0].coord != null) {
							output[0].coord[0, 0] = reserve[0].coord[first, 0];
							output[0].coord[0, 1] = System.Math.PI/2.0 * PeMacros.PE_SGN(1.0, chi);
							// The copy reads count consecutive points starting at first, so it
							// relies on the kept points forming one contiguous stretch of the
							// reserve array.
							for (counter = 1; counter <= count; counter++) {
								output[0].coord[counter, 0] = reserve[0].coord[first, 0];
								output[0].coord[counter, 1] = reserve[0].coord[first, 1];
								first++;
							}
							// The loop leaves counter at count + 1. That point repeats the last
							// copied longitude at the pole, and the next point returns to the
							// first longitude at the pole, which closes the outline.
							output[0].coord[counter, 0] = output[0].coord[counter - 1, 0];
							output[0].coord[counter, 1] = System.Math.PI/2.0 * PeMacros.PE_SGN(1.0, chi);
							counter++;
							output[0].coord[counter, 0] = output[0].coord[0, 0];
							output[0].coord[counter, 1] = System.Math.PI/2.0 * PeMacros.PE_SGN(1.0, chi);
						}
					}
					for (counter = 0; counter < output[0].size; counter++) {
						output[0].coord[counter, 0] /= B;
						output[0].coord[counter, 0] += longc;
						phi = output[0].coord[counter, 1];
						if ( PeMacros.PE_EQ(PeMacros.PE_ABS(phi), System.Math.PI/2.0) ) {
							chi1 = PeMacros.PE_SGN(System.Math.PI/2.0, phi);
						} else if (PeMacros.PE_ZERO(phi)) {
							chi1 = 0.0;
						} else {
							t = Math.Sin(phi);
							u = 1.0 + Math.Pow ((1.0 + t)/((1.0 - t)*g*g), 1.0/B);
							chi1 = Math.Asin (1.0 - 2.0/u);
						}
						output[0].coord[counter, 1] = PeMath.chi_to_phi (f, chi1);
						// Here the replicate choice compares longc against pi/B, not the pi/2 used
						// in the middle branch.
						if (PeMacros.PE_ABS(longc) < System.Math.PI/B) {
							output[0].replicate = 3;
						} else if (longc < 0.0) {
							output[0].replicate = 1;
						} else {
							output[0].replicate = 2;
						}
					}
				}
			}
			return output;
		}

		//[--------------------------------------------------------------
		internal static PeHorizon[] horizonPCS (double[] sph, double[] parm) {
			PeHorizon[] output = null;
			double semimajor = sph[0];
			double f= sph[1];
			double p0 = parm[10];
			double alphac = parm[11];
			double horizon = PeMacros.PE_DEG_TO_RAD(60.0);
			if (PeMacros.PE_SPHERE(f)) {
				// On a sphere the circle is centred at p0 with azimuth alphac and goes to forward
				// unchanged.
				output = PeHorizonPCSrtns.circleSetup (semimajor, f, p0, alphac, horizon, 0.25);
				if (output != null) {
					PePrjLabordeObliqueMercator.forward (sph, parm, output[0].size, output[0].coord, null, null);
				}
			} else {
				double chi;
				double cos_alphac = Math.Cos(alphac);
				double B = Math.Sqrt (1.0 + f*cos_alphac*cos_alphac*cos_alphac*cos_alphac/(1.0 - f));
				double g;
				double sin_chi;
				double sin_alpha0 = Math.Sin(alphac)/B;
				double alpha0 = Math.Asin(sin_alpha0);
				chi = PeMath.phi_to_chi(f, alphac);
				sin_chi = Math.Sin(chi);
				if (PeMacros.PE_EQ(PeMacros.PE_ABS(chi), System.Math.PI/2.0) || PeMacros.PE_ZERO(chi)) {
					g = 1.0;
				} else {
					sin_chi = Math.Sin(chi);
					g = Math.Sqrt ((1.0 + sin_alpha0)/(1.0 - sin_alpha0)
									*Math.Pow ((1.0 - sin_chi)/(1.0 + sin_chi), B));
				}
				// On the ellipsoid this method always uses the circle around alpha0, so it has
				// neither the alphac = ±pi/2 case nor the pole-capped case of horizonGCS.
				output = PeHorizonPCSrtns.circleSetup (semimajor, 0.0, 0.0, alpha0, horizon, 0.25);
				if (output != null) {
					double phi, t, u;
					int counter;
					for (counter = 0; counter < output[0].size; counter++) {
						// The longitude is divided by B before p0 is added. Reversing the two
						// steps would scale the shift as well.
						ref double x = ref output[0].coord[counter, 0];
						x = x / B;
						ref double x2 = ref output[0].coord[counter, 0];
						x2 = x2 + p0;
						phi = output[0].coord[counter, 1];
						if ( PeMacros.PE_EQ(PeMacros.PE_ABS(phi), System.Math.PI/2.0) ) {
							chi = PeMacros.PE_SGN(System.Math.PI/2.0, phi);
						} else if (PeMacros.PE_ZERO(phi)) {
							chi = 0.0;
						} else {
							t = Math.Sin(phi);
							u = 1.0 + Math.Pow ((1.0 + t)/((1.0 - t)*g*g), 1.0/B);
							chi = Math.Asin (1.0 - 2.0/u);
						}
						output[0].coord[counter, 1] = PeMath.chi_to_phi (f, chi);
					}
					// forward overwrites coord in place, so the returned points are projected
					// coordinates, not angles.
					PePrjLabordeObliqueMercator.forward (sph, parm, output[0].size, output[0].coord, null, null);
				}
			}
			return output;
		}

		//[--------------------------------------------------------------
		internal static int defaults(PeParameter[] parms)
		{
			// Six slots (0, 1, 5, 7, 10 and 11) are filled from the parameter list, and the return
			// value is that count. The other slots are left as the caller had them.
			parms[0] = PeParmList.getParameter(100001);
			parms[1] = PeParmList.getParameter(100002);
			parms[5] = PeParmList.getParameter(100003);
			parms[10] = PeParmList.getParameter(100012);
			parms[11] = PeParmList.getParameter(100022);
			parms[7] = PeParmList.getParameter(100004);
			return 6;
		}

		//[--------------------------------------------------------------
		internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs,
				double[] sph, double ang, double[] parm)
		{
			double alphac = parm[11];
			double lonc = parm[7];
			double limit = PeMacros.PE_DEG_TO_RAD(30.0);
			// With |alphac| under 30 degrees both poles lie on the edge. Otherwise the pole on
			// alphac's side lies inside as a point.
			if (PeMacros.PE_ABS (alphac) < limit) {
				pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
				pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.NONE;
				pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
				pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.NONE;
				
			} else if (alphac > 0.0) {
				pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
				pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.POINT;
				pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
				pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.NONE;
			} else {
				pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
				pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.NONE;
				pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
				pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.POINT;
			}
			// The meridian is vertical only when parm[7] is zero or ±pi.
			if ( PeMacros.PE_ZERO (lonc) || PeMacros.PE_EQ (PeMacros.PE_ABS (lonc), System.Math.PI) ) {
				pcsinfo.is_central_meridian_vertical = true;
			} else {
				pcsinfo.is_central_meridian_vertical = false;
			}
			// The central meridian is parm[10] divided by ang, so it comes out in the caller's
			// angular unit.
			pcsinfo.central_meridian = parm[10]/ang;
			return 0;
		}

		//***********************
		internal static PeHorzListEntry vector = new PeHorzListEntry(
			43063,
			new PeHorizonFunction(horizonGCS),
			new PeHorizonFunction(horizonPCS),
			null,
			null,
			new PePCSDefaultsFunction(defaults),
			new PePCSInfoFunction(pcsinfo));
	}
}
