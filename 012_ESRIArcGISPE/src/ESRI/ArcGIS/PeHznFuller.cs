/*
 * Supplies boundary rings for the 43052 horizon list entry. vector wires four ring builders, a
 * defaults callback and an info callback into one PeHorzListEntry. Each builder and pcsinfo reads
 * the same selector: parm[15] is truncated after adding 0.001, and it falls back to 0 unless it is
 * 0–20, 106, 206, 117 or 217. horizonGCS and horizonGCSraster trace geodesic edges between fixed
 * radian vertices through PeLineType, and horizonPCS scales fixed plane vertices by sph[0].
 * horizonPCSraster reruns horizonGCSraster and hands each ring to PePrjFuller.forward, so those
 * two must agree on ring count and order.
 */
using System;

namespace ESRI.ArcGIS
{
   namespace PE
   {
      //C Implementation of Fuller.h
      // Contains the C structures and PRIVATE declarations for the
      // 43052 Hzn component

      //C Create Internal Hzn List Entry
      //
      internal class PeHznFuller{

		 /// <summary>
		 /// Registers the builders under the integer 43052. Delegates of the same type are told
		 /// apart only by their position (GCS, PCS, GCS raster, PCS raster), so swapping two of
		 /// them would still compile but would attach the wrong builder to a slot.
		 /// </summary>
		 internal static PeHorzListEntry vector=new PeHorzListEntry(
			 43052,
			 new PeHorizonFunction(PeHznFuller.horizonGCS),
			 new PeHorizonFunction(PeHznFuller.horizonPCS),
			 new PeHorizonFunction(PeHznFuller.horizonGCSraster),
			 new PeHorizonFunction(PeHznFuller.horizonPCSraster),
			 new PePCSDefaultsFunction(PeHznFuller.defaults),
			 new PePCSInfoFunction(PeHznFuller.pcsinfo)
			 );

