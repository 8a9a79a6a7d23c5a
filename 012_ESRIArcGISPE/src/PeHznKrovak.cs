/*
 * Builds the horizon polygons for the projection registered under id 43039. horizonGCS works in
 * longitude and latitude: it makes one main region, either a circle of radius horiz_ang from
 * circleSetup or a full-width latitude band, may map its latitudes through the method/n_horiz_ang
 * power relation and chi_to_phi, and may shift its longitudes. It then adds up to three thin
 * rectangles (anti strip, centre strip, polar cap), all stamped with the same nump. horizonPCS
 * reuses the Lambert conformal conic outline on a derived sphere, then swaps, scales, rotates,
 * reorders and offsets it. pcsinfo classifies poles and convexity with the same horiz_ang formula.
 */
using System;

namespace ESRI.ArcGIS.PE
{
	internal class PeHznKrovak
	{
		internal static PeHorizon[] horizonGCS(double[] sph, double[] parm)
		{
			PeHorizon[] hrzn = null;
			PeHorizon[] part = null;

			double R = sph[0];
			double e_sq = sph[1];
			double clon = parm[10];
			double lat0 = parm[11];
			double azi = parm[3];
			double lon_0 = PeMath.delta(parm[7]);

			double rev_ang = Math.PI / 180.0;
			const double TWOPI = 2.0 * Math.PI;
			const double PIOV2 = Math.PI / 2.0;

			double clon_off, clat_off, clon_opp;

			double horiz_ang;
			double alpha = 0.0, beta = 0.0;

			double n_horiz_ang;
			double estimate_clat, estimate_clon;
			double limit, method;
			double cos2A, tan1, tan2, sin_A;
			double left, right, top, bottom, prod;
			int numHorizons;
			int center_strip, anti_strip;
			int south_clat;
			int shift, convert;
			int first = 0;
			int last = 0;
			int repl;
			int i, j, k;

			// For the ellipsoid the circle is centred at longitude clon_off, which is π when lon_0
			// is negative and 0 otherwise. Its latitude is clat_off = π/2 − |lon_0|, negated when
			// sin(azi) < 0; e.g. lon_0 = −0.3 with sin(azi) > 0 gives (π, 1.2708).
			clon_off = (lon_0 < 0.0) ? Math.PI : 0.0;
			clat_off = PIOV2 - PeMacros.PE_ABS(lon_0);
			if (Math.Sin(azi) < 0.0)
				clat_off *= -1.0;

			// clon_opp is the longitude opposite clon_off: π when clon_off is 0, else 0.
			clon_opp = (PeMacros.PE_ZERO(clon_off) ? Math.PI : 0.0);
			// Circle radius in radians: 179° − |azi| + 46°·|azi|/(π/2). For azi = π/4 this is 179°
			// − 45° + 23° = 157°, about 2.740 rad; pcsinfo computes the same value.
			horiz_ang = 179.0*rev_ang - PeMacros.PE_ABS(azi) + 46.0*rev_ang * PeMacros.PE_ABS(azi) / PIOV2;
			// On the sphere, n_horiz_ang and method are 1, the circle is centred at (alpha, beta),
			// and the anti strip half-width limit is 2e-7.
			if (PeMacros.PE_SPHERE(e_sq))
			{
				alpha = (lon_0 < 0.0) ? PeMath.delta(clon + Math.PI): clon;
				beta = clat_off;
				limit = 0.000000200;
				n_horiz_ang = 1.0;
				method = 1.0;
			}
			else
			{
				cos2A = Math.Cos(lat0);
				// n_horiz_ang = sqrt(1 + e_sq/(1−e_sq)·cos⁴lat0), and limit widens the anti strip
				// by π − π/n_horiz_ang. E.g. n_horiz_ang = 1.0034 gives limit ≈ 0.010645 +
				// 0.000002 ≈ 0.010647.
				n_horiz_ang = Math.Sqrt(1.0 + (e_sq/(1.0-e_sq))*cos2A*cos2A*cos2A*cos2A);
				limit = Math.PI - Math.PI/n_horiz_ang + 0.000002;

				// At a polar lat0 the exponent and the factor reset to 1, but limit keeps the
				// value computed from the earlier n_horiz_ang.
				if (PeMacros.PE_EQ(PeMacros.PE_ABS(lat0), PIOV2))
				{
					n_horiz_ang = 1.0;
					method = 1.0;
				}
				else if (PeMacros.PE_ZERO(lat0))
				{
					method = 1.0;
				}
				else
				{

					// method = tan(π/4 + asin(sin lat0 / n)/2) / tan(π/4 + chi/2)^n, with chi from
					// phi_to_chi. It is the divisor in every later (tan(π/4 + x/2)/method)^(1/n)
					// conversion.
					sin_A = Math.Sin(lat0);
					tan1 = PeMath.phi_to_chi(e_sq, lat0);
					tan2 = Math.Asin(sin_A/n_horiz_ang);
					tan1 = Math.Tan(Math.PI/4.0 + tan1/2.0);
					method = Math.Tan(Math.PI/4.0 + tan2/2.0)/Math.Pow(tan1, n_horiz_ang);
				}

				if (!PeMacros.PE_EQ(PeMacros.PE_ABS(lat0), PIOV2) || !PeMacros.PE_ZERO(clat_off))
				{
					estimate_clon = Math.Pow(Math.Tan(Math.PI/4.0 + clat_off/2.0)/method, (1.0/n_horiz_ang));
					estimate_clat = Math.Atan(estimate_clon);
				}
			}

			// Strip choice: lon_0 = 0 gives only the anti strip, |lon_0| = π with a polar lat0
			// gives only the centre strip, and anything else gives both.
			if (PeMacros.PE_ZERO(lon_0))
			{
				center_strip = 0;
				anti_strip = 1;
			}
			else if (PeMacros.PE_EQ(PeMacros.PE_ABS(lon_0), Math.PI) && PeMacros.PE_EQ(PeMacros.PE_ABS(lat0), PIOV2))
			{
				center_strip = 1;
				anti_strip = 0;
			}
			else
			{
				center_strip = 1;
				anti_strip = 1;
			}

			// south_clat starts at 0 and is set from PE_SGN only when lon_0 ≠ 0 and |lon_0| meets
			// the horiz_ang limits tested below. The two branches split on whether |azi| is π/2.
			south_clat = 0;
			if (!PeMacros.PE_ZERO(lon_0))
			{
				if (n_horiz_ang != 1.0 && PeMacros.PE_EQ(PeMacros.PE_ABS(azi), PIOV2))
				{
					if (PeMacros.PE_ABS(lon_0) <= horiz_ang)
						south_clat = (int)PeMacros.PE_SGN(1, azi);
				}
				else if (!PeMacros.PE_EQ(PeMacros.PE_ABS(azi), PIOV2))
				{
					if ((lon_0 > 0.0  && PeMacros.PE_ABS(lon_0) <= horiz_ang) || (lon_0 < 0.0  &&  PeMacros.PE_ABS(lon_0) >= Math.PI - horiz_ang))
						south_clat = (int)PeMacros.PE_SGN(1, azi*lon_0);
				}
			}

			// The count is one main horizon plus each chosen strip and the cap. E.g. both strips
			// and a cap give 4 entries, and lon_0 = 0 gives 2.
			numHorizons = center_strip + anti_strip + PeMacros.PE_ABS(south_clat) + 1;

			hrzn = new PeHorizon[numHorizons];
			if (hrzn != null)
			{
				for (i=0; i<numHorizons; i++)
				{
					hrzn[i] = new PeHorizon();
					if (hrzn[i] == null)
					{
						hrzn = null;
						break;
					}
				}

				// When |clat_off| = π/2 (lon_0 of 0 or ±π), the main region is a closed five-point
				// rectangle spanning −2π..2π in longitude. In latitude it is a band touching one
				// pole and ending horiz_ang from the other. For clat_off > 0 it runs from −π/2 up
				// to π/2 − horiz_ang, about −1.169 when horiz_ang is 2.740.
				if (PeMacros.PE_EQ(PeMacros.PE_ABS(clat_off), PIOV2))
				{
					double s, t;
					if (clat_off > 0.0)
					{
						s = PIOV2 - horiz_ang;
						t = -PIOV2;
					}
					else
					{
						s = PIOV2;
						t = -PIOV2 + horiz_ang;
					}
					left = -TWOPI;
					right = TWOPI; 
					if (PeMacros.PE_SPHERE(e_sq))
					{
						shift = 0; convert = 0;
					}
					else
					{
						shift = 0; convert = 1;
					}

					part = new PeHorizon[1];
					if (part != null)
					{
						part[0] = new PeHorizon();
						part[0].nump = 1;
						part[0].kind = 1;
						part[0].inclusive = 0;
						part[0].replicate = 0;
						part[0].size = (int)(5);
						part[0].coord = new double[part[0].size, 2];
						if (part[0].coord != null)
						{
							part[0].coord[0, 0] = left;
							part[0].coord[0, 1] = t;
							part[0].coord[1, 0] = left;
							part[0].coord[1, 1] = s;
							part[0].coord[2, 0] = right;
							part[0].coord[2, 1] = s;
							part[0].coord[3, 0] = right;
							part[0].coord[3, 1] = t;
							part[0].coord[4, 0] = left;
							part[0].coord[4, 1] = t;
							// This overrides the choice made above, so the band's latitudes always
							// pass through the conversion step and are never shifted.
							shift = 0; convert = 1;
						}
						else
							part = null;
					}
				}
				else if (PeMacros.PE_SPHERE(e_sq))
				{
					// Sphere: the circle around (alpha, beta) is used as built, with no conversion
					// or shift.
					part = PeHorizonGCSrtns.circleSetup(R,0.0, alpha, beta, horiz_ang, 0.25);
					shift = 0; convert = 0;
				}
				else
				{
					// Ellipsoid: the circle is centred at (clon_off, clat_off); its latitudes are
					// converted and its longitudes shifted.
					part = PeHorizonGCSrtns.circleSetup(R, 0.0, clon_off, clat_off, horiz_ang, 0.25);
					shift = 1; convert = 1;
				}

				// A null from circleSetup makes the whole call return null.
				if (part == null)
				{
					hrzn = null;
					return hrzn;
				}

				// At a polar lat0 only chi_to_phi is applied. Otherwise each latitude x becomes
				// 2·atan((tan(π/4 + x/2)/method)^(1/n)) − π/2 before chi_to_phi, which with method
				// = n = 1 gives back x. Points at ±π/2 are kept as they are.
				if (convert != 0)
				{
					if (PeMacros.PE_EQ(PeMacros.PE_ABS(lat0), PIOV2))
					{
						for (i=0; i<part[0].size; i++)
						{
							tan1 = part[0].coord[i, 1];
							tan2 = PeMath.chi_to_phi(e_sq, tan1);
							part[0].coord[i, 1] = tan2;
						}
					}
					else
					{
						for (i=0; i<part[0].size; i++)
						{
							estimate_clon = part[0].coord[i, 1];
							if (PeMacros.PE_EQ(PeMacros.PE_ABS(estimate_clon), PIOV2))
								tan2 = estimate_clon;
							else
							{
								tan1 = Math.Pow(Math.Tan(Math.PI/4.0 + estimate_clon/2.0)/method, 1.0/n_horiz_ang);
								estimate_clat = 2.0 * Math.Atan(tan1) - PIOV2;
								tan2 = PeMath.chi_to_phi(e_sq, estimate_clat);
							}
							part[0].coord[i, 1] = tan2;
						}
					}
				}
				// Each longitude x becomes x + delta(x)/n_horiz_ang − delta(x) + clon, minus left
				// in the first branch. With n_horiz_ang = 1 the ring is only moved.
				if (shift != 0)
				{
					// Circle does not reach a pole. left is 2π only when clon_opp is π and clon >
					// 0, and replicate follows clon_opp + clon − left: |value| < π/2 gives 3, a
					// negative value 1, otherwise 2. E.g. clon = 0.4 with clon_opp = π gives ≈
					// −2.742, so 1.
					if (PeMacros.PE_ABS(clat_off) <= PeMacros.PE_ABS(PIOV2 - horiz_ang))
					{
						left = 0.0;
						if (PeMacros.PE_EQ(clon_opp, Math.PI) && clon > 0.0)
							left = TWOPI;

						for (i=0; i<part[0].size; i++)
						{
							top = part[0].coord[i, 0];
							right = top + PeMath.delta(top)/n_horiz_ang - PeMath.delta(top);
							right = right + clon - left;
							part[0].coord[i, 0] = right;
						}
						right = clon_opp + clon - left;
						if (PeMacros.PE_ABS(right) < PIOV2)
							part[0].replicate = 3;
						else if (right < 0.0)
							part[0].replicate = 1;
						else
							part[0].replicate = 2;
					}
					else
					{
						for (i=0; i<part[0].size; i++)
						{
							top = part[0].coord[i, 0];
							right = top + PeMath.delta(top)/n_horiz_ang - PeMath.delta(top);
							right+= clon;
							part[0].coord[i, 0] = right;
						}

						// Circle covers a pole, so the ring is clipped at ±π. Scanning forward
						// from index 1, the first edge stepping from ≥ π to < π sets first, and a
						// point beyond π is moved onto x = π by linear interpolation along that
						// edge. The backward scan does the same at −π and sets last.
						if (PeMacros.PE_EQ(part[0].coord[0, 1], PIOV2))
						{
							top = PIOV2;
							i = 1;
							while (i<part[0].size-1)
							{
								left = part[0].coord[i, 0];
								right = part[0].coord[i+1, 0];
								if ((left >= Math.PI) && (right < Math.PI))
								{
									first = i;
									if (left > Math.PI)
									{
										tan1 = part[0].coord[i, 1];
										tan2 = part[0].coord[i+1, 1];
										// E.g. an edge from (3.2, 1.0) to (3.0, 1.2) has slope −1,
										// so the point moves to (π, ≈1.058).
										estimate_clon = (tan1 - tan2)/(left - right);
										part[0].coord[i, 0] = Math.PI;
										part[0].coord[i, 1] = estimate_clon*(Math.PI - right) + tan2;
									}
									break;
								}
								i++;
							}
							i = part[0].size - 2;
							while (i>0)
							{
								left = part[0].coord[i, 0];
								right = part[0].coord[i-1, 0];
								if ((left <= -Math.PI) && (right > -Math.PI))
								{
									last = i;
									if (left < -Math.PI)
									{
										tan1 = part[0].coord[i, 1];
										tan2 = part[0].coord[i-1, 1];
										estimate_clon = (tan2 - tan1)/(right - left);
										part[0].coord[i, 0] = -Math.PI;
										part[0].coord[i, 1] = estimate_clon*(-Math.PI - left) + tan1;
									}
									break;
								}
								i--;
							}
						}
						else
						{
							// This is the same clipping for a ring starting at the south pole: the
							// forward scan looks for −π and the backward scan for π.
							top = -PIOV2;
							i = 1;
							while (i<part[0].size-1)
							{
								left = part[0].coord[i, 0];
								right = part[0].coord[i+1, 0];
								if ((left <= -Math.PI)&&(right > -Math.PI))
								{
									first = i;
									if (left < -Math.PI)
									{
										tan1 = part[0].coord[i, 1];
										tan2 = part[0].coord[i+1, 1];
										estimate_clon = (tan2 - tan1)/(right - left);
										part[0].coord[i, 0] = -Math.PI;
										part[0].coord[i, 1] = estimate_clon*(-Math.PI - left) + tan1;
									}
									break;
								}
								i++;
							}
							i = part[0].size - 2;
							while (i>0)
							{
								left = part[0].coord[i, 0];
								right = part[0].coord[i-1, 0];
								if ((left >= Math.PI) && (right < Math.PI))
								{
									last = i;
									if (left > Math.PI)
									{
										tan1 = part[0].coord[i, 1];
										tan2 = part[0].coord[i-1, 1];
										estimate_clon = (tan1 - tan2)/(left - right);
										part[0].coord[i, 0] = Math.PI;
										part[0].coord[i, 1] = estimate_clon*(Math.PI - right) + tan2;
									}

									break;
								}
								
								i--;
							}
						}

						// The ring is rebuilt as a pole cap: a point at (x of first, top), the
						// kept points first..last, a point at (x of last, top), and a closing copy
						// of point 0. That gives last − first + 4 points, e.g. 12 for first 3 and
						// last 10.
						part[0].coord[0, 0] = part[0].coord[first, 0];
						part[0].coord[0, 1] = top;
						j = 1; i = first;
						while (i <= last)
						{
							part[0].coord[j, 0] = part[0].coord[i, 0];
							part[0].coord[j, 1] = part[0].coord[i, 1];
							j++; i++;
						}
						part[0].coord[j, 0] = part[0].coord[last, 0];
						part[0].coord[j, 1] = top;
						j++;
						part[0].coord[j, 0] = part[0].coord[0, 0];
						part[0].coord[j, 1] = top;
						part[0].size = last - first + 4;
						part[0].replicate = 3;
					}
				}

				// hrzn[0] receives a fresh copy of the main region. Every entry's nump is the
				// total count.
				k = 0;

				hrzn[k].nump = numHorizons;
				hrzn[k].kind = part[0].kind;
				hrzn[k].inclusive = part[0].inclusive;
				hrzn[k].replicate = part[0].replicate;
				hrzn[k].size = (int)part[0].size;
				hrzn[k].coord = new double[hrzn[k].size, 2];
				if (hrzn[k].coord != null)
				{
					
					for(i=0; i<hrzn[k].size; i++)
					{
						hrzn[k].coord[i, 0] = part[0].coord[i, 0];
						hrzn[k].coord[i, 1] = part[0].coord[i, 1];
					}

					part[0].coord = null;
					part = null;
				}
				else
				{
					part[0].coord = null;
					part = null;
					hrzn = null;
					return hrzn;
				}

				// Anti strip: a five-point rectangle centred on delta(clon + π) with half-width
				// limit, spanning all latitudes. The exception is a polar lat0, where |lon_0| is
				// cut off the bottom (lon_0·azi > 0) or the top. On the ellipsoid that edge goes
				// through the same method/chi_to_phi conversion.
				if (anti_strip != 0)
				{
					k++;
					alpha = PeMath.delta(clon + Math.PI);

					left = alpha - limit;
					right = alpha + limit;
					prod = left*right;
					bottom = 0.0 - PIOV2;
					top = 0.0 + PIOV2;
					if (PeMacros.PE_EQ(PeMacros.PE_ABS(lat0), PIOV2))
					{
						if (lon_0 * azi > 0)
						{
							top = 0.0 + PIOV2;
							bottom = 0.0 - PIOV2 + PeMacros.PE_ABS(lon_0);
							if (!PeMacros.PE_SPHERE(e_sq))
							{
								tan1 = Math.Pow(Math.Tan(Math.PI/4.0 + bottom/2.0)/method, (1.0/n_horiz_ang));
								bottom = PeMath.chi_to_phi(e_sq, 2.0 * Math.Atan(tan1) - PIOV2);
							}
						}
						else
						{
							top = 0.0 + PIOV2 - PeMacros.PE_ABS(lon_0);
							if (!PeMacros.PE_SPHERE(e_sq))
							{
								tan1 = Math.Pow(Math.Tan(Math.PI/4.0 + top/2.0)/method, (1.0/n_horiz_ang));
								top = PeMath.chi_to_phi(e_sq, 2.0 * Math.Atan(tan1) - PIOV2);
							}
							bottom = 0.0 - PIOV2;
						}
					}

					// replicate is 2 when both edges are positive, 1 when both are negative, and 3
					// when they straddle 0; e.g. edges 1.9894 and 2.0106 give 2.
					if (prod > 0.0)
						repl = left > 0.0 ? 2 : 1;
					else
					{
						repl = 3;
					}

					hrzn[k].nump = numHorizons;
					hrzn[k].kind = 1;
					hrzn[k].inclusive = 0;
					hrzn[k].replicate = repl;
					hrzn[k].size = (int)(5);
					hrzn[k].coord = new double[hrzn[k].size, 2];
					if (hrzn[k].coord != null)
					{
						hrzn[k].coord[0, 0] = left;
						hrzn[k].coord[0, 1] = bottom;
						hrzn[k].coord[1, 0] = left;
						hrzn[k].coord[1, 1] = top;
						hrzn[k].coord[2, 0] = right;
						hrzn[k].coord[2, 1] = top;
						hrzn[k].coord[3, 0] = right;
						hrzn[k].coord[3, 1] = bottom;
						hrzn[k].coord[4, 0] = left;
						hrzn[k].coord[4, 1] = bottom;
					}
					else
					{
						for (i=0; i<k-1; i++)
							hrzn[i].coord = null;
						hrzn = null;
						return hrzn;
					}
				}

				// Centre strip: a fixed half-width of 2e-7 around clon. It covers π/2 − |lon_0| up
				// to π/2 when lon_0·azi > 0, else −π/2 up to −π/2 + |lon_0|. E.g. lon_0 = 0.3
				// gives 1.2708 to π/2 before any ellipsoid conversion.
				if (center_strip != 0)
				{
					k++;
					left = clon - 0.000000200;
					right = clon + 0.000000200;
					if (lon_0*azi > 0)
					{
						top = PIOV2;
						bottom = PIOV2 - PeMacros.PE_ABS(lon_0);
						if (!PeMacros.PE_SPHERE(e_sq))
						{
							tan1 = Math.Pow(Math.Tan(Math.PI/4.0 + bottom/2.0)/method, (1.0/n_horiz_ang));
							bottom = PeMath.chi_to_phi(e_sq, 2.0 * Math.Atan(tan1) - PIOV2);
						}
					}
					else
					{
						top = -PIOV2 + PeMacros.PE_ABS(lon_0);
						if (!PeMacros.PE_SPHERE(e_sq))
						{
							tan1 = Math.Pow(Math.Tan(Math.PI/4.0 + top/2.0)/method, (1.0/n_horiz_ang));
							top = PeMath.chi_to_phi(e_sq, 2.0 * Math.Atan(tan1) - PIOV2);
						}
						bottom = 0.0 - PIOV2;
					}

					prod = left*right;
					if (prod > 0.0)
						repl = left > 0.0 ? 2 : 1;
					else
					{
						repl = 3;
					}

					hrzn[k].nump = numHorizons;
					hrzn[k].kind = 1;
					hrzn[k].inclusive = 0;
					hrzn[k].replicate = repl;
					hrzn[k].size = (int)(5);
					hrzn[k].coord = new double[hrzn[k].size, 2];
					if (hrzn[k].coord != null)
					{
						hrzn[k].coord[0, 0] = left;
						hrzn[k].coord[0, 1] = bottom;
						hrzn[k].coord[1, 0] = left;
						hrzn[k].coord[1, 1] = top;
						hrzn[k].coord[2, 0] = right;
						hrzn[k].coord[2, 1] = top;
						hrzn[k].coord[3, 0] = right;
						hrzn[k].coord[3, 1] = bottom;
						hrzn[k].coord[4, 0] = left;
						hrzn[k].coord[4, 1] = bottom;
					}
					else
					{
						for (i=0; i<k-1; i++)
							hrzn[i].coord = null;
						hrzn = null;
						return hrzn;
					}
				}

				// Polar cap: longitudes ±2π and a latitude band 2e-5 deep below ±π/2, all
				// multiplied by south_clat so its sign picks the pole. A negative south_clat also
				// swaps which x is left.
				if (south_clat != 0)
				{
					k++;
					left = -TWOPI * south_clat;
					right = TWOPI * south_clat;
					top = PIOV2 * south_clat;
					bottom = 1.5707763267948966 * south_clat;

					hrzn[k].nump = numHorizons;
					hrzn[k].kind = 1;
					hrzn[k].inclusive = 0;
					hrzn[k].replicate = 0;
					hrzn[k].size = (int)(5);
					hrzn[k].coord = new double[hrzn[k].size, 2];
					if (hrzn[k].coord != null)
					{
						hrzn[k].coord[0, 0] = left;
						hrzn[k].coord[0, 1] = bottom;
						hrzn[k].coord[1, 0] = left;
						hrzn[k].coord[1, 1] = top;
						hrzn[k].coord[2, 0] = right;
						hrzn[k].coord[2, 1] = top;
						hrzn[k].coord[3, 0] = right;
						hrzn[k].coord[3, 1] = bottom;
						hrzn[k].coord[4, 0] = left;
						hrzn[k].coord[4, 1] = bottom;
					}
					else
					{
						for (i=0; i<k-1; i++)
							hrzn[i].coord = null;
						hrzn = null;
						return hrzn;
					}
				}
			}
			return hrzn;
		}

