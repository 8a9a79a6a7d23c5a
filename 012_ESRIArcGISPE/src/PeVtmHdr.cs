using System;

namespace ESRI.ArcGIS.PE
{
	//
	// PeVtmHdr
	//
	/// <summary> This class is the DEM header object.</summary>
	internal class PeVtmHdr
	{
		internal const int FLOAT_FIELD_SIZE = 4;

		//from original code
		internal System.IO.FileStream fs;
		internal System.IO.BinaryReader rfp;
		internal float[] fvals; //if original data, store it here
		/// <summary>
		/// An empty pathname marks a header built by from_data, whose heights come from fvals
		/// rather than the file.
		/// </summary>
		internal System.String pathname; //data file, or "" if from getLoadConstants

		internal System.String info;
		internal int ncols;
		internal int nrows;
		internal int hdrlen;
		internal int reclen;
		internal bool qbyteflip;
		internal bool is_std;
		internal int l_pad;
		internal int r_pad;
		internal int file_type;
		internal int lat_dir;
		internal int mode;
		internal int version;
		internal int reserved;
		internal double lonmin;
		internal double lonmax;
		internal double latmin;
		internal double latmax;
		internal double delta_lon;
		internal double delta_lat;
		internal double scale;
		internal double cm;
		internal double empty;


		//CTOR
		//default ctor
		internal PeVtmHdr()
		{
			fs = null;
			rfp = null;
			fvals = null;
			pathname = null;

			info = null;
			ncols = 0;
			nrows = 0;
			hdrlen = 0;
			reclen = 0;
			qbyteflip = false;
			is_std = false;
			l_pad = 0;
			r_pad = 0;
			file_type = 0;
			lat_dir = 0;
			mode = 0;
			version = 0;
			reserved = 0;
			lonmin = 0;
			lonmax = 0;
			latmin = 0;
			latmax = 0;
			delta_lon = 0;
			delta_lat = 0;
			scale = 0;
			cm = 0;
			empty = 0;
		}


		//METHODS

		//Open pathname for read.
		//desc: Opens the file for read
		//parameters: pathname - path to file
		internal int open(System.String fullPath)
		{
			pathname = fullPath;
			try
			{
				fs = new System.IO.FileStream(pathname, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read);
				rfp = new System.IO.BinaryReader(fs);
			}
			catch (System.IO.FileNotFoundException)
			{
				fs = null;
				rfp = null;
			}

			// Only a missing file is caught; other open errors propagate to the caller.
			if (rfp == null)
				return - 1;

			return 0;
		}

		//See if the file open succeeded.
		internal bool isOpen()
		{
			// std_heights relies on this to choose between reading from the file and reading from
			// fvals.
			return (rfp != null?true:false);
		}

		//Close the file.
		internal void close()
		{
			if (fs != null)
			{
				try
				{
					fs.Close();
				}
				catch (System.IO.IOException)
				{
				}

				fs = null;
				rfp = null;
			}
		}

		//Store heights from data
		//desc: Build an internal representation of a DEM from native data.
		//parameters: ivalues - integer values, fvalues - float values, dvalues - double values
		internal int from_data(int[] ivals, float[] fvals, double[] dvals)
		{
			if (ivals == null || fvals == null || dvals == null)
				return (- 1);

			pathname = "";
			info = "";
			this.fvals = fvals;
			// Index layout must match to_data: 12 ints and 9 doubles, with latmax before latmin.
			nrows = ivals[0];
			ncols = ivals[1];
			hdrlen = ivals[2];
			reclen = ivals[3];
			qbyteflip = !(ivals[4] == 0);
			is_std = false;
			l_pad = ivals[5];
			r_pad = ivals[6];
			file_type = ivals[7];
			lat_dir = ivals[8];
			mode = ivals[9];
			version = ivals[10];
			reserved = ivals[11];
			latmax = dvals[0];
			latmin = dvals[1];
			lonmin = dvals[2];
			lonmax = dvals[3];
			delta_lat = dvals[4];
			delta_lon = dvals[5];
			scale = dvals[6];
			cm = dvals[7];
			empty = dvals[8];
			return 0;
		}

		//Fill ivals & dvals with data from this header.
		//desc: Store header information into native data
		//parameters: ivalues - integer values, dvalus - double values
		internal void to_data(int[] ivals, double[] dvals)
		{
			ivals[0] = nrows;
			ivals[1] = ncols;
			ivals[2] = hdrlen;
			ivals[3] = reclen;
			ivals[4] = qbyteflip?1:0;
			ivals[5] = l_pad;
			ivals[6] = r_pad;
			ivals[7] = file_type;
			ivals[8] = lat_dir;
			ivals[9] = mode;
			ivals[10] = version;
			ivals[11] = reserved;
			dvals[0] = latmax;
			dvals[1] = latmin;
			dvals[2] = lonmin;
			dvals[3] = lonmax;
			dvals[4] = delta_lat;
			dvals[5] = delta_lon;
			dvals[6] = scale;
			dvals[7] = cm;
			dvals[8] = empty;
		}


