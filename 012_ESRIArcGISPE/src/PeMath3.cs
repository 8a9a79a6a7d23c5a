using System;
namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// This is a C# implemetation of PCS_math3 library code.
	/// </summary>
	class PeMath3
	{

		public PeMath3()
		{
		}


		internal const int PE_AUX_FILL    = 0;
		internal const int PE_PHI_TO_AUX  = 1;
		internal const int PE_AUX_TO_PHI  = 2;
		internal const int PE_AUX_BOTH    = 3;

		internal const int PE_AUXLAT_CONST_MAX  = 18;

		//   Computes the coeffecients needed for the trigonometric expansion
		//   used in the latitude conversions.  e2 is the eccentricity squared. 
		//   the double array const_array recieves the computed values.
		//   dir indicates which auxlat function the coefficients will be computed for
		//   and should be one of the following:
		//       PE_AUX_FILL          Fill empty slots in the array.  Requires const_array to 
		//                            already have been previously populated to work
		//       PE_PHI_TO_AUX        coeffecients for phi to beta ( authalic )
		//       PE_AUX_TO_PHI        coeffecients for beta ( authalic )  to phi
		//       PE_AUX_BOTH          coeffecients for both phi/beta and beta/phi 

		internal static void beta_authalic_constants(double e2, double[] const_array, int dir)
		{
			// The series branch is used only below this e2 threshold; at or above it the
			// converters iterate or use closed forms instead, so the same threshold must appear in
			// every converter that reads this array.
			if (dir == PE_AUX_FILL || e2 < 0.006884661117170036)
			{
				double e2_2 = e2 * e2;
				double e2_3 = e2 * e2_2;
				double e2_4 = e2 * e2_3;
				double e2_5 = e2 * e2_4;
				double e2_6 = e2 * e2_5;
				double e2_7 = e2 * e2_6;

				double aux1, aux2, aux3, aux4, aux5, aux6, aux7;
				// coefficients for both forward and inverse histrectification
				if ( dir == PE_AUX_FILL || (dir & PE_PHI_TO_AUX) > 0 )
				{
					aux1 = -( e2 * (1.0/3.0) + e2_2 * 0.17222222222222222 + e2_3 * 0.10535714285714286 + e2_4 * 0.0707853835978836 + e2_5 * 0.05055507121479344 + e2_6 * 0.03771903131774164 + e2_7 * 0.028103213345957733);
					aux2 = 				  e2_2 * 0.04722222222222222 + e2_3 * 0.048412698412698414 + e2_4 * 0.042421186067019404 + e2_5 * 0.035980005077227296 + e2_6 * 0.03039299050403961 + e2_7 * 0.025106317130422894;
					aux3 = -(				 				 			  e2_3 * 0.008443562610229277 + e2_4 * 0.01291280864197531 + e2_5 * 0.014628686000213779 + e2_6 * 0.01489322667318148 + e2_7 * 0.014527660868321003);
					aux4 = 														                                            e2_4 * 0.0016553681657848324 + e2_5 * 0.0033618760354871464 + e2_6 * 0.004659863128861145 + e2_7 * 0.005820225528806878;
					aux5 = -(			                                                                                     								e2_5 * 0.0003413182753460531 + e2_6 * 0.0008638920327908423 + e2_7 * 0.0015590726488279858);
					aux6 = 							 																						  						   e2_6 * 7.268428032179134e-05 + e2_7 * 0.0002517739959249549;
					aux7 = -( 					 																							  								  				e2_7 * 1.8601548066063426e-05);
					
					// Folds the multiple-angle series sum of aux_k*sin(2k*phi) into sin(2phi)
					// times a polynomial in cos(2phi), so the converters can evaluate it with one
					// sine, one cosine and a Horner chain over slots 0..6.
					const_array[0] = aux1 - aux3 + aux5 - aux7;
					const_array[1] = 2.0 * aux2 - 4.0 * aux4 + 6.0 * aux6;
					const_array[2] = 4.0 * aux3 - 12.0 * aux5 + 24.0 * aux7;
					const_array[3] = 8.0 * aux4 - 32.0 * aux6;
					const_array[4] = 16.0 * aux5 - 80.0 * aux7;
					const_array[5] = 32.0 * aux6;
					const_array[6] = 64.0 * aux7;
				}

				if ( dir == PE_AUX_FILL || (dir & PE_AUX_TO_PHI) > 0 )
				{
					aux1 = ( e2 * 0.3333333333333333 + e2_2 * 0.17222222222222222 + e2_3 * 0.10257936507936508 + e2_4 * 0.06635196208112874 + e2_5 * 0.04550307973919085 + e2_6 * 0.032662094794535274 + e2_7 * 0.023353554499824156);
					aux2 = 				e2_2 * 0.06388888888888888 + e2_3 * 0.0664021164021164 + e2_4 * 0.056375110229276895 + e2_5 * 0.045167849126182456 + e2_6 * 0.035538758108471236 + e2_7 * 0.0285767683103097;
					aux3 = 				 		 			  e2_3 * 0.01677689594356261 + e2_4 * 0.02621307319223986 + e2_5 * 0.029027109721554166 + e2_6 * 0.028071918829056176 + e2_7 * 0.025466293397593;
					aux4 = 														   e2_4 * 0.005009093915343916 + e2_5 * 0.01044691291219069 + e2_6 * 0.01428374584765127 + e2_7 * 0.01594339011978452;
					aux5 = 							 																 e2_5 * 0.00160390278445834 + e2_6 * 0.0041840877223648385 + e2_7 * 0.006955425443924856;
					aux6 = 							 																						   e2_6 * 0.0005366632882822808 + e2_7 * 0.001649183676844336;
					aux7 = 							 																						  				e2_7 * 0.0001878436562308182;

					// Slots 7..13 hold the inverse series in the same folded form; the converters
					// that map back to phi start reading at index 7.
					const_array[7]  = aux1 - aux3 + aux5 - aux7;
					const_array[8]  = 2.0 * aux2 - 4.0 * aux4 + 6.0 * aux6;
					const_array[9]  = 4.0 * aux3 - 12.0 * aux5 + 24.0 * aux7;
					const_array[10] = 8.0 * aux4 - 32.0 * aux6;
					const_array[11] = 16.0 * aux5 - 80.0 * aux7;
					const_array[12] = 32.0 * aux6;
					const_array[13] = 64.0 * aux7;
				}
			}
			//   for high eccentricity, store some extra values for use in iteration
			if ( dir == PE_AUX_FILL || e2 >= 0.006884661117170036 ) 
			{
				double e;
				e = Math.Sqrt( e2 );
				// Layout of slots 14..17 is read by phi_to_beta_wconst (14..16) and
				// beta_to_phi_wconst (14..17); e must be below 1 or the log and 1/(1-e2) terms are
				// undefined.
				const_array[14] = e;
				const_array[15] = 2.0 * e;
				// The value of qs at the pole, used to scale q into the asin argument; for e near
				// 0 the log term divides by a tiny 2e and loses precision, which is one reason
				// small e2 takes the series path.
				const_array[16] = 1.0 / (1.0 - e2) - Math.Log((1.0 - e) / (1.0 + e)) / (2.0 * e);
				const_array[17] = (1.0 - e2) / 2.0;
			}
		}

		//   Computes the coeffectients needed for the trigonometric expansion
		//   used in the latitude conversions.  e2 is the eccentricity squared. 
		//    the double array const_array recieves the computed values.
		//    dir indicates which auxlat function the coefficients will be computed for
		//    and should be one of the following:
		//       PE_AUX_FILL          Fill empty slots in the array.  Requires const_array to 
		//                            already have been previously populated to work
		//       PE_PHI_TO_AUX        coeffecients for phi to chi  (conformal)
		//       PE_AUX_TO_PHI        coeffecients for chi  (conformal) to phi
		//       PE_AUX_BOTH          coeffecients for both phi/chi and chi/phi

		internal static void chi_conformal_constants(double e2, double[] const_array, int dir)
		{
			if (dir == PE_AUX_FILL || e2 < 0.006884661117170036)
			{
				double e2_2 = e2 * e2;
				double e2_3 = e2 * e2_2;
				double e2_4 = e2 * e2_3;
				double e2_5 = e2 * e2_4;
				double e2_6 = e2 * e2_5;
				double e2_7 = e2 * e2_6;
			
				double aux1, aux2, aux3, aux4, aux5, aux6, aux7;

				// coefficients for both forward and inverse histrectification
				if ( dir == PE_AUX_FILL || (dir & PE_PHI_TO_AUX) > 0 )
				{
					aux1 = -( e2 * 0.5 + e2_2 * 0.20833333333333334 + e2_3 * 0.09375 + e2_4 * 0.04878472222222222 + e2_5 * 0.029166666666666667 + e2_6 * 0.019389054232804234 + e2_7 * 0.013882559317129629);
					aux2 = 				  e2_2 * 0.10416666666666667 + e2_3 * 0.0875 + e2_4 * 0.06050347222222222 + e2_5 * 0.04151785714285714 + e2_6 * 0.029589585400132276 + e2_7 * 0.022036675347222222;
					aux3 = -(				 				 			  e2_3 * 0.027083333333333334 + e2_4 * 0.03430059523809524 + e2_5 * 0.031491815476190475 + e2_6 * 0.026343591545414463 + e2_7 * 0.021568967358355378);
					aux4 = 														                                            e2_4 * 0.007669890873015873 + e2_5 * 0.012996031746031747 + e2_6 * 0.01480513530643739 + e2_7 * 0.01454454953803912;
					aux5 = -(			                                                                                     								e2_5 * 0.002275545634920635 + e2_6 * 0.004830845032667949 + e2_7 * 0.006558395368616723);
					aux6 = 							 																						  						   e2_6 * 0.0006957236677288761 + e2_7 * 0.0017751930024065441;
					aux7 = -( 					 																							  								  				e2_7 * 0.0002173240893944019);
					
					const_array[0] = aux1 - aux3 + aux5 - aux7;
					const_array[1] = 2.0 * aux2 - 4.0 * aux4 + 6.0 * aux6;
					const_array[2] = 4.0 * aux3 - 12.0 * aux5 + 24.0 * aux7;
					const_array[3] = 8.0 * aux4 - 32.0 * aux6;
					const_array[4] = 16.0 * aux5 - 80.0 * aux7;
					const_array[5] = 32.0 * aux6;
					const_array[6] = 64.0 * aux7;
				}

				if ( dir == PE_AUX_FILL || (dir & PE_AUX_TO_PHI) > 0 )
				{
					aux1 = ( e2 * 0.5 + e2_2 * 0.20833333333333334 + e2_3 * 0.08333333333333333 + e2_4 * 0.03611111111111111 + e2_5 * 0.01875 + e2_6 * 0.011956018518518519 + e2_7 * 0.008863673941798942);
					aux2 = 				e2_2 * 0.14583333333333334 + e2_3 * 0.12083333333333333 + e2_4 * 0.07039930555555556 + e2_5 * 0.03616071428571429 + e2_6 * 0.01839451058201058 + e2_7 * 0.010171130952380952;
					aux3 = 				 		 			  e2_3 * 0.058333333333333334 + e2_4 * 0.07232142857142858 + e2_5 * 0.05634300595238095 + e2_6 * 0.03553257964065256 + e2_7 * 0.02023554618606702;
					aux4 = 														   e2_4 * 0.026531498015873015 + e2_5 * 0.04379960317460317 + e2_6 * 0.042921179177689596 + e2_7 * 0.03255384637546096;
					aux5 = 							 																 e2_5 * 0.012940228174603175 + e2_6 * 0.026681043445366363 + e2_7 * 0.03155651254609588;
					aux6 = 							 																				         e2_6 * 0.006594547909652076 + e2_7 * 0.016307526867422702;
					aux7 = 																						  				e2_7 * 0.003463473736911237;

					const_array[7] = aux1 - aux3 + aux5 - aux7;
					const_array[8] = 2.0 * aux2 - 4.0 * aux4 + 6.0 * aux6;
					const_array[9] = 4.0 * aux3 - 12.0 * aux5 + 24.0 * aux7;
					const_array[10] = 8.0 * aux4 - 32.0 * aux6;
					const_array[11] = 16.0 * aux5 - 80.0 * aux7;
					const_array[12] = 32.0 * aux6;
					const_array[13] = 64.0 * aux7;
				}
			}
			//   for high eccentricity, store some extra values for use in iteration
			if ( dir == PE_AUX_FILL || e2 >= 0.006884661117170036 ) 
			{
				// Slot 14 is e and slot 15 is e/2, the exponent in the conformal formula;
				// phi_to_chi_wconst and chi_to_phi_wconst read exactly these two slots.
				const_array[14] = Math.Sqrt( e2 );
				const_array[15] = const_array[14] / 2.0;
			}
		}

		//   Computes the coeffectients needed for the trigonometric expansion
		//   used in the latitude conversions.  e2 is the eccentricity squared. 
		//    the double array const_array recieves the computed values.
		//    dir indicates which auxlat function the coefficients will be computed for
		//    and should be one of the following:
		//       PE_AUX_FILL          Fill empty slots in the array.  Requires const_array to 
		//                            already have been previously populated to work
		//       PE_PHI_TO_AUX        coeffecients for phi to mu (rectifying)
		//       PE_AUX_TO_PHI        coeffecients for mu (rectifying) to phi
		//       PE_AUX_BOTH          coeffecients for both phi/mu and mu/phi

		internal static void mu_rectifying_constants(double e2, double[] const_array, int dir)
		{
			if (dir == PE_AUX_FILL || e2 < 0.006884661117170036)
			{
				double aux1=0.0, aux2=0.0, aux3=0.0, aux4=0.0, aux5=0.0, aux6=0.0, aux7=0.0;

				// Series in the third-flattening-like parameter t = (1-n)/(1+n) with n =
				// sqrt(1-e2), which converges faster than a series in e2; e.g. e2 = 0.0066944
				// gives n about 0.99665 and t about 0.00168.
				double n = Math.Sqrt(1.0 - e2);
				double t = (1.0 - n) / (1.0 + n);
				
				double t2 = t * t;
				double t3 = t * t2;
				double t4 = t * t3;
				double t5 = t * t4;
				double t6 = t * t5;
				double t7 = t * t6;

				// coefficients for both forward and inverse histrectification
				if ( dir == PE_AUX_FILL || (dir & PE_PHI_TO_AUX) > 0 )
				{
					aux1 = -(1.5 * t - 9.0/16.0 * t3 + 3.0/32.0 * t5 - 0.02783203125 * t7);
					aux2 = 0.9375 * t2 - 0.46875 * t4 + 0.06591796875 * t6;
					aux3 = -(0.72916666666666666 * t3 - 0.41015625 * t5 + 0.05126953125 * t7);
					aux4 = 0.615234375 * t4 - 0.369140625 * t6;
					aux5 = -(0.54140625 * t5 - 0.33837890625 * t7);
					aux6 = 0.48876953125 * t6;
					aux7 = -(0.44886997767857145 * t7);
									
					const_array[0] = aux1 - aux3 + aux5 - aux7;
					const_array[1] = 2.0 * aux2 - 4.0 * aux4 + 6.0 * aux6;
					const_array[2] = 4.0 * aux3 - 12.0 * aux5 + 24.0 * aux7;
					const_array[3] = 8.0 * aux4 - 32.0 * aux6;
					const_array[4] = 16.0 * aux5 - 80.0 * aux7;
					const_array[5] = 32.0 * aux6;
					const_array[6] = 64.0 * aux7;
				}

				if ( dir == PE_AUX_FILL || (dir & PE_AUX_TO_PHI) > 0 )
				{
					aux1 = 1.5 * t - 27.0/32.0 * t3 + 269.0/512.0 * t5 - 6607.0/24576.0 * t7;
					aux2 = 1.3125 * t2 - 55.0/32.0 * t4 + 6759.0/4096.0 * t6;
					aux3 = 1.5729166666666667 * t3 - 3.2578125 * t5 + 4.295068359375 * t7;
					aux4 = 2.142578125 * t4 - 6.071484375 * t6;
					aux5 = 3.129296875 * t5 - 11.249837239583334 * t7;
					aux6 = 4.775276692708333 * t6;
					aux7 = 7.958636765252976 * t7;

					const_array[7] = aux1 - aux3 + aux5 - aux7;
					const_array[8] = 2.0 * aux2 - 4.0 * aux4 + 6.0 * aux6;
					const_array[9] = 4.0 * aux3 - 12.0 * aux5 + 24.0 * aux7;
					const_array[10] = 8.0 * aux4 - 32.0 * aux6;
					const_array[11] = 16.0 * aux5 - 80.0 * aux7;
					const_array[12] = 32.0 * aux6;
					const_array[13] = 64.0 * aux7;
				}
			}
			//   for high eccentricity, store some extra values for use in iteration
			if ( dir == PE_AUX_FILL || e2 >= 0.006884661117170036 ) 
			{
				// Slot 14 is e2/2, slot 15 the complete elliptic integral used to normalise to a
				// quarter meridian, slot 16 is 1-e2; phi_to_mu_wconst reads 14..15 and
				// mu_to_phi_wconst reads 14..16.
				const_array[14] = e2 / 2.0;
				const_array[15] = PeMath2.ellint2(e2);
				const_array[16] = 1.0 - e2;
			}
		}

		//   Function to convert between geodetic latitude and the authalic latitude
		//   where e2 is the eccentricity squared and phi is the geodetic latitude
		//   to be converted.  preset_array must be a 18 element array of correct
		//   trig series coefficients and extra values as computed by beta_authalic_constants().
		//   
		internal static double phi_to_beta_wconst(double e2, double phi, double [] const_array)
		{
			int i;
			double sarg, cosarg;
			double c0, c1, c2, c3, c4, c5, c6;
			double p, t, qs;

			// Spherical model, equator and poles map to themselves, which also keeps the log and
			// asin below away from their singular arguments.
			if (PeMacros.PE_SPHERE(e2) || phi == 0.0 || PeMacros.PE_EQ(PeMacros.PE_ABS(phi), Math.PI/2.0))
				return phi;

			if (e2 < 0.006884661117170036)
			{
				i = 0;
				sarg = Math.Sin(2.0 * phi);
				cosarg = Math.Cos(2.0 * phi);
				
				c0 =		const_array[i++];
				c1 =		const_array[i++];
				c2 =		const_array[i++];
				c3 =		const_array[i++];
				c4 =		const_array[i++];
				c5 = 		const_array[i++];
				c6 = 		const_array[i++];
				
				return phi + sarg * (c0 + cosarg * (c1 + cosarg * (c2 + cosarg * (c3 + cosarg * (c4 + cosarg * (c5 + cosarg * c6))))));
			}
			else
			{
				double ka0, ka1, kpone;
				
				ka0 = const_array[14];
				ka1 = const_array[15];
				kpone = const_array[16];
				p = Math.Sin(phi);
				t = ka0 * p;
				
				qs = p/(1.0 - t*t) - Math.Log((1.0 - t) / (1.0 + t)) / ka1;
				t = qs / kpone;
				// Rounding can push qs/kpone a hair past plus or minus 1 near the poles; clamping
				// keeps Math.Asin from returning NaN.
				t = PeMacros.PE_ABS(t) <= 1.0 ? t : t > 0.0 ? 1.0 : -1.0;
				
				return Math.Asin(t);
			}

		}


		//  Function to convert from authalic latitude to geodetic latitude.
		//   Submit the eccentricity squared of the reference elliposid to e2,
		//   the latitude to convert in beta, along with an initialized const_array.
		//
		internal static double beta_to_phi_wconst(double e2, double beta, double [] const_array)
		{
			int i;
			int acnt;
			double  sarg, cosarg;
			double  c0, c1, c2, c3, c4, c5, c6;
			double den, p, g, h;
			int cnt = 0;

			if (PeMacros.PE_SPHERE(e2) || beta == 0.0 || PeMacros.PE_EQ(PeMacros.PE_ABS(beta), Math.PI/2.0))
				return beta;

			if (e2 < 0.006884661117170036)
			{
				sarg = Math.Sin(2.0 * beta);
				cosarg = Math.Cos(2.0 * beta);
				i = 7;
				
				c0 =		const_array[i++];
				c1 =		const_array[i++];
				c2 =		const_array[i++];
				c3 =		const_array[i++];
				c4 =		const_array[i++];
				c5 = 		const_array[i++];
				c6 = 		const_array[i++];
				
				return beta + sarg * (c0 + cosarg * (c1 + cosarg * (c2 + cosarg * (c3 + cosarg * (c4 + cosarg * (c5 + cosarg * c6))))));
			}
			else
			{
				double ka0, ka1, kpone, ka2;

				ka0 = const_array[14];
				ka1 = const_array[15];
				kpone = const_array[16];
				ka2 = const_array[17];

				den = Math.Sin(beta);
				p = kpone * den;
				
				const int max_iter = 500;
				double work = Math.PI;
				double dphi;

				// Starting guess is asin(q/2 * (1-e2)), the first-order inverse, which puts the
				// fixed-point update near the root from the first step.
				g = Math.Asin(p * ka2);
				acnt = 0;
				bool isok = true;
				while (isok && acnt < max_iter)
				{
					double itmp = Math.Sin(g);
					double temp = ka0 * itmp;
					double dentmp = 1.0 - e2 * itmp * itmp;
					// One step of the standard iterative inverse for authalic latitude: h corrects
					// g by the residual in q scaled by its derivative.
					h = g + 0.5 * dentmp * dentmp / Math.Cos(g) * (p - itmp / dentmp + Math.Log((1.0 - temp) / (1.0 + temp)) / ka1);
					dphi = h - g;
					acnt++;
					if (PeMacros.PE_EQ(h, g))
					{
						isok = false;
					}
					else if (PeMacros.PE_ZERO(work + dphi))
					{
						cnt++;
						// After more than five consecutive oscillations the loop stops and takes
						// the midpoint of the two values it is bouncing between.
						if (cnt > 5)
						{
							isok = false;
							h = (g + h) / 2.0;
						}
					}
					else
					{
						cnt = 0;			 // reset our strike counter
					}
					g = h;
					work = dphi;
				}
				// Wraps the result back into the range of asin in case the iteration drifted past
				// plus or minus pi/2.
				g = Math.Asin(Math.Sin(g));
				return g;
			}
		}

		//   Function to convert between geodetic latitude and the conformal latitude
		//   where e2 is the eccentricity squared and phi is the geodetic latitude
		//   to be converted.  preset_array must be a 16 element array of correct
		//   trig series coefficients and extra values as computed by chi_conformal_constants().
		//   
		internal static double phi_to_chi_wconst(double e2, double phi, double [] const_array)
		{
			int i;
			double sarg, cosarg;
			double c0, c1, c2, c3, c4, c5, c6;
			double p, phi2;

			if (PeMacros.PE_SPHERE(e2) || phi == 0.0 || PeMacros.PE_EQ(PeMacros.PE_ABS(phi), Math.PI/2.0))
				return phi;

			if (e2 < 0.006884661117170036)
			{
				i = 0;
				sarg = Math.Sin(2.0 * phi);
				cosarg = Math.Cos(2.0 * phi);
				
				c0 =		const_array[i++];
				c1 =		const_array[i++];
				c2 =		const_array[i++];
				c3 =		const_array[i++];
				c4 =		const_array[i++];
				c5 = 		const_array[i++];
				c6 = 		const_array[i++];
				
				return phi + sarg * (c0 + cosarg * (c1 + cosarg * (c2 + cosarg * (c3 + cosarg * (c4 + cosarg * (c5 + cosarg * c6))))));
			}
			else
			{
				// Always false here because the same cases already returned at the top of the
				// method.
				if (phi == 0.0 || PeMacros.PE_EQ(PeMacros.PE_ABS(phi), Math.PI/2.0) )
				{
					phi2 = phi;
				}
				else
				{
					double ka0, ka1;

					ka0 =  const_array[14];
					ka1 = const_array[15];

					p = ka0 * Math.Sin(phi);
					// Closed-form conformal latitude: chi = 2*atan(tan(pi/4+phi/2) * ((1-e sin
					// phi)/(1+e sin phi))^(e/2)) - pi/2.
					phi2 = Math.Tan(Math.PI/4.0 + phi / 2.0) * 
						   Math.Pow((1.0 - p) / (1.0 + p), ka1);
					phi2 = 2.0 * Math.Atan(phi2) - Math.PI/2.0;
				}

				return phi2;
			}
		}
                     


		//   Function to convert from conformal latitude to geodetic latitude.
		//   Submit the eccentricity squared of the reference elliposid to e2,
		//   the latitude to convert in chi, along with an initialized const_array.
		//
		internal static double chi_to_phi_wconst(double e2, double chi, double [] const_array)
		{
			int i;
			int acnt;
			double  sarg, cosarg;
			double  c0, c1, c2, c3, c4, c5, c6;
			double p, g, h;

			if (PeMacros.PE_SPHERE(e2) || chi == 0.0 || PeMacros.PE_EQ(PeMacros.PE_ABS(chi), Math.PI/2.0))
				return chi;

			if (e2 < 0.006884661117170036)
			{
				sarg = Math.Sin(2.0 * chi);
				cosarg = Math.Cos(2.0 * chi);
				i = 7;
				
				c0 =		const_array[i++];
				c1 =		const_array[i++];
				c2 =		const_array[i++];
				c3 =		const_array[i++];
				c4 =		const_array[i++];
				c5 = 		const_array[i++];
				c6 = 		const_array[i++];
				
				return chi + sarg * (c0 + cosarg * (c1 + cosarg * (c2 + cosarg * (c3 + cosarg * (c4 + cosarg * (c5 + cosarg * c6))))));
			}
			else
			{
				double ka0, ka1, a;

				ka0 = const_array[14];
				ka1 = const_array[15];

				a = Math.Tan(Math.PI/4.0 + chi / 2.0);
				// Fixed-point iteration starting from phi = chi, inverting the closed form above;
				// capped at max_iter passes so non-convergence still returns the last value.
				p = chi;
				
				const int max_iter = 30000;
				acnt = 0;
				bool isok = true;
				while (isok)
				{
					double rarg = ka0 * Math.Sin(p);
				
					h = a * Math.Pow((1.0 + rarg) / (1.0 - rarg), ka1);
					g = 2.0 * Math.Atan(h) - Math.PI/2.0;
					acnt++;
				
					if (PeMacros.PE_EQ(g, p) || acnt > max_iter )
						isok = false;
				
					p = g;
				}
				return p;
			}

		}


		//   Function to convert between geodetic latitude and the meridional latitude (mu)
		//   where e2 is the eccentricity squared and phi is the geodetic latitude
		//   to be converted.  preset_array must be a 17 element array of correct
		//   trig series coefficients and extra values as computed by mu_rectifying_constants().
		//   
		internal static double phi_to_mu_wconst(double e2, double phi, double [] const_array)
		{
			int i;
			double sarg, cosarg;
			double c0, c1, c2, c3, c4, c5, c6;
			double p, td;

			if (PeMacros.PE_SPHERE(e2) || phi == 0.0 || PeMacros.PE_EQ(PeMacros.PE_ABS(phi), Math.PI/2.0))
				return phi;

			if (e2 < 0.006884661117170036)
			{
				i = 0;
				sarg = Math.Sin(2.0 * phi);
				cosarg = Math.Cos(2.0 * phi);
				
				c0 =		const_array[i++];
				c1 =		const_array[i++];
				c2 =		const_array[i++];
				c3 =		const_array[i++];
				c4 =		const_array[i++];
				c5 = 		const_array[i++];
				c6 = 		const_array[i++];
				
				return phi + sarg * (c0 + cosarg * (c1 + cosarg * (c2 + cosarg * (c3 + cosarg * (c4 + cosarg * (c5 + cosarg * c6))))));
			}
			else
			{
				double ka0, ka1;
				ka0 = const_array[14];
				ka1 = const_array[15];

				// Works on |phi| and restores the sign at the end, since the meridian arc is odd
				// in latitude.
				p = PeMacros.PE_ABS(phi);
				sarg = PeMath2.iellint2amp(p, e2) - ka0 * Math.Sin(2.0 * p) / PeMath.w(e2, p);
				// Scales the arc by pi/2 over its quarter-meridian value so that phi = pi/2 would
				// give mu = pi/2.
				td = sarg / ka1 * (Math.PI/2.0);
				return phi >= 0.0 ? td : -td;
			}
		}

		//   Function to convert from rectifying latitude to geodetic latitude.
		//   Submit the eccentricity squared of the reference elliposid to e2,
		//   the latitude to convert in mu, along with an initialized const_array.
		//
		internal static double mu_to_phi_wconst(double e2, double mu, double [] const_array)
		{
							
			if (PeMacros.PE_SPHERE(e2) || mu == 0.0 || PeMacros.PE_EQ(PeMacros.PE_ABS(mu), Math.PI/2.0))
				return mu;

			if (e2 < 0.006884661117170036)
			{
				int i = 7;
				double sarg = Math.Sin(2.0 * mu);
				double cosarg = Math.Cos(2.0 * mu);

				double c0 =		const_array[i++];
				double c1 =		const_array[i++];
				double c2 =		const_array[i++];
				double c3 =		const_array[i++];
				double c4 =		const_array[i++];
				double c5 = 		const_array[i++];
				double c6 = 		const_array[i++];
				
				return mu + sarg * (c0 + cosarg * (c1 + cosarg * (c2 + cosarg * (c3 + cosarg * (c4 + cosarg * (c5 + cosarg * c6))))));
			}
			else
			{
				double ka0, ka1, ka2;

				ka0 = const_array[14];
				ka1 = const_array[15];
				ka2 = const_array[16];

				double p = PeMacros.PE_ABS(mu);
				// g is the target arc value in the units of sarg/ka2, undoing the pi/2 scaling
				// applied in phi_to_mu_wconst.
				double g = p * ka1 / (Math.PI/2.0 * ka2);
				double td = 9999.0;
				double h;
				double dphi = p;
				
				// Newton iteration on phi; stops when the step is below 1e-16 or after 50 steps,
				// returning the last value either way.
				for (int tcnt = 0;  td > 1e-16 && tcnt < 50; tcnt++)
				{
					double w = PeMath.w(e2, dphi);
					double sarg = PeMath2.iellint2amp(dphi, e2) - ka0 * Math.Sin(2.0 * dphi) / w;
					double f = sarg/ka2 - g;
					// Derivative of the arc function with respect to phi is proportional to 1/w^3,
					// matching the meridian radius of curvature.
					double df = 1.0 / (w * w * w);
					
					double dt = f / df;
					h = dphi - dt;
					td = PeMacros.PE_ABS(dt);
					dphi = h;
				}
				return mu >= 0.0 ? dphi : -dphi;
			}
		}

	}

}