		/// <summary>
		/// Returns geographic rings in radians for the parm[15] selector. Selector 0 turns each of
		/// the 13 mlist edges into a band of half-width radius around the geodesic. Any other valid
		/// code outlines one triangle of p vertices along geodesics, or a quadrilateral for 117,
		/// and then adjusts longitudes or adds a pole strip as nflg directs. Only sph[0] is read
		/// from sph.
		/// </summary>
		internal static PeHorizon[] horizonGCS (
			double[] sph,
			double[] parm) 
		{
			PeHorizon[] n		=null;
			// a is the only spheroid value used; every PeLineType call passes it with 0.0 as the
			// following argument.
			double a		=sph[0];
			// Despite its name, pi holds 2π; it is the amount added to or removed from longitudes
			// when a ring is moved across the ±π line.
			double pi		=Math.PI*2.0;
			// delta is 15 degrees, so the 12 steps of a cap sweep 180 degrees.
			double delta		=Math.PI/12.0;

			double sdelta,bearing;
			PeDouble b=new PeDouble();
			PeDouble x=new PeDouble();
			PeDouble y=new PeDouble();

			// crd1x holds one densified edge of len = 260 points and is overwritten by each later
			// densify call.
			double[,] crd1x =new double[270,2];
			// boundary is scratch for one band ring; the largest ring, built for edges with a cap
			// at both ends, fills indices 0 to 542.
			double[,] boundary=new double[560,2];
			int i,j,k,ijk,lsum,m;
			// len is the point count per densified edge; M is the number of 15-degree steps in a
			// cap, which gives M + 1 = 13 cap points.
			int len		=260;
			int M		=12;

			// Fourteen (longitude, latitude) vertices in radians, in the order the geodesic calls
			// take them; mlist, mymlist and horizonGCSraster's nlatlon all address these rows by
			// index.
			double[,] p=new double[,] {
				{ 2.408163135023824  , 0.07906611869194431  },
				{-0.09154933611831   , 0.04015796681551356  },
				{ 0.6374205915920295 ,-0.8744658343327059   },
				{ 1.015043447221943  , 0.1823405689792388   },
				{ 0.1838913627782051 , 1.129228026040331    },
				{-1.17168013348672   , 0.413955888742599    },
				{-1.007054978400728  ,-0.6824237375297829   },
				{-2.957701290811588  ,-1.129228026040331    },
				{ 1.969912520103073  ,-0.4139558887425988   },
				{ 2.134537675189065  , 0.6824237375297829   },
				{-2.504172061997763  , 0.8744658343327061   },
				{-2.126549206367851  ,-0.1823405689792385   },
				{ 3.050043317471483  ,-0.04015796681551367  },
				{ 2.363005911721598  ,-0.8754529085432856   }};

			// Each row is a (begin, end) pair of p rows, and row i becomes horizon n[i] when the
			// selector is 0. Rows 0 to 5 get a rounded cap at both ends; rows 6 to 12 get one only
			// at the begin end and come to a point at the end vertex.
			int[,] mlist =new int[,]{
				{1, 2}, 
				{1, 5},  
				{2, 13},  
				{12, 0}, 
				{7, 12}, 
				{7, 13}, 
				{1, 6}, 
				{2, 3}, 
				{2, 8}, 
				{5, 4}, 
				{7, 11},
				{0, 9}, 
				{12, 10}};

			y.val=parm[15];
			// Adding 0.001 before truncating keeps a stored 5.9999999 from becoming 5; the next
			// line maps negative or unlisted codes, such as 21 or 300, to 0.
			m=((int)(y.val+0.001));
			if ((m<0)||((m>20)&&(m!=106)&&(m!=206)&&(m!=117)&&(m!=217))) m=0;

			if (m==0)
			{
				int kind,inclusive,replicate;

				kind=1;
				inclusive=0;
				replicate=0;

				// One horizon per mlist row; nump on each ring records the total of 13.
				n=new PeHorizon[13];
				if (n!=null)
				{
					double radius;
					
					// The band half-width scales with the axis: it is 50 when a is 6378137 and 25
					// when a is half that.
					radius = a / 6378137.0 * 50.0;

					for (i=0;i<13;i++)
					{
						int beg,end,ijmlend,ijmlbeg1,ijmlend1;
						
						beg=mlist[i,0];
						end=mlist[i,1];

						// Densifies the edge from p[beg] to p[end] into len points; the caps below
						// are centred on crd1x[0] and crd1x[len-1].
						PeLineType.geodesic_densify_segment(a,0.0,p[beg,0],p[beg,1],p[end,0],p[end,1],
							crd1x,0.0,len);

						b.val=0.0;
						// b receives the value in the slot after the distance slot. Adding π/2 to
						// it gives the start bearing of the begin cap, and PeMath.delta is applied
						// before the bearing is used.
						PeLineType.geodesic_distance(a, 0.0, p[beg, 0], p[beg, 1]
							, p[end, 0], p[end, 1], null, b, null);

						sdelta = b.val + Math.PI / 2.0;
						bearing = PeMath.delta(sdelta);
						// Begin cap: 13 points at distance radius around crd1x[0], with the
						// bearing advancing 15 degrees each time, written to boundary[0..12]. k
						// leaves the loop at 13.
						for (k = 0; k <= M; k++) 
						{
							x.val=boundary[k,0];
							y.val=boundary[k,1];
							PeLineType.geodesic_coordinate(
								a, 0.0,
								crd1x[0, 0], crd1x[0, 1],
								radius, bearing,
								x, y);
							boundary[k,0] = x.val;
							boundary[k,1] = y.val;
							bearing = bearing + delta;
						}
						// Interior points 1 to len-2 (258 of them) each get one offset point on
						// either side. One side fills boundary forward from k = 13. The other side
						// fills it backward from ijmlend1, the slot just before the closing point:
						// 541 for two-cap edges and 529 for one-cap edges.
						ijmlend = (len - 2);
						if ((i < 6))
							ijmlend1 = (len-1)*2 + M*2 - 1;
						else
							ijmlend1 = (len-1)*2 + M - 1;
						for (j = 1; j <= ijmlend; j++) 
						{
							// Bearing from this densified point toward the far vertex; turning it
							// by −π/2 and by +π/2 gives the two perpendicular offsets.
							PeLineType.geodesic_distance(a, 0.0,
								crd1x[j, 0], crd1x[j, 1],
								p[end, 0], p[end, 1],null,b,null);
							sdelta = b.val - Math.PI / 2.0;
							ijk = k;
							x.val=boundary[ijk,0];
							y.val=boundary[ijk,1];
							PeLineType.geodesic_coordinate(
								a, 0.0,
								crd1x[j, 0], crd1x[j, 1],
								radius, PeMath.delta(sdelta),
								x, y);
							boundary[ijk,0] = x.val;
							boundary[ijk,1] = y.val;
							ijmlbeg1 = ijmlend1;
							x.val=boundary[ijmlbeg1,0];
							y.val=boundary[ijmlbeg1,1];
							PeLineType.geodesic_coordinate(
								a, 0.0,
								crd1x[j, 0], crd1x[j, 1],
								radius, PeMath.delta(sdelta + Math.PI),
								x, y);                 
							boundary[ijmlbeg1,0] = x.val;
							boundary[ijmlbeg1,1] = y.val;
							// After 258 passes k is 271, and ijmlend1 is 283 for two-cap edges or
							// 271 for one-cap edges; the gap between them is what the end
							// treatment fills.
							k= k+1;
							ijmlend1 = ijmlend1-1;
						}
						// Two-cap edges: a second 13-point cap around crd1x[len-1] fills slots 271
						// to 283 exactly. Its start bearing is measured from the end vertex back
						// to the begin vertex, plus π/2.
						if (i <6 ) 
						{
							PeLineType.geodesic_distance(a, 0.0,
								p[end, 0], p[end, 1],
								p[beg, 0], p[beg, 1],null, b,null);
							sdelta = b.val + Math.PI / 2.0;
							bearing = PeMath.delta(sdelta);
							// ijmlend becomes len - 1, the last densified point, which is the
							// centre of this cap.
							ijmlend = ijmlend+1;
							for (ijk = k; ijk <= ijmlend1; ijk++) 
							{
								x.val=boundary[ijk,0];
								y.val=boundary[ijk,1];
								PeLineType.geodesic_coordinate(
									a, 0.0,
									crd1x[ijmlend, 0], crd1x[ijmlend, 1],
									radius, bearing,
									x,
									y);
								boundary[ijk,0] = x.val;
								boundary[ijk,1] = y.val;
								bearing = bearing + delta;
							}
						} 
						else
						{
                            // One-cap edges fill the single gap slot, 271, with the end vertex
                            // itself, so the band comes to a point there.
                            boundary[k, 0] = p[end, 0];
							boundary[k,1] = p[end, 1];
						}

						// Closing slot: 2·259 + 24 = 542 for two-cap edges and 2·259 + 12 = 530
						// for one-cap edges, so lsum is 543 or 531 points.
						if ((i < 6)) 
						{    
							ijk=(len-1)*2 + M*2;
						}
						else
						{
							ijk=(len-1)*2 + M;
						}
						boundary[ijk,0] = boundary[0, 0];
						boundary[ijk,1] = boundary[0, 1];
						lsum = ijk + 1;
                         
						n[i]= new PeHorizon();
						n[i].nump=13;
						n[i].kind=kind;
						n[i].inclusive = inclusive;
						n[i].replicate = replicate;
						n[i].size=lsum;
						// Each ring gets its own array of exactly lsum points, because boundary is
						// reused for the next edge.
						n[i].coord= new double[(int)n[i].size,2];
						if(n[i].coord!=null)
						{
							for(j=0;j<lsum;j++)
							{
                                // For the bands from rows 4, 5, 10 and 12, negative longitudes are
                                // raised by 2π (pi), which puts each of those rings in the
                                // non-negative range; the other bands are copied unchanged.
                                if ((i == 4) || (i == 5) || (i == 10) || (i == 12)) 
								{
									if (boundary[j,0] < 0.0) 
									{
										boundary[j,0] += pi;
									}
								}
                                n[i].coord[j, 0] = boundary[j, 0];
								n[i].coord[j,1] = boundary[j,1];
							}
						}
						else
						{
							for(j=i-1;j>=0;j--)
							{
								n[j].coord=null;
							}
							n=null;
							return n;
						}
					}
				}
				// replicate comes from a fixed per-ring table after the loop and overwrites the 0
				// set while each ring was built.
				n[0].replicate = 3;
				n[1].replicate = 1;
				n[2].replicate = 2;
				n[3].replicate = 2;
				n[4].replicate = 2;
				n[5].replicate = 2;
				n[6].replicate = 1;
				n[7].replicate = 2;
				n[8].replicate = 2;
				n[9].replicate = 3;
				n[10].replicate = 2;
				n[11].replicate = 2;
				n[12].replicate = 2;
			}
			else 
			{
                //C all of the special subcases  

				int[] mymlist=new int[3];
				// nflg chooses how the triple becomes a ring. 0 is a plain triangle whose
				// replicate comes from longitude signs. 1 and -1 shift the triangle into
				// non-negative or non-positive longitudes. 2 and -2 open the triangle at a sign
				// change and extend it to latitude π/2 or −π/2. 4 builds a quadrilateral.
				int nflg=0;
				int o;
				// tmp is a p row (0) when nflg is 4, and a crd1x index in the nflg ±2 branches; if
				// no sign change is found it stays 0.
				int tmp=0;
				o=0;

				// mymlist lists three p rows in walking order, and the ring runs [0] → [1] → [2] →
				// [0]. Every valid nonzero code has a case here.
				switch (m)
				{
					case 1 :
						mymlist[0]=1;
						mymlist[1]=3;
						mymlist[2]=2;
						break;

					case 2 :
						mymlist[0]=1;
						mymlist[1]=4;
						mymlist[2]=3;
						break;

					case 3 :
						mymlist[0]=1;
						mymlist[1]=5;
						mymlist[2]=4;
						break;

					case 4 :
						mymlist[0]=1;
						mymlist[1]=6;
						mymlist[2]=5;
						break;

					case 5 :
						mymlist[0]=1;
						mymlist[1]=2;
						mymlist[2]=6;
						break;

					case 7 :
						mymlist[0]=2;
						mymlist[1]=3;
						mymlist[2]=8;
						break;

					case 8 :
						mymlist[0]=3;
						mymlist[1]=9;
						mymlist[2]=8;
						break;

					case 9 :
						mymlist[0]=3;
						mymlist[1]=4;
						mymlist[2]=9;
						break;

					case 11 :
						mymlist[0]=4;
						mymlist[1]=5;
						mymlist[2]=10;
						break;

					case 12 :
						mymlist[0]=5;
						mymlist[1]=11;
						mymlist[2]=10;
						break;

					case 13 :
						mymlist[0]=5;
						mymlist[1]=6;
						mymlist[2]=11;
						break;

					case 14 :
						mymlist[0]=6;
						mymlist[1]=7;
						mymlist[2]=11;
						break;

					case 17 :
						mymlist[0]=8;
						mymlist[1]=9;
						mymlist[2]=12;
						break;

					case 206 :
						mymlist[0]=2;
						mymlist[1]=8;
						mymlist[2]=13;
						break;

					case 217 :
						mymlist[0]=0;
						mymlist[1]=9;
						mymlist[2]=12;
						break;

					case 6 :
						mymlist[0]=2;
						mymlist[1]=8;
						mymlist[2]=7;
						nflg=1;
						break;

					case 16 :
						mymlist[0]=7;
						mymlist[1]=8;
						mymlist[2]=12;
						nflg=1;
						break;

					case 18 :
						mymlist[0]=9;
						mymlist[1]=10;
						mymlist[2]=12;
						nflg=1;
						break;

					case 106 :
						mymlist[0]=2;
						mymlist[1]=13;
						mymlist[2]=7;
						nflg=1;
						break;

					case 19 :
						mymlist[0]=10;
						mymlist[1]=11;
						mymlist[2]=12;
						nflg=-1;
						break;

					case 20 :
						mymlist[0]=7;
						mymlist[1]=12;
						mymlist[2]=11;
						nflg=-1;
						break;

					case 10 :
						mymlist[0]=4;
						mymlist[1]=10;
						mymlist[2]=9;
						nflg=2;
						break;

					case 15 :
						mymlist[0]=6;
						mymlist[1]=2;
						mymlist[2]=7;
						nflg=-2;
						break;

					case 117 :
						mymlist[0]=12;
						mymlist[1]=8;
						mymlist[2]=9;
						tmp=0;
						nflg=4;
						break;
				}

				// Triangle ring: the first edge gives 260 points and each of the other two gives
				// 259, because each later edge skips its first point, which repeats the previous
				// edge's last point. That totals 3·260 − 2 = 778.
				if (Math.Abs(nflg)<2) 
				{
					lsum=len*3;
					lsum =lsum - 2;
					n = new PeHorizon[1];  

					if(n!=null)
					{
						n[0]=new PeHorizon();
						n[0].nump=1;
						n[0].kind=1;
						n[0].inclusive=1;
						n[0].replicate=0;
						n[0].size=lsum;
						n[0].coord=new double[(int)n[0].size,2];
						if(n[0].coord!=null)
						{
							int end, beg;
							beg=mymlist[0];
							end=mymlist[1];

							PeLineType.geodesic_densify_segment(a,0.0,p[beg,0],p[beg,1],
								p[end,0],p[end,1],crd1x,0.0,len);
							o=0;
							for(k=0; k<len; k++)
							{
								n[0].coord[o,0]=crd1x[k,0];
								n[0].coord[o,1]=crd1x[k,1];
								o=o+1;
							}

							beg=mymlist[1];
							end=mymlist[2];

							PeLineType.geodesic_densify_segment(a,0.0,p[beg,0],p[beg,1],
								p[end,0],p[end,1],crd1x,0.0,len);
							for(k=1; k<len; k++)
							{
								n[0].coord[o,0]=crd1x[k,0];
								n[0].coord[o,1]=crd1x[k,1];
								o=o+1;
							}

							beg=mymlist[2];
							end=mymlist[0];

							PeLineType.geodesic_densify_segment(a,0.0,p[beg,0],p[beg,1],
								p[end,0],p[end,1],crd1x,0.0,len);
							for(k=1; k<len; k++)
							{

								n[0].coord[o,0]=crd1x[k,0];
								n[0].coord[o,1]=crd1x[k,1];
								o=o+1;
							}
							// o is 778 after the loops, so the last slot, 777, is overwritten with
							// the first point and the ring closes on an exact copy of it.
							o=o-1;
							n[0].coord[o,0]=n[0].coord[0,0];
							n[0].coord[o,1]=n[0].coord[0,1];

							// nflg 1 moves negative longitudes up by 2π and sets replicate 2; nflg
							// -1 moves positive longitudes down by 2π and sets replicate 1.
							if(nflg==1)
							{
								for (i=0;i<(int)n[0].size;i++)
								{
									if (n[0].coord[i,0] < 0.0) n[0].coord[i,0]=n[0].coord[i,0] + pi;
								}

								n[0].replicate=2;
							}
							else if(nflg==-1)
							{
								for (i=0;i<(int)n[0].size;i++)
								{
									if (n[0].coord[i,0] > 0.0) n[0].coord[i,0]=n[0].coord[i,0] - pi;
								}

								n[0].replicate=1;
							}
							else
							{
								// Sign scan: a positive longitude sets arcmin and a negative one
								// sets arcmax, and the scan stops once both are set. Both set
								// gives replicate 3, only positive gives 2, and anything else
								// (only negative, or all zero) gives 1.
								int arcmin = 0;
								int arcmax = 0;
								for (i=0;i<(int)n[0].size;i++)
								{
									if (arcmin != 0 && arcmax != 0)
									{
										break;
									}
									if (n[0].coord[i,0] > 0.0)
									{
										arcmin=1;
									}
										else if(n[0].coord[i,0] < 0.0)
										{
											arcmax=1;
										}

								}
								if ((arcmin!=0)&&(arcmax!=0))
									n[0].replicate=3;
								else 
								{
									if(arcmin!=0)
										n[0].replicate=2;
									else
										n[0].replicate=1;
								}
							}
						}

					}

				}
				else if(nflg==2)
				{
					// nflg 2 (code 10): this allocates room for the triangle ring twice plus 10
					// spare points; size is cut back to the number of points actually written at
					// the end.
					lsum=(len*3-2)*2+10;
					n = new PeHorizon[1];  
					if(n!=null)
					{
						n[0]=new PeHorizon();
						n[0].nump=1;
						n[0].kind=1;
						n[0].inclusive=1;
						n[0].replicate=0;
						n[0].size=lsum;
						n[0].coord=new double[(int)n[0].size,2];

						int end,beg;
						beg=mymlist[0];
						end=mymlist[1];
						PeLineType.geodesic_densify_segment(a,0.0,p[beg,0],p[beg,1],
							p[end,0],p[end,1],crd1x,0.0,len);

						// tmp becomes the index just before the first negative longitude on the
						// first edge, so the walk starts just past that sign change.
						for (i=0;i<len;i++)
						{
							if (crd1x[i,0] < 0.0)
							{
								tmp=i-1;
								break;
							}
						}
						j=0;
						// x1 is the longitude at tmp. On the first two edges, any longitude below
						// x1 gets 2π added, which keeps the run from wrapping to negative values.
						double x1=crd1x[tmp,0];
						n[0].coord[j,0]=crd1x[tmp,0] + pi;
						n[0].coord[j,1]=crd1x[tmp,1];
						for (i=tmp+1;i<len;i++)
						{
							n[0].coord[j,0]=crd1x[i,0];
							n[0].coord[j,1]=crd1x[i,1];
							if(n[0].coord[j,0] < x1) 
							{
								n[0].coord[j,0] = n[0].coord[j,0] + pi;
							}
							j=j+1;
						}
						beg=mymlist[1];
						end=mymlist[2];

						PeLineType.geodesic_densify_segment(a,0.0,p[beg,0],p[beg,1],
							p[end,0],p[end,1],crd1x,0.0,len);
						for (i=1;i<len;i++)
						{
							n[0].coord[j,0]=crd1x[i,0];
							n[0].coord[j,1]=crd1x[i,1];
							if(n[0].coord[j,0] < x1) 
							{
								n[0].coord[j,0] = n[0].coord[j,0] + pi;
							}
							j=j+1;
						}

						// The third edge is copied without the x1 adjustment.
						beg=mymlist[2];
						end=mymlist[0];
						PeLineType.geodesic_densify_segment(a,0.0,p[beg,0],p[beg,1],
							p[end,0],p[end,1],crd1x,0.0,len);
						for (i=1;i<len;i++)
						{
							n[0].coord[j,0]=crd1x[i,0];
							n[0].coord[j,1]=crd1x[i,1];
							j=j+1;
						}

						// The first edge is densified again, and its points 1 to tmp − 1 finish
						// the walk. The loops together write (259 − tmp) + 259 + 259 + (tmp − 1) =
						// 776 points, whatever tmp is.
						beg=mymlist[0];
						end=mymlist[1];
						PeLineType.geodesic_densify_segment(a,0.0,p[beg,0],p[beg,1],
							p[end,0],p[end,1],crd1x,0.0,len);
						for (i=1;i<tmp;i++)
						{
							n[0].coord[j,0]=crd1x[i,0];
							n[0].coord[j,1]=crd1x[i,1];
							j=j+1;
						}

						// The 776-point run is appended again, shifted 2π west, which brings j to
						// 1552.
						ijk=j-1;
						for (i=0;i<=ijk;i++)
						{
							n[0].coord[j,0]=n[0].coord[i,0] - pi;
							n[0].coord[j,1]=n[0].coord[i,1];
							j=j+1;
						}

						// Four closing points follow: the copy's first point moved a further 2π
						// west, that longitude at latitude π/2, the first longitude at π/2, and
						// the first point itself. This gives 1556 of the 1566 slots, and size is
						// reset to that count.
						n[0].coord[j,0]=n[0].coord[ijk+1,0] - pi;
						n[0].coord[j,1]=n[0].coord[ijk+1,1];
						j=j+1;

						n[0].coord[j,0]=n[0].coord[j-1,0];
						n[0].coord[j,1]=Math.PI/2.0;
						j=j+1;  

						n[0].coord[j,0]=n[0].coord[0,0];
						n[0].coord[j,1]=Math.PI/2.0;
						j=j+1; 

						n[0].coord[j,0]=n[0].coord[0,0];
						n[0].coord[j,1]=n[0].coord[0,1];
						j=j+1; 
						lsum=j;
						n[0].size=lsum;
					}
				}
				else if (nflg==-2)
				{
					// nflg -2 (code 15) mirrors the nflg 2 branch. It splits at the first positive
					// longitude and subtracts 2π from longitudes above x1. It then appends a copy
					// shifted 2π east and closes along latitude −π/2, which gives the same
					// 1556-point count.
					lsum=(len*3-2)*2+10;
					n = new PeHorizon[1];  
					if(n!=null)
					{
						n[0]=new PeHorizon();
						n[0].nump=1;
						n[0].kind=1;
						n[0].inclusive=1;
						n[0].replicate=0; 
						n[0].size=lsum;
						n[0].coord=new double[(int)n[0].size,2];
						if(n[0].coord!=null)
						{
							int end,beg;
							beg=mymlist[0];
							end=mymlist[1];
							PeLineType.geodesic_densify_segment(a,0.0,p[beg,0],p[beg,1],
								p[end,0],p[end,1],crd1x,0.0,len);
							// tmp becomes the index just before the first positive longitude on
							// the first edge.
							for (i=0;i<len;i++)
							{
								if (crd1x[i,0] > 0.0)
								{
									tmp=i-1;
									break;
								}
							}
							j=0;
							double x1=crd1x[tmp,0];
							n[0].coord[j,0]=crd1x[tmp,0] - pi;

							n[0].coord[j,1]=crd1x[tmp,1];
							for (i=tmp+1;i<len;i++)
							{
								n[0].coord[j,0]=crd1x[i,0];
								n[0].coord[j,1]=crd1x[i,1];
								if(n[0].coord[j,0] > x1) 
								{
									n[0].coord[j,0] = n[0].coord[j,0] - pi;
								}
								j=j+1;
							}
							beg=mymlist[1];
							end=mymlist[2];
							PeLineType.geodesic_densify_segment(a,0.0,p[beg,0],p[beg,1],
								p[end,0],p[end,1],crd1x,0.0,len);
							for (i=1;i<len;i++)
							{
								n[0].coord[j,0]=crd1x[i,0];
								n[0].coord[j,1]=crd1x[i,1];
								if(n[0].coord[j,0] > x1) 
								{
									n[0].coord[j,0] = n[0].coord[j,0] - pi;
								}
								j=j+1;
							}
							beg=mymlist[2];
							end=mymlist[0];
							PeLineType.geodesic_densify_segment(a,0.0,p[beg,0],p[beg,1],
								p[end,0],p[end,1],crd1x,0.0,len);
							for (i=1;i<len;i++)
							{
								n[0].coord[j,0]=crd1x[i,0];
								n[0].coord[j,1]=crd1x[i,1];
								j=j+1;
							}
							beg=mymlist[0];
							end=mymlist[1];
							PeLineType.geodesic_densify_segment(a,0.0,p[beg,0],p[beg,1],
								p[end,0],p[end,1],crd1x,0.0,len);
							for (i=1;i<tmp;i++)
							{
								n[0].coord[j,0]=crd1x[i,0];
								n[0].coord[j,1]=crd1x[i,1];
								j=j+1;
							}
							ijk=j-1;
							for (i=0;i<=ijk;i++)
							{
								n[0].coord[j,0]=n[0].coord[i,0] + pi;
								n[0].coord[j,1]=n[0].coord[i,1];
								j=j+1;
							}

							n[0].coord[j,0]=n[0].coord[ijk+1,0] + pi;
							n[0].coord[j,1]=n[0].coord[ijk+1,1];
							j=j+1;

							n[0].coord[j,0]=n[0].coord[j-1,0];
							n[0].coord[j,1]=-Math.PI/2.0;
							j=j+1; 

							n[0].coord[j,0]=n[0].coord[0,0];
							n[0].coord[j,1]=-Math.PI/2.0;
							j=j+1;

							n[0].coord[j,0]=n[0].coord[0,0];
							n[0].coord[j,1]=n[0].coord[0,1];
							j=j+1;
							lsum=j; 
							n[0].size=lsum;
						}
					}
				}
				else if (nflg==4)
				{
					// Quadrilateral for code 117: the walk runs mymlist[0] → [1] → [2] → p row tmp
					// (0) → back, which is 260 + 3·259 = 1037 points. replicate is fixed at 2 and
					// no longitudes are shifted.
					lsum=(len*4-3);
					n = new PeHorizon[1];  
					if(n!=null)
					{
						n[0]=new PeHorizon();
						n[0].nump=1;
						n[0].kind=1;
						n[0].inclusive=1;  
						n[0].replicate=2;
						n[0].size=lsum;
						n[0].coord=new double[(int)n[0].size,2];
						if(n[0].coord!=null)
						{
							int end,beg;
							beg=mymlist[0];
							end=mymlist[1];
							PeLineType.geodesic_densify_segment(a,0.0,p[beg,0],p[beg,1],
								p[end,0],p[end,1],crd1x,0.0,len);
							o=0;
							for (k=0;k<len;k++)
							{
								n[0].coord[o,0]=crd1x[k,0];
								n[0].coord[o,1]=crd1x[k,1];
								o=o+1;
							}
							beg=mymlist[1];
							end=mymlist[2];
							PeLineType.geodesic_densify_segment(a,0.0,p[beg,0],p[beg,1],
								p[end,0],p[end,1],crd1x,0.0,len);
							for (k=1;k<len;k++)
							{
								n[0].coord[o,0]=crd1x[k,0];
								n[0].coord[o,1]=crd1x[k,1];
								o=o+1;
							}
							beg=mymlist[2];
							end=tmp;
							PeLineType.geodesic_densify_segment(a,0.0,p[beg,0],p[beg,1],
								p[end,0],p[end,1],crd1x,0.0,len);
							for (k=1;k<len;k++)
							{
								n[0].coord[o,0]=crd1x[k,0];
								n[0].coord[o,1]=crd1x[k,1];
								o=o+1;
							}

							beg=tmp;
							end=mymlist[0];
							PeLineType.geodesic_densify_segment(a,0.0,p[beg,0],p[beg,1],
								p[end,0],p[end,1],crd1x,0.0,len);
							for (k=1;k<len;k++)
							{
								n[0].coord[o,0]=crd1x[k,0];
								n[0].coord[o,1]=crd1x[k,1];
								o=o+1;
							}
							// o ends at 1037, so slot 1036 receives an exact copy of the first
							// point.
							o=o-1;
							n[0].coord[o,0]=n[0].coord[0,0];
							n[0].coord[o,1]=n[0].coord[0,1];
						}
					}
				}
			}

			// Holds 13 rings for selector 0 and one ring for each other code.
			return n;
		}
        /// <summary>
        /// Projected-plane horizon built from the fixed unit-scale vertices in scrd1x, each
        /// multiplied by sph[0]; no geodesic work is done. Selector 0 gives one 27-point outline,
        /// 117 a closed quadrilateral of 5 points, and every other valid code a closed triangle of
        /// 4 points. The result is a single ring with inclusive 1 and replicate 0.
        /// </summary>
        internal static PeHorizon[] horizonPCS(double[] sph, double[] parm)
        {
            PeHorizon[] n = null;
            double a = sph[0];
            int m = ((int)(parm[15] + 0.001));
            int i, j;
            // Walk order over scrd1x rows for the full outline. The values run from 1 to 26, and
            // the list starts and ends on row 1, so the 27 points form a closed ring.
            int[] mlist = new int[] {  
	                        1,
	                        2,
	                        3,
	                        8,
	                        9,
	                        4,
	                        10,
	                        5,
	                        11,
	                        18,
	                        17,
	                        16,
	                        26,
	                        25,
	                        15,
	                        24,
	                        21,
	                        14,
	                        20,
	                        23,
	                        22,
	                        19,
	                        12,
	                        13,
	                        6,
	                        7,
	                        1
						};
            // Holds a closed vertex walk: four entries for a triangle, the last equal to the
            // first, or five for code 117.
            int[] msort = new int[5];
            // Unit-scale (x, y) vertices, each multiplied by a when copied out so the rings scale
            // with the axis. Rows are addressed by mlist and by the msort cases.
            double[,] scrd1x = new double[,] {
	                        { 0.0, 0.0},
	                        { -1.9375102561396584, 1.438228373065576},
	                        { -0.8303615383455679, 1.438228373065576},
	                        {  0.2767871794485226, 1.438228373065576},
	                        {  1.3839358972426132, 1.438228373065576},
	                        {  2.4910846150367036, 1.438228373065576},
	                        { -2.4910846150367036, 0.4794094576885254},
	                        { -1.3839358972426132, 0.4794094576885254},
	                        { -0.2767871794485226, 0.4794094576885254},
	                        {  0.8303615383455679, 0.4794094576885254},
	                        {  1.9375102561396584, 0.4794094576885254},
	                        {  3.044658973933749, 0.4794094576885254},
	                        { -3.044658973933749, -0.4794094576885254},
	                        { -1.9375102561396584, -0.4794094576885254},
	                        { -0.8303615383455679, -0.4794094576885254},
	                        {  0.2767871794485226, -0.4794094576885254},
	                        {  1.3839358972426132, -0.4794094576885254},
	                        {  2.4910846150367036, -0.4794094576885254},
	                        {  3.044658973933749, -0.4794094576885254},
	                        { -2.214297435588181, -0.9588189153770508},
	                        { -1.3839358972426132, -0.7990157628142089},
	                        { -0.8303615383455679, -1.1186220679398926},
	                        { -2.4910846150367036, -1.438228373065576},
	                        { -1.3839358972426132, -1.438228373065576},
	                        { -0.2767871794485226, -1.438228373065576},
	                        {  0.8303615383455679, -1.438228373065576},
	                        {  1.9375102561396584, -1.438228373065576}
						};
            if ((m < 0) || ((m > 20) && (m != 106) && (m != 206) && (m != 117) && (m != 217))) m = 0;

            n = new PeHorizon[1];
            if (n != null)
            {
                n[0] = new PeHorizon();
                n[0].nump = 1;
                n[0].kind = 1;
                n[0].inclusive = 1;
                n[0].replicate = 0;
                if (m == 0)
                {
                    n[0].size = 27;
                    n[0].coord = new double[(int)n[0].size, 2];
                    if (n[0].coord != null)
                    {
                        for (j = 0; j < 27; j++)
                        {
                            i = mlist[j];
                            n[0].coord[j, 0] = scrd1x[i, 0] * a;
                            n[0].coord[j, 1] = scrd1x[i, 1] * a;
                        }
                    }
                    else
                    {
                        n = null;
                    }
                }
                else if (m != 117)
                {
                    n[0].size = 4;
                    n[0].coord = new double[(int)n[0].size, 2];
                    if (n[0].coord != null)
                    {
                        // Each case names three scrd1x rows and repeats the first, for example
                        // code 1 gives rows 1, 2, 7, 1. Every valid code other than 0 and 117 has
                        // a case, so all four msort entries are set.
                        switch (m)
                        {
                            case 1:
                                msort[0] = 1;
                                msort[1] = 2;
                                msort[2] = 7;
                                msort[3] = 1;
                                break;
                            case 2:
                                msort[0] = 2;
                                msort[1] = 8;
                                msort[2] = 7;
                                msort[3] = 2;
                                break;
                            case 3:
                                msort[0] = 2;
                                msort[1] = 3;
                                msort[2] = 8;
                                msort[3] = 2;
                                break;
                            case 4:
                                msort[0] = 4;
                                msort[1] = 10;
                                msort[2] = 9;
                                msort[3] = 4;
                                break;
                            case 5:
                                msort[0] = 5;
                                msort[1] = 11;
                                msort[2] = 10;
                                msort[3] = 5;
                                break;
                            case 6:
                                msort[0] = 6;
                                msort[1] = 13;
                                msort[2] = 12;
                                msort[3] = 6;
                                break;
                            case 7:
                                msort[0] = 6;
                                msort[1] = 7;
                                msort[2] = 13;
                                msort[3] = 6;
                                break;
                            case 8:
                                msort[0] = 7;
                                msort[1] = 14;
                                msort[2] = 13;
                                msort[3] = 7;
                                break;
                            case 9:
                                msort[0] = 7;
                                msort[1] = 8;
                                msort[2] = 14;
                                msort[3] = 7;
                                break;
                            case 10:
                                msort[0] = 8;
                                msort[1] = 15;
                                msort[2] = 14;
                                msort[3] = 8;
                                break;
                            case 11:
                                msort[0] = 8;
                                msort[1] = 9;
                                msort[2] = 15;
                                msort[3] = 8;
                                break;
                            case 12:
                                msort[0] = 9;
                                msort[1] = 16;
                                msort[2] = 15;
                                msort[3] = 9;
                                break;
                            case 13:
                                msort[0] = 9;
                                msort[1] = 10;
                                msort[2] = 16;
                                msort[3] = 9;
                                break;
                            case 14:
                                msort[0] = 10;
                                msort[1] = 17;
                                msort[2] = 16;
                                msort[3] = 10;
                                break;
                            case 15:
                                msort[0] = 10;
                                msort[1] = 11;
                                msort[2] = 17;
                                msort[3] = 10;
                                break;
                            case 16:
                                msort[0] = 13;
                                msort[1] = 23;
                                msort[2] = 22;
                                msort[3] = 13;
                                break;
                            case 17:
                                msort[0] = 13;
                                msort[1] = 14;
                                msort[2] = 23;
                                msort[3] = 13;
                                break;
                            case 18:
                                msort[0] = 14;
                                msort[1] = 15;
                                msort[2] = 24;
                                msort[3] = 14;
                                break;
                            case 19:
                                msort[0] = 15;
                                msort[1] = 16;
                                msort[2] = 25;
                                msort[3] = 15;
                                break;
                            case 20:
                                msort[0] = 16;
                                msort[1] = 26;
                                msort[2] = 25;
                                msort[3] = 16;
                                break;
                            case 106:
                                msort[0] = 11;
                                msort[1] = 18;
                                msort[2] = 17;
                                msort[3] = 11;
                                break;
                            case 206:
                                msort[0] = 12;
                                msort[1] = 13;
                                msort[2] = 19;
                                msort[3] = 12;
                                break;
                            case 217:
                                msort[0] = 14;
                                msort[1] = 24;
                                msort[2] = 21;
                                msort[3] = 14;
                                break;
                        }
                        // Example of the scaling: with a = 6378137, row 1's x of −1.93751… becomes
                        // about −12,357,706.
                        for (j = 0; j < 4; j++)
                        {
                            i = msort[j];
                            n[0].coord[j, 0] = scrd1x[i, 0] * a;
                            n[0].coord[j, 1] = scrd1x[i, 1] * a;
                        }
                    }
                    else
                    {
                        n = null;
                    }
                }
                else
                {
                    n[0].size = 5;
                    n[0].coord = new double[(int)n[0].size, 2];
                    if (n[0].coord != null)
                    {
                        msort[0] = 13;
                        msort[1] = 14;
                        msort[2] = 20;
                        msort[3] = 23;
                        msort[4] = 13;
                        for (j = 0; j < 5; j++)
                        {
                            i = msort[j];
                            n[0].coord[j, 0] = scrd1x[i, 0] * a;
                            n[0].coord[j, 1] = scrd1x[i, 1] * a;
                        }
                    }
                    else
                    {
                        n = null;
                    }
                }

            }
            return n;
        }
		/// <summary>
		/// Geographic rings for raster use, built from edge tables over nlatlon rather than from
		/// buffered bands. Each edge is densified at about four points per degree of arc, and each
		/// ring is closed on its first point. replicate is then set from longitude signs. Selector
		/// 0 gives 29 rings from 22 codes; codes 6, 10, 15, 16, 18, 19, 20 and 106 give two rings
		/// each, and other valid codes give one.
		/// </summary>
		internal static PeHorizon[] horizonGCSraster (
			double[] sph,
			double[] parm) 
		{
			PeHorizon[] n		=null;
			double a	=sph[0];
			// degree converts radians to degrees for the point-count rule.
			double degree	=180.0/Math.PI;


			double m;
			// crd holds one densified edge, and boundary accumulates one ring.
			double[,] crd =new double[300,2];
			double[,] boundary=new double[900,2];


			double sbear;
			double dtot = 0.0;

			int i = 0, j = 0, k = 0, lsum = 0;
			int ntot = 0, idx01 = 0, idx02 = 0, ijm = 0, ijmm = 0, ncnt=0, ik=0;
			int id1 = 0, id2 = 0, id3 = 0, beg = 0, end = 0;
			// Region kinds: tregion rows are plain edges, parea rows may touch the π-meridian
			// points, and aarea rows also reach a pole point. area picks which loop builds the
			// rings for a code.
			int tregion = 0, parea = 1, aarea = 2;
			int area = 0;
			bool err = false;
			// midx lists the codes to build; for selector 0 it is replaced by mcod, and otherwise
			// only midx[0] is used.
			int[] midx = new int[100];

			int nn,c,code;
			bool arcmin,arcmax;
			int nblock = 0;
			int[,] mxidx = null;

            // Rows 0–13 repeat p. Rows 14–19 lie on longitude π, and rows 20 and 21 lie at
            // latitude π/2 and −π/2. The edge tables index these rows.
            double[,] nlatlon = new double[,] {
						{ 2.408163135023824  , 0.07906611869194431   },
						{-0.09154933611831   , 0.04015796681551356   },
						{ 0.6374205915920295 ,-0.8744658343327059    },
						{ 1.015043447221943  , 0.1823405689792388    },
						{ 0.1838913627782051 , 1.129228026040331     },
						{-1.17168013348672   , 0.413955888742599     },
						{-1.007054978400728  ,-0.6824237375297829    },
						{-2.957701290811588  ,-1.129228026040331     },
						{ 1.969912520103073  ,-0.4139558887425988    },
						{ 2.134537675189065  , 0.6824237375297829    },
						{-2.504172061997763  , 0.8744658343327061    },
						{-2.126549206367851  ,-0.1823405689792385    },
						{ 3.050043317471483  ,-0.04015796681551367   },
						{ 2.363005911721598  ,-0.8754529085432856    },
			            { Math.PI            ,-1.122184401755338     },
						{ Math.PI            ,-0.6358628385013074    },
						{ Math.PI            , 0.9824080928728772    },
						{ Math.PI            , 0.127571313122641     },
						{ Math.PI            ,-0.056962465614681844  },
						{ Math.PI            ,-1.282554680535921     },
						{ 0                  , Math.PI/2.0           },
						{ 0                  ,-Math.PI/2.0           }
					};

			// Codes built for selector 0, in order. Fifteen of them give one ring, and the seven
			// two-ring codes (106, 16, 18, 19, 20, 10, 15) give two, matching the 29 rings
			// allocated.
			int[] mcod =new int[]{     
                        1, 2, 3, 4, 5, 106, 7, 8, 9, 11, 12, 13, 14, 117, 217, 206, 16, 18, 19, 20, 10, 15
			} ;


			// Each row holds a count n, then n nlatlon indices forming a closed walk whose last
			// index repeats the first. Entries past the count (99) are never read. For example,
			// row {4, 2, 1, 3, 2} gives edges 2→1, 1→3 and 3→2.
			int[,] mfui01 =new int[,] {
				{4, 2, 1, 3, 2,  99}, 
				{4, 1, 4, 3, 1,  99},  
				{4, 1, 5, 4, 1,  99},  
				{4, 1, 6, 5, 1,  99}, 
				{4, 1, 2, 6, 1,  99}, 
				{4, 2, 3, 8, 2,  99}, 
				{4, 3, 9, 8, 3,  99}, 
				{4, 3, 4, 9, 3,  99}, 
				{4, 4, 5, 10, 4,  99}, 
				{4, 5, 11, 10, 5,  99}, 
				{4, 5, 6, 11, 5,  99}, 
				{4, 6, 7, 11, 6,  99}, 
				{4, 2, 8, 13, 2,  99}, 
				{5, 8, 9, 0, 12, 8}, 
				{4, 9, 12, 0, 9,  99},   
				{4, 8, 9, 12, 8,  99}};

			// Rows come in pairs (0–1, 2–3, …, 10–11), one pair per two-ring code, with the same
			// count-then-indices layout. An index's sign is dropped for lookup and is passed to
			// PE_SGN only for the π-meridian rows 14–19 and the pole rows.
			int[,] mfuo1=new int[,] {
                { 5, 14, 19,  2, 13, 14},
				{ 4,     -19, -14,  7,-19, 99}, 
				{ 5,  15, 14,  8, 12, 15},
				{ 4,     -14, -15,  7, -14,99 }, 
				{ 5,  16, 17, 12,  9, 16}, 
				{ 4,     -17, -16, 10, -17,99 }, 
				{ 4,  17, 18, 12, 17, 99 }, 
				{ 5,    -18, -17, 10, 11,  -18 }, 
				{ 4,  18, 15, 12, 18, 99 }, 
				{ 5,    -15, -18, 11, 7, -15 }, 
				{ 5,  14, 19,  2, 8, 14},
				{ 4,    -19, -14,  7, -19, 99}};

			// Two row pairs, for codes 10 and 15. Every row starts and ends on a pole row (20 or
			// 21); for example, row {4, 21, 2, 19, 21} gives edges 21→2, 2→19 and 19→21.
			int[,] mfuo2=new int[,] {
                    { 5, 20, 16,  9, 4, 20, 	 	99},
                    { 5, 20, 4, 10, -16, -20, 		99},
                    { 4, 21, 2, 19, 21, 99, 		99},
                    { 6, -21, -19, 7, 6,   2,  21}};

			m=parm[15];
			i=((int)(m+0.001));
			if ((i<0)||((i>20)&&(i!=106)&&(i!=206)&&(i!=117)&&(i!=217))) i=0;

			// k is the number of rings to allocate, and j is the number of codes to build.
			switch (i)
			{
				case 0:
					k=29;
					j=22;
					midx=mcod;
					break;
				case 6:
				case 10:
				case 15:
				case 16:
				case 18:
				case 19:
				case 20:
				case 106:
					k=2;
					j=1;
					midx[0]=i;
					break;
				default:
					k=1;
					j=1;
					midx[0]=i;
					break;
			}
 
			n= new PeHorizon[k];
			if (n==null)
			{
				return n;
			}
			for (ik = 0; ik < k; ik++)
			{
				n[ik] =new PeHorizon();
			}

			// nblock is the next ring to fill; it advances once per ring across all codes.
			nblock=0; 

			for (idx01 = 0; idx01 < j; idx01++) 
			{
				code = midx[idx01];
				// Each code picks a table and a starting row. Two-ring codes start at an even row
				// of mfuo1 or mfuo2 and also use the row after it.
				switch (code) 
				{
					case 1:
						area = tregion;
						mxidx = mfui01;
						idx02 = 0;
						break;
					case 2:
						area = tregion;
						mxidx = mfui01;
						idx02 = 1;
						break;
					case 3:
						area = tregion;
						mxidx = mfui01;
						idx02 = 2;
						break;
					case 4:
						area = tregion;
						mxidx = mfui01;
						idx02 = 3;
						break;
					case 5:
						area = tregion;
						mxidx = mfui01;
						idx02 = 4;
						break;
					case 7:
						area = tregion;
						mxidx = mfui01;
						idx02 = 5;
						break;
					case 8:
						area = tregion;
						mxidx = mfui01;
						idx02 = 6;
						break;
					case 9:
						area = tregion;
						mxidx = mfui01;
						idx02 = 7;
						break;
					case 11:
						area = tregion;
						mxidx = mfui01;
						idx02 = 8;
						break;
					case 12:
						area = tregion;
						mxidx = mfui01;
						idx02 = 9;
						break;
					case 13:
						area = tregion;
						mxidx = mfui01;
						idx02 = 10;
						break;
					case 14:
						area = tregion;
						mxidx = mfui01;
						idx02 = 11;
						break;
					case 206:
						area = tregion;
						mxidx = mfui01;
						idx02 = 12;
						break;
					case 117:
						area = tregion;
						mxidx = mfui01;
						idx02 = 13;
						break;
					case 217:
						area = tregion;
						mxidx = mfui01;
						idx02 = 14;
						break;
					case 17:
						area = tregion;
						mxidx = mfui01;
						idx02 = 15;
						break;
					case 106:
						area = parea;
						mxidx = mfuo1;
						idx02 = 0;
						break;
					case 16:
						area = parea;
						mxidx = mfuo1;
						idx02 = 2;
						break;
					case 18:
						area = parea;
						mxidx = mfuo1;
						idx02 = 4;
						break;
					case 19:
						area = parea;
						mxidx = mfuo1;
						idx02 = 6;
						break;
					case 20:
						area = parea;
						mxidx = mfuo1;
						idx02 = 8;
						break;
					case 6:
						area = parea;
						mxidx = mfuo1;
						idx02 = 10;
						break;
					case 10:
						area = aarea;
						mxidx = mfuo2;
						idx02 = 0;
						break;
					case 15:
						area = aarea;
						mxidx = mfuo2;
						idx02 = 2;
						break;
				}

                if (area == tregion) 
				{
					id1 = mxidx[idx02, 0];
					ntot = 0;
					for (nn = 1; nn < id1; nn++) 
					{
						id2 = mxidx[idx02, nn];
						id3 = mxidx[idx02,nn+1];

						// dist is seeded with the running dtot and receives this edge's length.
						// Dividing that length by a and converting to degrees gives the edge's
						// arc, and c is four points per degree, rounded, plus one. For example, a
						// 30-degree edge gives c = 121.
						PeDouble dist=new PeDouble();
                        dist.val = dtot;
						PeLineType.geodesic_distance(a, 0.0, nlatlon[id2, 0],nlatlon[id2, 1],
							nlatlon[id3, 0],nlatlon[id3, 1],dist,null,null);
                        dtot = dist.val;

						sbear =(dtot) / a * degree;
						c =(int)(sbear*4.0 +0.5)+1;

						PeLineType.geodesic_densify_segment(a, 0.0,nlatlon[id2, 0],
							nlatlon[id2,1],nlatlon[id3, 0],nlatlon[id3, 1],
							crd, 0.0, c);

						// Only the first c − 1 points are kept, so the end point is not repeated
						// as the next edge's start; the ring is then closed with a copy of its
						// first point.
						for (ncnt = 0; ncnt < (c - 1); ncnt++) 
						{
							boundary[ntot,0] = crd[ncnt,0];
							boundary[ntot,1] = crd[ncnt,1];
							ntot = ntot + 1;
						}
					}
                    boundary[ntot, 0] = boundary[0, 0];
					boundary[ntot,1] = boundary[0, 1];

					lsum = ntot + 1;

					// nump stores k, the total ring count for this call.
					n[nblock].nump=k;
					n[nblock].kind=1;
					n[nblock].inclusive = 1;
					n[nblock].replicate = 0;
					n[nblock].size=lsum;
					n[nblock].coord=new double[(int)n[nblock].size,2];
                    if (n[nblock].coord != null)
                    {
                        for (ik = 0; ik < lsum; ik++)
                        {
                            n[nblock].coord[ik, 0] = boundary[ik, 0];
                            n[nblock].coord[ik, 1] = boundary[ik, 1];
                        }
                    }
                    else
                    {
                        err = true;
                        break;
                    }
					nblock = nblock + 1;
				}
				else if (area == parea) 
				{
					for (i = 0; i < 2; i++) 
					{
						id1 = mxidx[idx02+i, 0];
						ntot = 0;
						for (nn = 1; nn < id1; nn++) 
						{
							id2 = mxidx[idx02+i, nn];
							id3 = mxidx[idx02+i, nn + 1];

							ijm = Math.Abs(id2);
							ijmm = Math.Abs(id3);

							PeDouble dist=new PeDouble();
                            dist.val = dtot;
							PeLineType.geodesic_distance(a, 0.0,nlatlon[ijm, 0],nlatlon[ijm, 1],
								nlatlon[ijmm, 0],nlatlon[ijmm, 1],dist,null,null);
                            dtot = dist.val;

							sbear =(dtot) / a * degree;
							c =(int)(sbear*4.0 +0.5)+1;
							PeLineType.geodesic_densify_segment(a, 0.0,nlatlon[ijm, 0],nlatlon[ijm,1],
								nlatlon[ijmm,0],nlatlon[ijmm,1],crd,0.0,c);

							// An edge between two π-meridian rows has every longitude forced to
							// PE_SGN(π, id2); an edge that only starts on such a row has just its
							// first point forced. The signed table index is what reaches PE_SGN.
							if ((Math.Abs(id2)>13)&((Math.Abs(id3)>13))) 
							{
								for (ik = 0; ik < c; ik++) 
								{
									crd[ik,0] = PeMacros.PE_SGN(Math.PI,id2);
								}
							} 
							else if (Math.Abs(id2) > 13) 
							{
								crd[0,0] = PeMacros.PE_SGN(Math.PI,id2);
							}
							for (ncnt = 0; ncnt < (c - 1); ncnt++) 
							{
								boundary[ntot,0] = crd[ncnt,0];
								boundary[ntot,1] = crd[ncnt,1];
								ntot = ntot + 1;
							}
						}
                        boundary[ntot, 0] = boundary[0, 0];
						boundary[ntot,1] = boundary[0, 1];
						lsum = ntot + 1;
						n[nblock].nump=k;
						n[nblock].kind=1;
						n[nblock].inclusive = 1;
						n[nblock].replicate = 0;
						n[nblock].size=lsum;
						n[nblock].coord=new double[(int)n[nblock].size,2];
						if (n[nblock].coord !=null)
						{
							for(ik=0;ik<lsum;ik++)
							{
								n[nblock].coord[ik,0]=boundary[ik,0];
								n[nblock].coord[ik,1]=boundary[ik,1];
							}
						}
						else
						{
							err = true;
							break;
						}
						nblock = nblock + 1;
					}
				} 
				else if (area == aarea) 
				{
					for (i = 0; i < 2; i++) 
					{
						id1 = mxidx[idx02+i, 0];
						ntot = 0;
						for (nn = 1; nn < id1; nn++) 
						{
							id2 = mxidx[idx02+i, nn];
							id3 = mxidx[idx02+i, nn + 1];

							ijm = Math.Abs(id2);
							ijmm = Math.Abs(id3);

							PeDouble dist=new PeDouble();
                            dist.val = dtot;
							PeLineType.geodesic_distance(a, 0.0,nlatlon[ijm, 0],nlatlon[ijm, 1],
								nlatlon[ijmm, 0],nlatlon[ijmm, 1],dist,null,null);
                            dtot = dist.val;

							sbear =(dtot) / a * degree;
							c =(int)(sbear*4.0 +0.5)+1;
							PeLineType.geodesic_densify_segment(a, 0.0,nlatlon[ijm, 0],nlatlon[ijm,1],
								nlatlon[ijmm,0],nlatlon[ijmm,1],crd,0.0,c);

							// When one end of an edge is a pole row (index above 19), every
							// longitude on the edge is forced. It becomes PE_SGN(π, id3) if the
							// other end is a π-meridian row, and otherwise the other end's
							// longitude, so the edge follows one meridian. A non-pole edge that
							// starts on a π-meridian row has only its first point forced.
							if ((Math.Abs(id2)>19)&(Math.Abs(id3)>13)) 
							{
								for (ik = 0; ik < c; ik++) 
								{
									crd[ik,0] = PeMacros.PE_SGN(Math.PI,id3);
								}
							} 
							else if ((Math.Abs(id2)>19)&(Math.Abs(id3) <14)) 
							{
								for (ik = 0; ik < c; ik++) 
								{
									crd[ik,0] = nlatlon[ijmm,0];
								}
							} 
							else if ((Math.Abs(id2)>13)&(Math.Abs(id3)>19)) 
							{
								for (ik = 0; ik < c; ik++) 
								{
									crd[ik,0] = PeMacros.PE_SGN(Math.PI,id3);
								}
							} 
							else if ((Math.Abs(id2)<14)&(Math.Abs(id3)>19)) 
							{
								for (ik = 0; ik < c; ik++) 
								{
									crd[ik,0] = nlatlon[ijm,0];
								}
							} 
							else if (Math.Abs(id2) > 13) 
							{
								crd[0,0] = PeMacros.PE_SGN(Math.PI,id2);
							}

							// The first edge drops its first point, which is the starting pole,
							// and only the last edge keeps its final point. Joints between edges
							// are therefore written once.
							if (nn == 1) 
							{
								beg = 1;
							} 
							else 
							{
								beg = 0;
							}
							if (nn == (id1 - 1)) 
							{
								end = c;
							} 
							else 
							{
								end = c - 1;
							}

							for (ncnt = beg; ncnt < end; ncnt++) 
							{
								boundary[ntot,0] = crd[ncnt,0];
								boundary[ntot,1] = crd[ncnt,1];
								ntot = ntot + 1;
							}
						}
						// Adds a point at the first longitude and the last point's latitude, then
						// the closing copy of the first point. The ring thus runs along the pole's
						// latitude between two longitudes rather than meeting at a single pole
						// point.
						boundary[ntot,0] = boundary[0, 0];
						boundary[ntot,1] = boundary[ntot-1, 1];

						ntot=ntot+1;
						boundary[ntot,0] = boundary[0, 0];
						boundary[ntot,1] = boundary[0, 1];

						lsum = ntot + 1;
						n[nblock].nump=k;
						n[nblock].kind=1;
						n[nblock].inclusive = 1;
						n[nblock].replicate = 0;
						n[nblock].size=lsum;
						n[nblock].coord=new double[(int)n[nblock].size,2];
						if (n[nblock].coord !=null)
						{
							for(ik=0;ik<lsum;ik++)
							{
								n[nblock].coord[ik,0]=boundary[ik,0];
								n[nblock].coord[ik,1]=boundary[ik,1];
							}
						}
						else
						{
							err = true;
							break;
						}
						nblock = nblock + 1;
					}
				} 
                if (err) 
				{
					break;
				}
			}
 
            // On failure, every ring built so far is dropped and null is returned.
            if (err)
            {
                for (i = nblock - 1; i >= 0; i--)
                {
                    n[i].coord = null;
                }
                n = null;
            }
            // replicate from longitude signs, as in horizonGCS: both signs give 3, only positive
            // gives 2, and anything else gives 1.
            if (n != null)
            {
                for (nblock = 0; nblock < k; nblock++)
                {
                    arcmin = false;
                    arcmax = false;
                    lsum = n[nblock].size;
                    for (i = 0; i < lsum; i++)
                    {
                        if (arcmin && arcmax)
                            break;
                        if (n[nblock].coord[i, 0] > 0.0)
                            arcmin = true;
                        else if (n[nblock].coord[i, 0] < 0.0)
                            arcmax = true;
                    }
                    if (arcmin && arcmax)
                        n[nblock].replicate = 3;
                    else
                        n[nblock].replicate = arcmin ? 2 : 1;
                }
            }

			return n;
		}
		/// <summary>
		/// Projected raster rings. It reruns horizonGCSraster with the same arguments and copies
		/// each geographic ring, in order, into a new ring. PePrjFuller.forward then receives that
		/// ring with myparm[15] set to the ring's own code. The ring counts per code here (fn and
		/// k) must match horizonGCSraster's, because nblock indexes sp and n together.
		/// </summary>
		internal static PeHorizon[] horizonPCSraster (
			double[] sph,
			double[] parm) 
		{
			PeHorizon[] sp			=null;
			PeHorizon[] n				=null;
			double a			=sph[0];

			// Only myparm[15] is written; it carries the code for each forward call.
			double[] myparm =new double[16];

			double mmy;
			int fm = 0, fn = 0, l = 0, k = 0,
				idx01=0, idx02=0, nblock=0,err=0;
			int i, j, nn, n01, mode;
			const int range=0,
					  one=1,
					  two=2;

			int      [] mcod=new int[100];

			int[] mfui=new int[]{     
                        1, 2, 3, 4, 5, 106, 7, 8, 9, 11, 12, 13, 14, 117, 217, 206, 16, 18, 19, 20, 10, 15
			} ;
 
			myparm [15] = parm [15];
			mmy = parm [15];
            fm = ((int)(mmy + 0.001));
			if ((fm<0)||((fm>20)&&(fm!=106)&&(fm!=206)&&(fm!=117)&&(fm!=217)))
				fm=0;
			// Same selector rules and ring counts as horizonGCSraster; mcod[idx02] writes slot 0
			// because idx02 is still 0 here.
			switch (fm)
			{
				case 0:
					fn=29;
					l=22;
					mcod=mfui;
					break;
				case 6:
				case 10:
				case 15:
				case 16:
				case 18:
				case 19:
				case 20:
				case 106:
					fn=2;
					l=1;
					mcod[idx02]=fm;
					break;
				default:
					fn=1;
					l=1;
					mcod[idx02]=fm;
					break;
			}

            // If the geographic rings cannot be built, null is returned.
            sp = horizonGCSraster(sph, parm);
            if (sp == null)
            {
                return n;
            }

		    //C Effectively, the only horizon we need is the one in n

			n=new PeHorizon[fn];
			if(n==null)
			{
				for(idx01=0;idx01<fn;idx01++)
				{
					sp[idx01].coord=null;
				}
				sp=null;
				return n;
			}
			for(idx01=0;idx01<fn;idx01++)
			{
				n[idx01]=new PeHorizon();
			}
			nblock=0;
			for(idx01=0;idx01<l;idx01++)
			{
				fm=mcod[idx01];
		  		// mode one copies two rings whole; mode two (6, 10, 15) copies two rings with one
		  		// vertex dropped from each; range copies one ring whole.
		  		switch(fm)
				{
					case 16:
					case 18:
					case 19:
					case 20:
					case 106:
						mode=one;
						k=2;
						break;

					case 6:
					case 10:
					case 15:
						mode=two;
						k=2;
						break;

					default:
						mode=range;
						k=1;
						break;
				}

				for(j=0;j<k;j++)
				{
					nn=sp[nblock].size;
					// In mode two the second-to-last vertex is dropped. With nn = 100, points 0–98
					// are copied, then slot 98 is overwritten by sp's closing point 99, giving 99
					// points. For codes 10 and 15, the dropped vertex is the first-longitude,
					// last-latitude point that horizonGCSraster adds before closing.
					n01=mode==two?nn-1:nn;
					n[nblock].nump = fn;
					n[nblock].kind = 1;
					n[nblock].inclusive = 1;
					n[nblock].replicate = 0;
					n[nblock].size=n01;
					n[nblock].coord=new double[(int)n[nblock].size, 2];
					if (n[nblock].coord!=null)
					{
						for(i=0;i<n01;i++)
						{
							n[nblock].coord[i,0]=sp[nblock].coord[i,0];
							n[nblock].coord[i,1]=sp[nblock].coord[i,1];
						}

						if(mode==two)
						{
							i=n01-1;
							idx02=nn-1;
							n[nblock].coord[i,0]=sp[nblock].coord[idx02,0];
							n[nblock].coord[i,1]=sp[nblock].coord[idx02,1];
						}
                        // The ring's own code is passed rather than the call's selector, so under
                        // selector 0 each of the 29 rings reaches forward with its own code.
                        myparm[15] = fm;
						PePrjFuller.forward(sph, myparm, n[nblock].size, n[nblock].coord, null, null);
					}
					else
					{
						err= 1;
						break;
					}
	                nblock=nblock+1;
				}
				if (err>0) 
					break;
			}
			// sp's rings are released whether or not copying failed.
			for(idx01=0;idx01<fn;idx01++)
			{
				sp[idx01].coord=null;
			}
			sp=null;
            if (err > 0)
            {
                for (idx01 = nblock - 1; idx01 >= 0; idx01--)
                {
                    n[idx01].coord = null;
                }
                n = null;
            }
			return n;
		}
		/// <summary>
		/// Fills parameter slots 0, 1 and 15 from PeParmList by fixed ids; slot 15 is the one every
		/// builder reads as the selector. Returns 3, the number of slots filled.
		/// </summary>
		internal static int defaults(PeParameter[] parms)
		{
			parms[0]=PeParmList.getParameter(100001);
			parms[1]=PeParmList.getParameter(100002);
			parms[15]=PeParmList.getParameter(100036);
			return 3;
		}
		/// <summary>
		/// Fills PCS info from the same parm[15] selector. Selector 0 alone marks the horizon edge
		/// as duplicated and the horizon as the entire world. Selectors 0 and 117 clear
		/// is_horizon_convex_hull, matching horizonPCS, which returns a triangle for every other
		/// code. The remaining flags and pole fields are fixed whatever the selector.
		/// </summary>
		internal static int pcsinfo(
		    PePCSInfo pcsinfo,
			PeProjcs projcs, 
			double[] sph, 
			double ang, double[] parm)
		{
			pcsinfo.north_pole_location = 2;
			pcsinfo.north_pole_geometry = 1;
            pcsinfo.south_pole_location = 2;
            pcsinfo.south_pole_geometry = 1;

            int sh;
            sh = ((int)(parm[15] + 0.001));
            if ((sh < 0) || ((sh > 20) && (sh != 106) && (sh != 206) && (sh != 117) && (sh != 217)))
                sh = 0;

            pcsinfo.is_horizon_edge_duplicated = (sh != 0) ? false : true;

			switch(sh)
			{
				case 0:
				case 117:
					pcsinfo.is_horizon_convex_hull = false;
					break;

				default:
			        pcsinfo.is_horizon_convex_hull  = true;
					break;
			}
			pcsinfo.is_entire_world = (sh != 0) ? false : true;
			pcsinfo.is_densification_needed= true;
			pcsinfo.is_central_meridian_vertical = false;
			pcsinfo.is_gcs_horizon_multi_overlap = true;

		   // 85 degrees, through PE_DEG_TO_RAD, divided by ang. For example, ang = 1 gives about
		   // 1.4835, and ang = π/180 gives 85.
		   pcsinfo.central_meridian = (PeMacros.PE_DEG_TO_RAD(85.0))/ang; 

            return 0;
         }
      }
   }
}