		internal static PeHorizon[] horizonPCS(double[] sph, double[] parm)
		{
			PeHorizon[] hrzn = null;

			double a = sph[0];
			double e_sq = sph[1];
			double n = parm[11];
			double m = parm[3];
			double k0 = parm[5];
			double xsf = parm[12];
			double ysf = parm[13];
			double xyr = parm[14];
			double xoff = parm[0];
			double yoff = parm[1];

			int i;

			double[] sph2 = new double[2];
			double[] parm2 = new double[16];

			double[,] tmp = new double[1,2];
			double sinp;
			double tmpx, tmpy;
			double cosr, sinr;
			int full;

			// The outline is borrowed from the Lambert conformal conic horizon on a sphere with
			// eccentricity 0. Its radius is a on a sphere, else a·sqrt(1 − e_sq)/(1 − e_sq·sin²n)
			// with n = parm[11].
			sinp = Math.Sin(n);
			sph2[0] = PeMacros.PE_SPHERE(e_sq) ? a : a * Math.Sqrt(1.0 - e_sq)/(1.0 - e_sq * sinp * sinp);
			sph2[1] = 0;

			// parm2 slot 6 is ±π/2 by the sign of sin(m), slots 3 and 4 are both m, slot 5 is k0,
			// and the offsets are zero; the real offsets are added at the end.
			parm2[2] = 0.0;
			parm2[6] = Math.Sin(m) > 0.0 ? Math.PI / 2.0 : -Math.PI / 2.0;
			parm2[3] = m;
			parm2[4] = m;
			parm2[5] = k0;
			parm2[0] = 0.0;
			parm2[1] = 0.0;

			hrzn = PeHznLambertConformalConic.horizonPCS(sph2, parm2);
			if (hrzn == null)
				return hrzn;

			// Only hrzn[0] is transformed, and other entries are returned as built. Here each
			// point (x, y) becomes (−y, −x), e.g. (2, 5) becomes (−5, −2).
			int numpts = hrzn[0].size;
			for (i=0; i<numpts; i++)
			{
				tmpx = hrzn[0].coord[i, 0];
				hrzn[0].coord[i, 0] = hrzn[0].coord[i, 1] * -1.0;
				hrzn[0].coord[i, 1] = tmpx * -1.0;
			}
				
			// Scale by xsf and ysf, then rotate counter-clockwise by xyr; e.g. xyr = π/2 turns (1,
			// 0) into (0, 1).
			for (i=0; i<numpts; i++)
			{
				hrzn[0].coord[i, 0] *= xsf;
				hrzn[0].coord[i, 1] *= ysf;
			}

			cosr = Math.Cos(xyr);
			sinr = Math.Sin(xyr);

			for (i=0; i<numpts; ++i) 
			{
				tmpx = hrzn[0].coord[i, 0];
				tmpy = hrzn[0].coord[i, 1];
				hrzn[0].coord[i, 0] = cosr * tmpx - sinr * tmpy;
				hrzn[0].coord[i, 1] = sinr * tmpx + cosr * tmpy;
			}
			
			/* flip it if the x and y scale factors are of the same sign */
			if (xsf * ysf > 0.0) 
			{
				// The reversal goes through a temporary copy: points p0, p1, p2 become p2, p1, p0.
				tmp = new double[numpts, 2];
				
				if (tmp != null)
				{
					for (i=0, full=numpts-1; i<numpts; ++i, --full)
					{
						tmp[full, 0] = hrzn[0].coord[i, 0];
						tmp[full, 1] = hrzn[0].coord[i, 1];
					}

					for (i=0; i<numpts; i++)
					{
						hrzn[0].coord[i, 0] = tmp[i, 0];
						hrzn[0].coord[i, 1] = tmp[i, 1];
					}
				}
				tmp = null;
			}

			/* offset the horizon by the offset factors */
			for (i=0; i<numpts; i++)
			{
				hrzn[0].coord[i, 0] += xoff;
				hrzn[0].coord[i, 1] += yoff;
			}

			return hrzn;
		}

