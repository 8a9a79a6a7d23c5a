/*
 * Converts arrays of geographic coordinates in place, in radians with longitude in column 0 and
 * latitude in column 1, by two methods: an NTv2 grid shift and a seven-parameter Bursa-Wolf
 * transform. For NTv2, the constants callback loads a .gsb file into an ntv2_hdr in a fixed order
 * (overview header, then each sub-grid, then parent/child links) and keeps it in PeConstants.
 * Forward and inverse fetch that header, use find_rec to pick a grid for each point, and get the
 * shift by bilinear interpolation in calculate_shift. The inverse repeats the forward shift until
 * it reproduces the input point. Bursa-Wolf goes through Cartesian coordinates, using a scaled
 * rotation matrix and a translation between the two ellipsoids.
 */
using System;

namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Custom non-datum geographic transformation methods.
	/// </summary>
	internal class PeMthNTv2
	{
		/// <summary>
		/// NTv2
		/// </summary>
		internal static PeMethListEntry vector =
			new PeMethListEntry(
				9615, // EPSG
				"EPSG",
				"7.8.4",
				"NTv2",
				new PeMethodFunction(forward),
				new PeMethodFunction(inverse),
				new PeGTConstFunction(constants),
				new PeGTDefaultsFunction(defaults));

		/// <summary>
		/// Adapter for the method table: sph1, sph2, parm and h are not used, and the result is the
		/// number of points that were shifted.
		/// </summary>
		internal static int forward(
			PeGeogtran geogtran,
			double[] sph1, double[] sph2,
			double[] parm,
			int n, double[,] coord, double[] h)
		{
			return PeNTv2.forward(geogtran, n, coord);
		}

		internal static int inverse(
			PeGeogtran geogtran,
			double[] sph1, double[] sph2,
			double[] parm,
			int n, double[,] coord, double[] h)
		{
			return PeNTv2.inverse(geogtran, n, coord);
		}
		
		/// <summary>
		/// The PeConstants built here holds the loaded grid file, which forward and inverse later
		/// read back from the geogtran.
		/// </summary>
		internal static PeConstants constants(string dataset_name)
		{
			return PeNTv2.constants(dataset_name, 
				"ntv2");
		}

		/// <summary>
		/// Fills only slot 15 with the grid-file parameter and returns 1, the count of parameters
		/// set, just as the Bursa-Wolf defaults return 7.
		/// </summary>
		internal static int defaults(PeParameter[] parms)
		{
			parms[15] =
				PeParmList.getParameter(100047); // NTv2 File
			return 1;
		}
	}

	internal class PeNTv2
	{
		/// <summary>
		/// Returns 0 when no grid file is loaded. A point that lies in no grid and not near one is
		/// left unchanged and not counted, so the result can be less than n.
		/// </summary>
		internal static int forward(
			PeGeogtran geogtran,
			int n, double[,] coord)
		{
			PeConstants pgc = geogtran.getGTConstants();
			if (pgc == null)
			{
				return 0;
			}
			ntv2_hdr p = (ntv2_hdr) pgc.getData();
			if(p == null)
			{
				return 0;
			}
			int i;
			// Reused for every point; each find_rec call overwrites it with that point's status.
			PeInteger sts = new PeInteger();
			int nproc = 0;

			for(i=0; i<n; i++)
			{
				ntv2_rec rec;
				double lon, lat;
				double dlon, dlat;
				double olon, olat;
				double x_sec, y_sec;
				int ilon, ilat;
				double x_cellfrac, y_cellfrac;
				int move_shift_horz = 0;
				int move_shift_vert = 0;

				lon = PeMacros.PE_RAD_TO_DEG(coord[i,0]);
				lat = PeMacros.PE_RAD_TO_DEG(coord[i,1]);
				rec = p.find_rec(lon, lat, sts);
				if(rec != null)
				{
					// Columns are counted from lon_max and rows from lat_min. Example: lon_max
					// -60, lon_inc 0.5 and lon -61.25 give x_sec 2.5, so column 2 with fraction
					// 0.5.
					x_sec = (rec.lon_max-lon)/rec.lon_inc;
					y_sec = (lat-rec.lat_min)/rec.lat_inc;

					// A cast truncates toward zero, so -0.4 would become 0 and give a negative
					// fraction.
					ilon = (int)x_sec;
					ilat = (int)y_sec;

					//truncate near 0 to -1
					if(sts.val == 5)
					{
						// With status 5 the point can lie up to one increment outside the grid.
						// x_sec -0.4 becomes column -1 with fraction 0.6, which keeps the fraction
						// in [0,1).
						ilon = (x_sec<0)? -1:(int)x_sec;
						ilat = (y_sec<0)? -1:(int)y_sec;
					}

					//x_cellfrac and y_cellfrac should be within cell bounds
					x_cellfrac = x_sec-ilon;
					y_cellfrac = y_sec-ilat;
				
					if(sts.val == 5)
					{
						// The index is clamped to [0, ncols-2] so that the next column and row
						// still exist. The move flags tell calculate_shift which side the point is
						// off, so it can fade the shift out across that border band. The fractions
						// were taken before clamping on purpose.
						move_shift_horz = (ilon<0)? 1:((ilon>rec.ncols-2)? -1:0);
						move_shift_vert = (ilat<0)? -1:((ilat>rec.nrows-2)? 1:0);
						ilon = (ilon<0)? 0:((ilon>rec.ncols-2)? rec.ncols-2:ilon);
						ilat = (ilat<0)? 0:((ilat>rec.nrows-2)? rec.nrows-2:ilat);
					}

					// Coordinate type 0 is the longitude shift and 1 the latitude shift, both in
					// arc seconds after dat_conv.
					dlon = p.calculate_shift(rec, sts.val, 
						ilon, ilat,
						move_shift_horz, move_shift_vert,
						x_cellfrac, y_cellfrac, 0);

					dlat = p.calculate_shift(rec, sts.val, 
						ilon, ilat,
						move_shift_horz, move_shift_vert,
						x_cellfrac, y_cellfrac, 1);

					// Dividing by 3600 turns arc seconds into degrees. The longitude shift keeps
					// the file's sign while the grid bounds were negated, so it is subtracted.
					olon = lon - dlon/3600.0;
					olat = lat + dlat/3600.0;
					coord[i,0] = PeMath.delta(PeMacros.PE_DEG_TO_RAD(olon));
					coord[i,1] = PeMacros.PE_DEG_TO_RAD(olat);
					nproc++;
				}
			}
			return nproc;
		}

		/// <summary>
		/// Inverts the grid shift by fixed-point iteration. The estimate m starts at the target,
		/// the forward shift of m is compared with the target, and m is moved by the miss. Example:
		/// target lon -70.000, first pass lands at -70.002, so m becomes -69.998; if the shift
		/// there is the same, the next pass lands on -70.000 and the loop stops.
		/// </summary>
		internal static int inverse(
			PeGeogtran geogtran,
			int n, double[,] coord)
		{
			PeConstants pgc = geogtran.getGTConstants();
			if (pgc == null)
			{
				return 0;
			}
			ntv2_hdr p = (ntv2_hdr)pgc.getData();
			if(p == null)
			{
				return 0;
			}
			int i;
			PeInteger sts = new PeInteger();
			int nproc = 0;

			for(i=0; i<n; i++)
			{
				ntv2_rec rec;
				double dlon, dlat;
				double mlon, mlat;
				double elon, elat;
				double olon, olat;
				double x_sec, y_sec;
				int ilon, ilat;
				int msh=0, msv=0;
				double x_cellfrac, y_cellfrac;
				double delta;
				int cnt = 0;

				olon = mlon = PeMacros.PE_RAD_TO_DEG(coord[i,0]);
				olat = mlat = PeMacros.PE_RAD_TO_DEG(coord[i,1]);
				while(true)
				{
					// The grid is looked up again on each pass because moving the estimate can
					// carry it into another sub-grid or off all grids.
					rec = p.find_rec(mlon, mlat, sts);
					if(rec == null)
					{
						break;
					}

					x_sec = (rec.lon_max-mlon)/rec.lon_inc;
					y_sec = (mlat-rec.lat_min)/rec.lat_inc;

					ilon = (int)x_sec;
					ilat = (int)y_sec;

					//truncate near 0 to -1
					if(sts.val == 5)
					{
						ilon = (x_sec<0)? -1:(int)x_sec;
						ilat = (y_sec<0)? -1:(int)y_sec;
					}

					//x_cellfrac and y_cellfrac should be within cell bounds
					x_cellfrac = x_sec-ilon;
					y_cellfrac = y_sec-ilat;
				
					if(sts.val == 5)
					{
						msh = (ilon<0)? 1:((ilon>rec.ncols-2)? -1:0);
						msv = (ilat<0)? -1:((ilat>rec.nrows-2)? 1:0);
						ilon = (ilon<0)? 0:((ilon>rec.ncols-2)? rec.ncols-2:ilon);
						ilat = (ilat<0)? 0:((ilat>rec.nrows-2)? rec.nrows-2:ilat);
					}

					dlon = p.calculate_shift(rec, sts.val, 
						ilon, ilat,
						msh, msv,
						x_cellfrac, y_cellfrac, 0);
					dlat = p.calculate_shift(rec, sts.val, 
						ilon, ilat,
						msh, msv,
						x_cellfrac, y_cellfrac, 1);
						
					elon = mlon-dlon/3600.0;
					elat = mlat+dlat/3600.0;
					delta = elon-olon;
					cnt++;
					// The loop stops when both misses pass PE_ZERO, or after 51 passes; in the
					// second case the last estimate is still written and counted.
					if (PeMacros.PE_ZERO(delta) && 
						PeMacros.PE_ZERO(elat-olat)||cnt>50)
					{
						break;
					}

					mlon = mlon-delta;
					mlat = mlat-(elat-olat);
				}

				// cnt stays 0 only when the first lookup found no grid; such a point is left
				// unchanged. A point lost on a later pass gets its last estimate.
				if(cnt>0)
				{
					coord[i,0] = PeMath.delta(PeMacros.PE_DEG_TO_RAD(mlon));
					coord[i,1] = PeMacros.PE_DEG_TO_RAD(mlat);
					nproc++;
				}
			}
			return nproc;
		}

		/// <summary>
		/// On a failed load the partial header is released and null is returned; forward and
		/// inverse return 0 when there are no constants.
		/// </summary>
		internal static PeConstants constants(
			string dataset_name, string directory)
		{
			ntv2_hdr p = new ntv2_hdr();

			if(p.load("ntv2", dataset_name)!=0)
			{
				p.Delete();
				return null;
			}
			PeConstants pc = new PeConstants();

			pc.setData(p);
			return pc;
		}
	}

	/// <summary>
	/// One sub-grid. Bounds are in degrees, shifts are in arc seconds, and nodes are stored row by
	/// row from lat_min, with columns counted from lon_max. A grid is linked to its parent, to its
	/// first child through sub, and to the next grid at its own level through next.
	/// </summary>
	internal class ntv2_rec
	{
		//The name of this grid shift record.
		internal string record_name;

		//The name of the NEXT HIGHER grid shift record that 
		//encompasses this grid.
		internal string parent_name;

		//The in-memory pointer to the higher-level grid
		internal ntv2_rec parent; 

		//The in-memory pointer to a lower-level grid that is 
		//totally contained within the current grid.
		internal ntv2_rec sub;

		//(not NTv2) The in-memory poiter to the next record 
		//within the same file - record of same level
		internal ntv2_rec next;

		//number of records with this as parent record
		internal int num_subs; 
      
		//index of this record in records list
		internal int rec_num;
		//The number of shift grid points (nodes) in this sub-grid 
		//(= GS_COUNT for this sub-grid or GRID_COUNT 
		//from the data overview).
		internal int num;

		//The number of parallels in the subgrid.
		internal int nrows;

		//The number of meridians in the subgrid.
		internal int ncols;

		/// <summary>
		/// Set in readSF after hdr_conv. Both longitude bounds are the file's values negated, which
		/// is why column 0 sits at lon_max.
		/// </summary>
		internal double lat_min;
		internal double lat_max;
		internal double lat_inc;
		internal double lon_min;
		internal double lon_max;
		internal double lon_inc;

		/// <summary>
		/// Parallel arrays of num entries, indexed irow*ncols+icol by get_shift.
		/// </summary>
		internal float[] lon_shifts;
		internal float[] lat_shifts;

		internal ntv2_rec()
		{
			record_name = null;
			parent_name = null;
			parent = null;
			sub = null;
			next = null;
			num_subs = 0;
			rec_num = 0;
		 	num = 0;
			nrows = 0;
			ncols = 0;
			lat_min = 0.0;
		 	lat_max = 0.0;
		 	lat_inc = 0.0;
		 	lon_min = 0.0;
			lon_max = 0.0;
			lon_inc = 0.0;
							
			lon_shifts = null;
			lat_shifts = null;
		}
	}

	/// <summary>
	/// Holds a whole loaded grid file. recs keeps every sub-grid in file order, while first_parent
	/// starts the linked list of top-level grids that find_rec walks. The fp and ns readers exist
	/// only while load runs.
	/// </summary>
	internal class ntv2_hdr
	{
		internal string filename;
		internal int num_recs;
		internal int num_parents;

    /// <summary>
    /// Set when the four bytes after the first integer are zero. Integer fields then take 8 bytes,
    /// and every integer read skips 4 more.
    /// </summary>
    internal bool pads_present;

		//Parse units in header file to corresponding multiplier of degrees.
		internal double hdr_conv;

		//Parse units in data file to corresponding multiplier of degrees.
		internal double dat_conv;

		internal ntv2_rec[] recs;
		internal ntv2_rec first_parent;
		internal PeBinaryStream fp;
		internal ntv2_stream ns;

		internal ntv2_hdr()
		{
			num_recs = 0;
			num_parents = 0;

			pads_present = false;

			hdr_conv = 0;
			dat_conv = 0;
			recs = null;
			first_parent = null;
			fp = null;
			ns = null;
		}

		/// <summary>
		/// Closes the file if a failed load left it open, and drops the shift arrays and records.
		/// </summary>
		internal void Delete()
		{
			if(ns != null)
			{
				ns.close();
				ns = null;
			}
			fp = null;
			if(recs != null)
			{
				int i;
				for(i=0; i<num_recs; i++)
				{
					recs[i].lon_shifts = null;
					recs[i].lat_shifts = null;
					recs[i] = null;
				}
				recs = null;
			}
		}
		
		private int open(string directory, string dataset) 
		{
			ns = new ntv2_stream();
			if(ns.open(directory, dataset)!=0)
			{
				return -1;
			}
			filename = ns.filename;
			fp = new PeBinaryStream(ns.isData);

			return 0;
		}

		/// <summary>
		/// Only the first 8 characters are checked, so the string must be at least 8 long. From the
		/// first character outside 32..127 on, every character up to index 7 becomes a space.
		/// Example: "AB\0CDEFG" becomes "AB      ". Later characters are kept as they are.
		/// </summary>
		private string cleanup(string str)
		{
			char[] chars = new char[str.Length];
			bool found_bad = false;

			str.CopyTo(0, chars, 0, str.Length);
			for(int i=0; i<8; i++)
			{
				if (found_bad)
				{
					chars[i] = ' ';
				}
				else if (chars[i] < 32 || chars[i] > 127)
				{
					chars[i] = ' ';
					found_bad = true;
				}
			}
			return new string(chars);
		}

		/// <summary>
		/// Reads the overview header, which is made of 8-byte keywords each followed by a value.
		/// The first value must be 11. If it is not, the byte order is flipped and checked again,
		/// and the flip then applies to every *Flip read.
		/// </summary>
		private int readOV()
		{
			string sp;
			int test1;
			int test2;
			try
			{
				fp.skip(8);
				test1 = fp.readInt();
				if(test1!=11)
				{
					fp.setFlip(true);
					test1 = PeSwap.pe_swap4_int(test1);
					if(test1!=11)
					{
						return -1;
					}
				}

				// In the padded layout this is the zero pad. Otherwise it is the first half of the
				// next keyword, which is why the skip below is 4 rather than 8.
				test2 = fp.readInt();
				if(test2==0)
				{
					pads_present = true;
				}

				fp.skip(pads_present ? 8:4);
				// The second count field must also read 11.
				if(fp.readIntFlip()!=11)
				{
					return -1;
				}

				if(pads_present)
				{
					fp.skip(4);
				}

				fp.skip(8);

				num_recs = fp.readIntFlip();
				if(pads_present)
				{
					fp.skip(4);
				}
				if(num_recs<=0)
				{
					return -1;
				}
				fp.skip(8);

				// An 8-character units name, such as "DEGREES ", compared with its trailing space
				// after cleanup.
				sp = fp.readString(8);

				// The remaining fourteen 8-byte fields of the overview are skipped unread.
				fp.skip(8);
				fp.skip(8);
				fp.skip(8);
				fp.skip(8);
				fp.skip(8);
				fp.skip(8);
				fp.skip(8);
				fp.skip(8);
				fp.skip(8);
				fp.skip(8);
				fp.skip(8);
				fp.skip(8);
				fp.skip(8);
				fp.skip(8);
			}
			catch(System.IO.IOException)
			{
				return -1;
			}

			sp = cleanup(sp).ToUpper();
			// hdr_conv turns header values into degrees and dat_conv turns shifts into arc
			// seconds. Example for MINUTES: a header value of 90 becomes 1.5 degrees, and a shift
			// of 0.5 becomes 30 seconds.
			if(sp.Equals("SECONDS "))
			{
				hdr_conv = (1.0)/(60*60);
				dat_conv = 1.0;
			}
			else if(sp.Equals("MINUTES "))
			{
				hdr_conv = (1.0)/60;
				dat_conv = 60.0;
			}
			else if(sp.Equals("DEGREES "))
			{
				hdr_conv = 1.0;
				dat_conv = 3600.0;
			}
			else if(sp.Equals("RADIANS "))
			{
				hdr_conv = (180.0)/PeDefs.PE_PI;
				dat_conv = (180.0*60.0*60.0)/PeDefs.PE_PI;
			}
			else
			{
				return -1;
			}

			recs = new ntv2_rec[num_recs];
			if(recs == null)
			{
				return -1;
			}

			int i;

			// Every record is created here, before any sub-grid is read, so load and Delete can
			// index all num_recs entries.
			for(i=0; i<num_recs; i++)
			{
				recs[i] = new ntv2_rec();
				recs[i].rec_num = i;
			}
			return 0;
		}

		/// <summary>
		/// Reads one sub-grid header and then its nodes, in the fixed order that load needs. Field
		/// keywords and unused fields are skipped by size.
		/// </summary>
		private int readSF(ntv2_rec rec)
		{
			try
			{
				fp.skip(8);

				rec.record_name = fp.readString(8);
				rec.record_name = cleanup(rec.record_name);

				fp.skip(8);

				rec.parent_name = fp.readString(8);
				rec.parent_name = cleanup(rec.parent_name);

				fp.skip(8);

				fp.skip(8);
				fp.skip(8);
				fp.skip(8);
				fp.skip(8);

				rec.lat_min = fp.readDoubleFlip();
				rec.lat_min *= hdr_conv;

				fp.skip(8);

				rec.lat_max = fp.readDoubleFlip();
				rec.lat_max *= hdr_conv;

				fp.skip(8);

				// The first longitude bound read becomes lon_max once negated, and the second
				// becomes lon_min. File values 60 then 70 give lon_max -60 and lon_min -70.
				rec.lon_max = fp.readDoubleFlip();
				rec.lon_max *= hdr_conv;
				rec.lon_max = -rec.lon_max;

				fp.skip(8);

				rec.lon_min = fp.readDoubleFlip();
				rec.lon_min *= hdr_conv;
				rec.lon_min = - rec.lon_min;

				fp.skip(8);

				rec.lat_inc = fp.readDoubleFlip();
				rec.lat_inc *= hdr_conv;

				fp.skip(8);

				rec.lon_inc = fp.readDoubleFlip();
				rec.lon_inc *= hdr_conv;

				fp.skip(8);

				rec.num = fp.readIntFlip();

				if(pads_present)
				{
					fp.skip(4);
				}

				// Adding .5 rounds to the nearest count despite floating error, and +1 turns
				// intervals into nodes. Example: lat 45..46 with inc 0.25 gives 4+1 = 5 rows.
				rec.nrows=(int)((((rec.lat_max-rec.lat_min)/rec.lat_inc)+.5))+1;
				rec.ncols=(int)((((rec.lon_max-rec.lon_min)/rec.lon_inc)+.5))+1;

				rec.lon_shifts = new float[rec.num];
				rec.lat_shifts = new float[rec.num];
				if(rec.lon_shifts == null || rec.lat_shifts == null) 
				{
					return -1;
				}
				int i;
				for(i=0; i<rec.num; i++)
				{
					// Each node stores its latitude shift before its longitude shift, followed by
					// 8 bytes that are skipped.
					rec.lat_shifts[i] = (float)(fp.readFloatFlip()*dat_conv);
					rec.lon_shifts[i] = (float)(fp.readFloatFlip()*dat_conv);

					fp.skip(8);             //s accuracy
				}
			}
			catch(System.IO.IOException)
			{
				return -1;
			}

			return 0;
		}

		/// <summary>
		/// Two passes. First, records whose parent is "NONE    " are chained through next in file
		/// order as the top-level list. Every other record gets the first other record with a
		/// matching name as its parent, and that parent's num_subs goes up. Second, each record's
		/// children are chained through next, and sub points to the first child. Top-level records
		/// are never children, so the two uses of next do not collide.
		/// </summary>
		private int fix_ptrs()
		{
			int i;
			int j;
			ntv2_rec prev;

			prev = null;
			for(i=0; i<num_recs; i++)
			{
				ntv2_rec rec = recs[i];
				if(rec.parent_name.Equals("NONE    "))
				{
					num_parents++;
					if(prev != null)
					{
						prev.next = rec;
					}
					else
					{
						first_parent = rec;
					}
					prev = rec;
				}
				else
				{
					// A record naming itself as parent, or naming an unknown parent, fails the
					// whole load.
					if(rec.parent_name.Equals(rec.record_name))
					{
						return -1;
					}
					ntv2_rec parent = null;
					for(j=0; j<num_recs; j++)
					{
						if(i!=j)
						{
							ntv2_rec trec = recs[j];
							if(rec.parent_name.Equals(trec.record_name))
							{
								parent = trec;
								break;
							}
						}
					}
					if(parent==null)
					{
						return -1;
					}
					rec.parent = parent;
					parent.num_subs++;
				}
			}
			// With no top-level grid, find_rec would have nothing to search.
			if(first_parent==null)
			{
				return -1;
			}

			for(i=0; i<num_recs; i++)
			{
				ntv2_rec rec = recs[i];
				prev = null;
				for(j=0; j<num_recs; j++)
				{
					if(i!=j)
					{
						ntv2_rec trec = recs[j];
						if(trec.parent == rec)
						{
							if(rec.sub == null)
							{
								rec.sub = trec;
							}
							if(prev != null)
							{
								prev.next = trec;
							}
							prev = trec;
						}
					}
				}
			}
			return 0;
		}

		/// <summary>
		/// The file is closed here only on success. After a failure, constants calls Delete to
		/// close it.
		/// </summary>
		internal int load(string directory, string dataset)
		{
			if(open(directory, dataset)!=0)
			{
				return -1;
			}
			if(readOV()!=0)
			{
				return -1;
			}

			int i;
			for(i=0; i<num_recs; i++)
			{
				if(readSF(recs[i])!=0)
				{
					return -1;
				}
			}

			if(fix_ptrs()!=0)
			{
				return -1;
			}
			ns.close();
			ns = null;
			fp = null;
			return 0;
		}

		/// <summary>
		/// First scans the top-level grids. An interior hit stops the scan with status 1; otherwise
		/// the lowest border status wins. The near-grid status 5 is used only when no border
		/// matched, and the grid with the most axes inside wins, with later grids winning ties. If
		/// the grid found has children and status is not 5, it then searches downward. status gets
		/// 0 and null is returned when nothing matches.
		/// </summary>
		internal ntv2_rec find_rec(double lon, double lat, PeInteger status)
		{
			ntv2_rec rec1;
			ntv2_rec found_rec = null;
			bool same;
			int sts = 6;
			int lsts = 6;

			//status == 0:	not in subgrid
			//          1:	inside
			//          2:	lat==top, lon within
			//          3:	lon==right, lat within
			//          4:	lon==right, lat==top
			//          5:	near the grid
			//          6:	don't know this one
			int pane = 0;
			//Find the sub-grid that contains the position or is closest to it

			rec1 = first_parent;
			while(rec1 != null)
			{
				// Half-open bounds give each interior point to exactly one grid where grids meet;
				// points on the top or left edge are left to the border tests below.
				if (lat < rec1.lat_max && lat >= rec1.lat_min &&
					lon <= rec1.lon_max && lon > rec1.lon_min)
				{
					found_rec = rec1;
					sts = 1;
					break;
				}
				if (lon <= rec1.lon_max && lon > rec1.lon_min &&
					lat == rec1.lat_max && sts > 2)
				{
					//2
					found_rec = rec1;
					sts = 2;
				}
				else if (lon == rec1.lon_min && 
					lat >= rec1.lat_min && lat < rec1.lat_max && sts > 3)
				{
					//3
					found_rec = rec1;
					sts = 3;
				}
				else if (lon == rec1.lon_min && 
					lat == rec1.lat_max && sts > 4) 
				{
					//4
					found_rec = rec1;
					sts = 4;
				}
				else if (lon > rec1.lon_min - rec1.lon_inc &&
					lon < rec1.lon_max + rec1.lon_inc &&
					lat > rec1.lat_min - rec1.lat_inc &&
					lat < rec1.lat_max + rec1.lat_inc &&
					sts > 5)
				{
					// goodness is 1, 2 or 3: one point plus one for each axis whose bounds hold
					// the point. The >= test lets a later grid win a tie.
					sts = 5;
					int goodness=1;
					if(lon >= rec1.lon_min && lon <= rec1.lon_max)
					{
						goodness++;
					}
					if(lat >= rec1.lat_min && lat <= rec1.lat_max)
					{
						goodness++;
					}
					if(goodness >= pane)
					{
						found_rec = rec1;
						pane = goodness;
					}
				}
				rec1  = rec1.next;
			}

			if(found_rec==null)
			{
				status.val = 0;
				return null;
			}

			// A status 5 hit is not refined, because children lie inside their parent and cannot
			// hold a point outside it.
			if((found_rec.num_subs==0)||(sts==5))
			{
				// nothing refines this, stop now!
				status.val = sts;
				return(found_rec);
			}
			//At least this grid contains the point. Look into subgrids to find
			//a better one

			rec1 = found_rec;
			found_rec = null;
			same = true;
			// lsts holds the best status reached during the descent, and a child is taken only
			// when it improves on it. When no child matches, rec1 stays at the parent and keeps
			// the parent's status.
			while((rec1.num_subs > 0)&&(same!=false))
			{
				same = false;

				//rec1 is the parent, set it to child for next search
				ntv2_rec cnt, ncnt = rec1.sub;
				while(ncnt != null)
				{
					cnt = ncnt;
					if (lon <= cnt.lon_max && lon > cnt.lon_min &&
						lat >= cnt.lat_min && lat < cnt.lat_max &&
						lsts > 1)
					{
						same = true;
						rec1 = cnt;

						lsts = 1;
						sts = 1;
						break;
					}
					// The border tests check the child's own bounds, so only a child whose edge
					// holds the point is taken.
					if (lon <= cnt.lon_max && lon > cnt.lon_min &&
						lat == cnt.lat_max &&
						lsts > 2)
					{
						same = true;
						rec1 = cnt;

						lsts = 2;
						sts = 2;
					}
					else if (lon == cnt.lon_min && 
						lat >= cnt.lat_min && lat < cnt.lat_max &&
						lsts > 3)
					{
						same = true;
						rec1 = cnt;

						lsts = 3;
						sts = 3;
					}
					else if (lon == cnt.lon_min && 
						lat == cnt.lat_max && lsts > 4)
					{
						same = true;
						rec1 = cnt;

						lsts = 4;
						sts = 4;
					}
					ncnt = cnt.next;
				}
			}

			status.val = sts;
			return(rec1);
		}

		/// <summary>
		/// Row-major lookup. Example: with ncols 5, row 2 and column 3 give index 13. Type 0 reads
		/// longitude and any other value reads latitude.
		/// </summary>
		private double get_shift(ntv2_rec rec, 
			int irow, int icol, int type)
		{
			int idx = irow*rec.ncols+icol;
			if (type == 0)
			{
				return rec.lon_shifts[idx];
			}
			return rec.lat_shifts[idx];
		}

		/// <summary>
		/// Bilinear interpolation: v00 is the node at (icol, irow), v10 the next column, v01 the
		/// next row, and v11 the diagonal. Example: corners 1, 3, 2 and 6 with both fractions 0.5
		/// give 1+1+0.5+2*0.25 = 3, the mean of the corners. Status 0, 6 or any other value gives
		/// 0.
		/// </summary>
		internal double calculate_shift(ntv2_rec rec, int status, 
			int icol, int irow, 
			int move_shifts_horz, int move_shifts_vert,
			double x_cellfrac, double y_cellfrac, int coord_type)
		{
			double v00 = 0, v10 = 0, v11 = 0, v01 = 0;
			double dv00, dv10, dv01;
			double result;

			switch (status)
			{
				case 1:	// not on the grid's boundaries
				v00 = get_shift(rec, irow, icol, coord_type);
				v10 = get_shift(rec, irow, icol+1, coord_type);
				v01 = get_shift(rec, irow+1, icol, coord_type);
				v11 = get_shift(rec, irow+1, icol+1, coord_type);
				break;
				
				// On a border, or in case 4 on a corner, missing neighbours are copies of the
				// nodes that exist, so no row or column past the grid is read.
				case 2: // on top border
				v00 = get_shift(rec, irow, icol, coord_type);
				v10 = get_shift(rec, irow, icol+1, coord_type);
				v01 = v00;
				v11 = v10;
				break;
				
				case 3: // on right border
				v00 = get_shift(rec, irow, icol, coord_type);
				v10 = v00;
				v01 = get_shift(rec, irow+1, icol, coord_type);
				v11 = v01;
				break;

				case 4: // on corner
				v00 = get_shift(rec, irow, icol, coord_type);
				v10 = v00;
				v01 = v00;
				v11 = v00;
				break;

				case 5: // near grid
				v00 = get_shift(rec, irow, icol, coord_type);
				v10 = get_shift(rec, irow, icol+1, coord_type);
				v01 = get_shift(rec, irow+1, icol, coord_type);
				v11 = get_shift(rec, irow+1, icol+1, coord_type);
				// The edge values are moved to the side facing the grid and the outer side is set
				// to zero. The shift then falls linearly from the edge value at the grid border to
				// zero one increment outside. With move -1, a point half an increment past the
				// last column gets half the edge shift.
				if(move_shifts_horz==-1)
				{
					v00 = v10;
					v01 = v11;
					v10=v11=0;
				}
				if(move_shifts_horz==1)
				{
					v10 = v00;
					v11 = v01;
					v00=v01=0;
				}

				if(move_shifts_vert==-1)
				{
					v11 = v10;
					v01 = v00;
					v10 = v00 = 0;
				}
				if(move_shifts_vert==1)
				{
					v10 = v11;
					v00 = v01;
					v11 = v01 = 0;
				}
				break;

				default:
					return 0;		
			}

			dv00 = v10-v00;
			dv01 = v01-v00;
			dv10 = (v11-v10)-(v01-v00);

			result = v00+(dv00)*x_cellfrac+
			   		(dv01)*y_cellfrac+dv10*x_cellfrac*y_cellfrac;

			return result;
		}
	}

	/// <summary>
	/// Opens the .gsb file at data home/directory/basename.gsb. A leading "dataset_" is removed
	/// whatever its case, so "Dataset_ABC" opens ABC.gsb. Only file-not-found and
	/// directory-not-found errors are turned into -1; any other exception passes to the caller.
	/// </summary>
	internal class ntv2_stream
	{
		//input filename
		internal string filename;
		internal System.IO.FileStream isData; 

		internal ntv2_stream()
		{
			filename = null;
			isData = null;
		}
		internal int open(
			string directory, string dataset)
		{
			string basename;

			string lowers = dataset.ToLower();
			if(lowers.StartsWith("dataset_"))
			{
				basename = 
					dataset.Substring("dataset_".Length);
			}
			else
			{
				basename = dataset;
			}

			string pedev = PeDataHome.getDataHome();
			if(pedev == null)
			{
				return -1;
			}

			filename = pedev+"/"+directory+"/"+basename+".gsb";
			try
			{
				isData = new System.IO.FileStream(filename,
					System.IO.FileMode.Open,
					System.IO.FileAccess.Read,
					System.IO.FileShare.Read);
			}
			catch(System.IO.FileNotFoundException)
			{
			}
			catch(System.IO.DirectoryNotFoundException)
			{
			}

			if(isData == null)
			{
				return -1;
			}
			return 0;
		}

		internal void close()
		{
			filename = null;
			if(isData != null)
			{
				isData.Close();
				isData = null;
			}
		}
	}

	/// <summary>
	/// Bursa-Wolf geographic transformation.
	/// </summary>
	internal class PeMthBursaWolf
	{
		/// <summary>
		/// Bursa-Wolf
		/// </summary>
		internal static PeMethListEntry vector = 
			new PeMethListEntry(
				109607, // ESRI
				"ESRI",
				"10.1.0",
				"Bursa_Wolf",
				new PeMethodFunction(forward),
				new PeMethodFunction(inverse),
				null, // constants
				new PeGTDefaultsFunction(defaults));

		/// <summary>
		/// Each point is read as latitude in column 1 and longitude in column 0, with height from h
		/// or 0. It is converted to Cartesian on the sph1 ellipsoid, multiplied by the matrix,
		/// translated, and converted back on sph2. Latitude is clamped to ±PE_PI2, height is
		/// written only when h is given, and every point is counted.
		/// </summary>
		internal static int forward(
			PeGeogtran geogtran,
			double[] sph1, double[] sph2,
			double[] parm,
			int n, double[,] coord, double[] h)
		{
			double a, b, c, d, e, f, i, k, l, m;
			double o, p, q, r, s, t;
			double u, v, w, x, y, z, aa, bb;
			double csx, csy, csz, cx, cy, cz;
			int da, db, j;
			double[,] xfm = new double[3,3];
			PeDouble x0 = new PeDouble();
			PeDouble y0 = new PeDouble();
			PeDouble z0 = new PeDouble();

			a = sph1[0];
			b = sph1[1];
			c = sph2[0];
			d = sph2[1];

			u = parm[(int)PeDefs.PE_PARM_DX];
			v = parm[(int)PeDefs.PE_PARM_DY];
			w = parm[(int)PeDefs.PE_PARM_DZ];
			x = parm[(int)PeDefs.PE_PARM_RX];
			y = parm[(int)PeDefs.PE_PARM_RY];
			z = parm[(int)PeDefs.PE_PARM_RZ];
			aa = parm[(int)PeDefs.PE_PARM_DS];

			csx = System.Math.Sin(x);
			csy = System.Math.Sin(y);
			csz = System.Math.Sin(z);

			cx = System.Math.Cos(x);
			cy = System.Math.Cos(y);
			cz = System.Math.Cos(z);

			// The product of three axis rotations with angles in radians, written out term by
			// term.
			xfm[0,0] = cy*cz;
			xfm[0,1] = cx*csz+csx*csy*cz;
			xfm[0,2] = csx*csz-cx*csy*cz;
			xfm[1,0] = -cy*csz;
			xfm[1,1] = cx*cz-csx*csy*csz;
			xfm[1,2] = csx*cz+cx*csy*csz;
			xfm[2,0] = csy;
			xfm[2,1] = -csx*cy;
			xfm[2,2] = cx*cy;

			// Scale difference ds gives factor 1+ds. For example, 0.000001 scales by 1.000001, and
			// that factor is folded into every matrix term.
			bb = 1.0+aa;

			for(da=0; da<3; da++)
			{
				for(db=0; db<3; db++)
				{
					xfm[da, db] *= bb;
				}
			}

			for(j=0; j<n; j++)
			{
				e = coord[j,1];
				f = coord[j,0];
				i = h == null ? 0 : h[j];
				PeMath.curv_to_cart(a, b, e, f, i, x0, y0, z0);
				o = x0.val;
				p = y0.val;
				q = z0.val;
				
				r = xfm[0,0]*o+
					xfm[0,1]*p+
					xfm[0,2]*q;
				s = xfm[1,0]*o+
					xfm[1,1]*p+
					xfm[1,2]*q;
				t = xfm[2,0]*o+
					xfm[2,1]*p+
					xfm[2,2]*q;

				r = r+u;
				s = s+v;
				t = t+w;

				PeMath.cart_to_curv(c, d, r, s, t,x0, y0, z0);
				k= x0.val;
				l= y0.val;
				m = z0.val;

				coord[j,1] = k>PeDefs.PE_PI2?PeDefs.PE_PI2:
				    (k<-PeDefs.PE_PI2?(-PeDefs.PE_PI2):k);
				coord[j,0] = PeMath.delta(l);
				if(h!=null)
				{
					h[j] = m;
				}
			}

			return n;
		}

		/// <summary>
		/// Undoes forward by doing its steps in reverse order: Cartesian on sph2, subtract the
		/// translation, apply the inverse matrix, then back to curvilinear on sph1.
		/// </summary>
		internal static int inverse(
			PeGeogtran geogtran,
			double[] sph1, double[] sph2,
			double[] parm,
			int n, double[,] coord, double[] h)
		{
			double a, b, c, d, e, f, i, k, l, m;
			double o, p, q, r, s, t;
			double u, v, w, x, y, z, aa, bb;
			double csx, csy, csz, cx, cy, cz;
			int da, db, j;
			double[,] xfm = new double[3,3];
			double[,] xxx = new double[3,3];
			double tmp;
			PeDouble x0 = new PeDouble();
			PeDouble y0 = new PeDouble();
			PeDouble z0 = new PeDouble();

			a = sph1[0];
			b = sph1[1];
			c = sph2[0];
			d = sph2[1];

			u = parm[(int)PeDefs.PE_PARM_DX];
			v = parm[(int)PeDefs.PE_PARM_DY];
			w = parm[(int)PeDefs.PE_PARM_DZ];
			x = parm[(int)PeDefs.PE_PARM_RX];
			y = parm[(int)PeDefs.PE_PARM_RY];
			z = parm[(int)PeDefs.PE_PARM_RZ];
			aa = parm[(int)PeDefs.PE_PARM_DS];

			csx = System.Math.Sin(x);
			csy = System.Math.Sin(y);
			csz = System.Math.Sin(z);

			cx = System.Math.Cos(x);
			cy = System.Math.Cos(y);
			cz = System.Math.Cos(z);

			xfm[0,0] = cy*cz;
			xfm[0,1] = cx*csz+csx*csy*cz;
			xfm[0,2] = csx*csz-cx*csy*cz;
			xfm[1,0] = -cy*csz;
			xfm[1,1] = cx*cz-csx*csy*csz;
			xfm[1,2] = csx*cz+cx*csy*csz;
			xfm[2,0] = csy;
			xfm[2,1] = -csx*cy;
			xfm[2,2] = cx*cy;

			// The determinant, used with the adjugate below to invert the unscaled matrix. The
			// scale is then undone separately by 1/(1+ds).
			tmp =   xfm[0,0]*xfm[1,1]*xfm[2,2]
				- xfm[0,0]*xfm[1,2]*xfm[2,1]
				- xfm[0,1]*xfm[1,0]*xfm[2,2]
				+ xfm[0,1]*xfm[1,2]*xfm[2,0]
				+ xfm[0,2]*xfm[1,0]*xfm[2,1]
				- xfm[0,2]*xfm[1,1]*xfm[2,0];
			
			xxx[0,0] = (xfm[1,1]*xfm[2,2]-xfm[1,2]*xfm[2,1]) / tmp;
			xxx[0,1] = (-xfm[0,1]*xfm[2,2]+xfm[0,2]*xfm[2,1]) / tmp;
			xxx[0,2] = (xfm[0,1]*xfm[1,2]-xfm[0,2]*xfm[1,1]) / tmp;
			xxx[1,0] = (-xfm[1,0]*xfm[2,2]+xfm[1,2]*xfm[2,0]) / tmp;
			xxx[1,1] = (xfm[0,0]*xfm[2,2]-xfm[0,2]*xfm[2,0]) / tmp;
			xxx[1,2] = (-xfm[0,0]*xfm[1,2]+xfm[0,2]*xfm[1,0]) / tmp;
			xxx[2,0] = (xfm[1,0]*xfm[2,1]-xfm[1,1]*xfm[2,0]) / tmp;
			xxx[2,1] = (-xfm[0,0]*xfm[2,1]+xfm[0,1]*xfm[2,0]) / tmp;
			xxx[2,2] = (xfm[0,0]*xfm[1,1]-xfm[0,1]*xfm[1,0]) / tmp;

			bb = 1.0/(1.0+aa);

			for(da=0; da<3; da++)
			{
				for(db=0; db<3; db++)
				{
					xxx[da, db] *= bb;
				}
			}

			for(j=0; j<n; j++)
			{
				k = coord[j,1];
				l = coord[j,0];
				m = h == null ? 0 : h[j];

				PeMath.curv_to_cart(c, d, k, l, m,
					x0, y0, z0);
				r = x0.val;
				s = y0.val;
				t = z0.val;

				r = r-u;
				s = s-v;
				t = t-w;
				
				o = xxx[0,0]*r+
					xxx[0,1]*s+
					xxx[0,2]*t;
				p = xxx[1,0]*r+
					xxx[1,1]*s+
					xxx[1,2]*t;
				q = xxx[2,0]*r+
					xxx[2,1]*s+
					xxx[2,2]*t;

				PeMath.cart_to_curv(a, b, o, p, q,
					x0, y0, z0);
				e = x0.val;
				f = y0.val;
				i = z0.val;

				coord[j,1] = e>PeDefs.PE_PI2 ? PeDefs.PE_PI2:
					(e<-PeDefs.PE_PI2?-PeDefs.PE_PI2:e);
				coord[j,0] = PeMath.delta(f);
				if(h!=null)
				{
					h[j] = i;
				}
			}

			return n;
		}

		/// <summary>
		/// Fills the seven translation, rotation and scale slots and returns their count.
		/// </summary>
		internal static int defaults(PeParameter[] parms)
		{
			parms[(int)PeDefs.PE_PARM_DX] =
				PeParmList.getParameter(100040); // X-axis translation
			parms[(int)PeDefs.PE_PARM_DY] =
				PeParmList.getParameter(100041); // Y-axis translation
			parms[(int)PeDefs.PE_PARM_DZ] =
				PeParmList.getParameter(100042); // Z-axis translation
			parms[(int)PeDefs.PE_PARM_RX] =
				PeParmList.getParameter(100043); // X-axis rotation
			parms[(int)PeDefs.PE_PARM_RY] =
				PeParmList.getParameter(100044); // Y-axis rotation
			parms[(int)PeDefs.PE_PARM_RZ] =
				PeParmList.getParameter(100045); // Z-axis rotation
			parms[(int)PeDefs.PE_PARM_DS] =
				PeParmList.getParameter(100046); // Scale difference

			return 7; // number of parameters 
		}
	}
}