		//from original code
		//Reads entire "standard" file and store values in "fvals".
		//desc: Reads entire standard file and store values in fvals.
		//parameters: fvals - float values
		internal int std_read_data(float[] fvals)
		{
			int i, j, idx;

			try
			{
				// Each record is l_pad bytes, ncols floats and r_pad bytes, read in order from the
				// end of the header.
				fs.Seek((long) (hdrlen), System.IO.SeekOrigin.Begin);
				for (i = 0; i < nrows; i++)
				{
					// lat_dir 1 keeps file row order; otherwise rows are stored bottom up, e.g.
					// with 3 rows, file row 0 goes to output row 2.
					idx = ncols * (lat_dir == 1?i:nrows - i - 1);
					for (j = 0; j < l_pad; ++ j)
						rfp.ReadByte(); //skip
					for (j = 0; j < ncols; ++ j)
						fvals[idx + j] = rfp.ReadSingle();
					for (j = 0; j < r_pad; ++ j)
						rfp.ReadByte(); //skip
				}
			}
			catch (System.IO.IOException)
			{
				return (- 1);
			}

			// Byte swapping runs after the whole grid is read and before scaling, so the division
			// acts on correct floats.
			if (qbyteflip)
				PeSwap.pe_swap4_flt(fvals, (ncols * nrows));

			// Stored values are divided by scale, e.g. a stored 1500 with scale 10 gives 150.
			if (scale != 1)
			{
				for (i = 0; i < (ncols * nrows); ++ i)
					fvals[i] /= (float)scale;
			}
			return 0;
		}

		// load constants
		internal PeConstants std_load_constants()
		{
			PeConstants pe_control = new PeConstants();
			if (pe_control == null)
			{
				return null;
			}
			int[] ints = new int[12];
			// Sized to hold the whole grid, nrows times ncols floats, as std_read_data fills every
			// cell.
			float[] floats = new float[(nrows * ncols)];
			double[] doubles = new double[9];
			if (ints == null || floats == null || doubles == null)
			{
				return null;
			}
			// Header values are copied first so the returned constants carry the same layout
			// from_data expects.
			to_data(ints, doubles);
			if (std_read_data(floats) != 0)
			{
				return null;
			}
			pe_control.setIvals(ints);
			pe_control.setFvals(floats);
			pe_control.setDvals(doubles);
			return pe_control;
		}

		//from original code
		//desc: Returns neighbor heights.
		//parameters: grid - pts per interval, icol - longitude col, irow - latitude row, heights - array to store heights
		private int std_heights_from_data(int grid, int icol, int irow, float[] heights)
		{
			int ngp;
			int i, idx;

			// Only 2, 3 or 4 points per side are accepted; any other grid returns -1.
			switch (grid)
			{
				case 2: 
					ngp = 2;
					break;

				case 3: 
					ngp = 3;
					break;

				case 4: 
					ngp = 4;
					break;

				default: 
					return (- 1);
			}

			for (i = 0; i < ngp; ++ i)
			{
				// Copies an ngp by ngp block starting at row irow and column icol into heights in
				// row order; fvals must hold every row and column in that block.
				idx = ncols * (irow + i) + icol;
				System.Array.Copy((System.Array) this.fvals, idx, (System.Array) heights, i * ngp, ngp);
			}

			return 0;
		}

		// get the spot heights of the passed grid x,y, in the passed Array.
		private int std_heights_from_file(int grid, int icol, int irow, float[] heights)
		{
			int ngp;
			int j, k, loc;

			switch (grid)
			{
				case 2: 
					ngp = 2;
					break;

				case 3: 
					ngp = 3;
					break;

				case 4: 
					ngp = 4;
					break;

				default: 
					return - 1;
			}

			try
			{
				for (j = 0; j < ngp; ++ j)
				{
					// Records are reclen bytes long, and each float is 4 bytes after l_pad; the
					// row index is mirrored when lat_dir is not 1.
					loc = hdrlen + reclen * (lat_dir == 1?irow + j:nrows - (irow + j) - 1) + (icol + l_pad) * 4;
					fs.Seek((long) loc, System.IO.SeekOrigin.Begin);

					for (k = 0; k < ngp; k++)
						heights[j * ngp + k] = rfp.ReadSingle();
				}
			}
			catch (System.IO.IOException)
			{
				return - 1;
			}

			// Swapping and scaling are applied to the ngp times ngp values just read, in the same
			// order as std_read_data.
			if (qbyteflip)
				PeSwap.pe_swap4_flt(heights, (ngp * ngp));

			if (scale != 1)
			{
				for (k = 0; k < (ngp * ngp); ++ k)
					heights[k] /= (float) scale;
			}

			return 0;
		}

		//from original code
		//desc: returns heights based on whether file is open or not
		//parameters: grid - pts per interval, icol - longitude col, irow - latitude row, heights - array to store heights
		internal int std_heights(int grid, int icol, int irow, float[] heights)
		{
			// An open file is read directly; otherwise the heights come from fvals loaded by
			// from_data.
			if (isOpen())
				return std_heights_from_file(grid, icol, irow, heights);
			else
				return std_heights_from_data(grid, icol, irow, heights);
		}
	}
}