		/// <summary>
		/// Fills ten slots (0, 1, 3, 5, 7 and 10 to 14) and returns that count; other slots keep
		/// whatever they held.
		/// </summary>
		internal static int defaults(PeParameter[] parms)
		{
			parms[0] = PeParmList.getParameter(100001);
			parms[1] = PeParmList.getParameter(100002);
			parms[5] = PeParmList.getParameter(100003);

			parms[10] = PeParmList.getParameter(100012);
			parms[11] = PeParmList.getParameter(100022);
			parms[3] = PeParmList.getParameter(100027);
			parms[7] = PeParmList.getParameter(100004);

			parms[12] = PeParmList.getParameter(100037);
			parms[13] = PeParmList.getParameter(100038);
			parms[14] = PeParmList.getParameter(100039);

			return 10;
		}

		internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm)
		{
			double e_sq = sph[1];

			double azi_0 = parm[3];
			double lat_0 = parm[11];
			double lon_0 = parm[7];
			double phi;

			const double PIOV2 = Math.PI / 2.0;

			double sinAZI0, horiz_ang, right_pole;
			int north_geometry, south_geometry;
			int north_location, south_location;

			// A zero azimuth returns −1. The null assignment only clears the local parameter, so
			// the caller's object is left untouched.
			if (PeMacros.PE_ZERO(azi_0))
			{
				pcsinfo = null;
				return -1;
			}

			pcsinfo.is_horizon_edge_duplicated = false;
			pcsinfo.is_entire_world = false;

			sinAZI0 = Math.Sin(azi_0);
			// Same radius as horizonGCS, written as (179° + 46°·|azi|/(π/2)) − |azi|.
			horiz_ang = (179.0 + 46.0 * PeMacros.PE_ABS(azi_0)/PIOV2) * Math.PI / 180.0 - PeMacros.PE_ABS(azi_0);

			// On a sphere or at a polar lat0, convexity is true at |azi| = π/2, false when |sin
			// azi| > 0.5, true for lon_0 ≥ 0, and for negative lon_0 only while |lon_0| +
			// horiz_ang < π. Other ellipsoid cases need |sin azi| ≤ 0.5 and lon_0 = 0.
			if (PeMacros.PE_SPHERE(e_sq) || PeMacros.PE_EQ(PeMacros.PE_ABS(lat_0), PIOV2))
			{
				if (PeMacros.PE_EQ(PeMacros.PE_ABS(azi_0), PIOV2))
					pcsinfo.is_horizon_convex_hull = true;
				else if (PeMacros.PE_ABS(sinAZI0) > 0.5)
					pcsinfo.is_horizon_convex_hull = false;
				else if (PeMacros.PE_ZERO(lon_0))
					pcsinfo.is_horizon_convex_hull = true;
				else if (lon_0 > 0)
					pcsinfo.is_horizon_convex_hull = true;
				else
					pcsinfo.is_horizon_convex_hull = (PeMacros.PE_ABS(lon_0) + horiz_ang < Math.PI ? true: false);
			}
			else
				pcsinfo.is_horizon_convex_hull = (PeMacros.PE_ABS(sinAZI0) <= 0.5 && PeMacros.PE_ZERO(lon_0)) ? true: false;

			// Pole codes are a location of 0, 1 or 2 and a geometry of 0 or 1, worked out as north
			// first. With lon_0 = 0 the south pole gets 0/0, and the north location is 2 at |azi|
			// = π/2, else 1.
			if (PeMacros.PE_ZERO(lon_0))
			{
				if (PeMacros.PE_EQ(PeMacros.PE_ABS(azi_0), PIOV2))
				{
					north_location = 2;               					
					north_geometry = 1;
					south_location = 0;
					south_geometry = 0;
				}
				else
				{
					north_location = 1;               					
					north_geometry = 1;
					south_location = 0;
					south_geometry = 0;
				}
			}
			else
			{
				// right_pole = π − horiz_ang bounds the south tests, while the north tests use
				// horiz_ang; e.g. azi = π/4 gives 0.402 and 2.740. Equality gives location 1, and
				// being inside the limit (below horiz_ang for north, above right_pole for south)
				// gives 2. Otherwise both codes are 0.
				right_pole = Math.PI - horiz_ang;

				if (PeMacros.PE_EQ(PeMacros.PE_ABS(lat_0), PIOV2))
				{
					if (PeMacros.PE_EQ(PeMacros.PE_ABS(azi_0), PIOV2))
					{
						north_geometry = 1;
						south_geometry = 1;

						if (PeMacros.PE_EQ(PeMacros.PE_ABS(lon_0), horiz_ang))
							north_location = 1;
						else if (PeMacros.PE_ABS(lon_0) < horiz_ang)
							north_location = 2;
						else
						{
							north_location = 0;
							north_geometry = 0;
						}

						if (PeMacros.PE_EQ(PeMacros.PE_ABS(lon_0), right_pole))
							south_location = 1;
						else if (PeMacros.PE_ABS(lon_0) > right_pole)
							south_location = 2;
						else
						{
							south_location = 0;
							south_geometry = 0;
						}
					}
					else if (lon_0 > 0)
					{
						north_location = 0;
						north_geometry = 0;

						south_geometry = 1;

						if (PeMacros.PE_EQ(PeMacros.PE_ABS(lon_0), right_pole))
							south_location = 1;
						else if (PeMacros.PE_ABS(lon_0) > right_pole)
							south_location = 2;
						else
						{
							south_location = 0;
							south_geometry = 0;
						}
					}
					else
					{
						north_geometry = 1;

						if (PeMacros.PE_EQ(PeMacros.PE_ABS(lon_0), horiz_ang))
							north_location = 1;
						else if (PeMacros.PE_ABS(lon_0) < horiz_ang)
							north_location = 2;
						else
						{
							north_location = 0;
							north_geometry = 0;
						}

						south_location = 0;
						south_geometry = 0;
					}
				}
				else
				{
					// A non-polar lat0 gives only location 1 or 0. North needs lon_0 ≤ 0 and
					// |lon_0| ≤ horiz_ang; south needs |lon_0| ≥ right_pole.
					if ((lon_0 > 0) || (PeMacros.PE_ABS(lon_0) > horiz_ang))
					{
						north_location = 0;
						north_geometry = 0;
					}
					else
					{
						north_location = 1;
						north_geometry = 1;
					}

					if (PeMacros.PE_ABS(lon_0) >= right_pole)
					{
						south_location = 1;
						south_geometry = 1;
					}
					else
					{
						south_location = 0;
						south_geometry = 0;
					}

				}
			}


			// A negative azimuth swaps the north and south results, using phi as a temporary.
			if (azi_0 < 0.0)
			{
				phi = south_location;
				south_location = north_location;
				north_location = (int)phi;
				phi = south_geometry;
				south_geometry = north_geometry;
				north_geometry = (int)phi;
			}

			pcsinfo.north_pole_location = north_location;
			pcsinfo.north_pole_geometry = north_geometry;
			pcsinfo.south_pole_location = south_location;
			pcsinfo.south_pole_geometry = south_geometry;

			lon_0 = parm[7]; 
			double xsf = parm[12];
			double ysf = parm[13];
			double xyr = parm[14];
			// The central meridian counts as vertical only for xsf = −1, ysf = 1, xyr = π/2 and
			// lon_0 = 0.
			if (PeMacros.PE_EQ(xsf, -1.0) && PeMacros.PE_EQ(ysf, 1.0) && PeMacros.PE_EQ(xyr, PIOV2) && PeMacros.PE_ZERO(lon_0))
				pcsinfo.is_central_meridian_vertical = true;
			else
				pcsinfo.is_central_meridian_vertical = false;

			// Unlike the Aitoff set, the central meridian here is parm[10] divided by ang.
			pcsinfo.central_meridian = parm[10]/ang;

			return 0;
		}

		internal static PeHorzListEntry vector = new PeHorzListEntry(
			43039, 
			new PeHorizonFunction(horizonGCS), 
			new PeHorizonFunction(horizonPCS), 
			null, null, 
			new PePCSDefaultsFunction(defaults), 
			new PePCSInfoFunction(pcsinfo)
			);
	}
}
