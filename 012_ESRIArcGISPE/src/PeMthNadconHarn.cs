/*
 * Shifts geographic coordinates, given in radians, by bilinear interpolation in two grids of
 * offsets: one for longitude and one for latitude, read from a .los/.las file pair. constants
 * loads a HarnHdr through HarnStream and wraps it in PeConstants. forward and inverse take that
 * header back from the geogtran, and inverse repeats the same lookup as forward until the shifted
 * guess lands on the given point. HarnHdr.load has to call open, readHeader and readData in that
 * order, because readHeader leaves both streams at the first data record; after loading, only the
 * two float arrays are kept.
 */
using System;

namespace ESRI.ArcGIS.PE {
  /// <exclude/>
  internal class PeMthNadconHarn {
    /// <summary>
    /// Returns how many points were shifted. Points outside the grid stay unchanged and are not
    /// counted. A missing constants object or header returns 0 and changes nothing.
    /// </summary>
    internal static int forward(PeGeogtran geogtran, int n, double[,] coord) {
      PeConstants constants = geogtran.getGTConstants();
      if (constants == null) {
        return 0;
      }
      HarnHdr hdr = (HarnHdr)constants.getData();
      if (hdr == null) {
        return 0;
      }
      int nrows, ncols, ncols_m1, nrows_m1;
      double xmin, xmax, ymin, ymax, dx, dy;

      nrows = hdr.nrows;
      ncols = hdr.ncols;
      // This is the last usable lower-left cell index, because calculate_shift also reads the next
      // column and row. With ncols = 5, cells run 0 to 3 and read columns up to 4.
      nrows_m1 = nrows - 2;
      ncols_m1 = ncols - 2;
      xmin = hdr.xmin;
      ymin = hdr.ymin;
      xmax = hdr.xmax;
      ymax = hdr.ymax;
      dx = hdr.dx;
      dy = hdr.dy;

      int npoints = 0;
      for (int p = 0; p < n; p++) {
        double lon, lat, flon, flat, dlon, dlat, lon_shift, lat_shift;
        int nlon, nlat, move_lon, move_lat;
        double y_sign = 1.0;
        lon = PeMacros.PE_RAD_TO_DEG(coord[p, 0]);
        lat = PeMacros.PE_RAD_TO_DEG(coord[p, 1]);

        // Longitudes above 140 degrees are moved by -360 so they compare on the same side as the
        // grid range; for example, 170 becomes -190.
        lon = lon > 140 ? lon - 360 : lon;

        // Negative latitudes west of -164 are mirrored to positive for the lookup, and y_sign puts
        // the sign back on output.
        if (lat < 0.0 && lon < -164) {
          lat = -lat;
          y_sign = -1.0;
        }

        /* Only convert if in lon-lat bounds  */
        if (!(lon > xmin && lon < xmax && lat > ymin && lat < ymax)) {
          // The bounds are strict, so a point lying exactly on the grid edge is skipped as well.
          continue;
        }

        // Fractional grid position. With xmin = -100, dx = 0.25 and lon = -99.6, flon = 1.6, so
        // nlon = 1 and dlon = 0.6 across that cell. Negative positions become -1 rather than being
        // truncated toward zero.
        flon = (lon - (xmin)) / dx;
        flat = (lat - (ymin)) / dy;
        nlon = flon < 0 ? -1 : (int)flon;
        nlat = flat < 0 ? -1 : (int)flat;
        dlon = flon - nlon;
        dlat = flat - nlat;
        // The move flags mark a point left of or below the last full cell (-1) or right of or
        // above it (+1). The cell index is then clamped so that calculate_shift reads only inside
        // the arrays.
        move_lon = nlon < 0 ? -1 : nlon > ncols_m1 ? 1 : 0;
        move_lat = nlat < 0 ? -1 : nlat > nrows_m1 ? 1 : 0;
        nlon = nlon < 0 ? 0 : nlon > ncols_m1 ? ncols_m1 : nlon;
        nlat = nlat < 0 ? 0 : nlat > nrows_m1 ? nrows_m1 : nlat;

        /* calculate interpolation coefficients */
        lon_shift = hdr.calculate_shift(nlon, nlat, move_lon, move_lat,
            dlon, dlat, 0);
        // Type 0 reads the longitude array and type 1 the latitude array, using the same cell and
        // fractions.
        lat_shift = hdr.calculate_shift(nlon, nlat, move_lon, move_lat,
            dlon, dlat, 1);

        /* Calculate new location */
        double lon1, lat1;
        // Dividing by 3600 treats the shifts as arc-seconds, so a longitude shift of 1.8 moves the
        // point 0.0005 degrees. The longitude shift is subtracted and the latitude shift is added.
        lon1 = PeMacros.PE_DEG_TO_RAD((lon - (lon_shift / 3600.0)));
        lat1 = PeMacros.PE_DEG_TO_RAD((lat + (lat_shift / 3600.0)));

        coord[p, 0] = PeMath.delta(lon1);
        // Multiplying by y_sign returns mirrored points to negative latitude.
        coord[p, 1] = lat1 * y_sign;
        npoints++;
      }
      return npoints;
    }

    /// <summary>
    /// Finds, for each point, the location whose forward shift lands on it, and returns the number
    /// of points written.
    /// </summary>
    internal static int inverse(PeGeogtran geogtran, int n, double[,] coord) {
      PeConstants constants = geogtran.getGTConstants();
      if (constants == null) {
        return 0;
      }
      HarnHdr hdr = (HarnHdr)constants.getData();
      if (hdr == null) {
        return 0;
      }
      int nrows, ncols, ncols_m1, nrows_m1;
      double xmin, xmax, ymin, ymax, dx, dy;
      double xmin_dx, xmax_dx, ymin_dy, ymax_dy;

      nrows = hdr.nrows;
      ncols = hdr.ncols;
      ncols_m1 = ncols - 2;
      nrows_m1 = nrows - 2;
      xmin = hdr.xmin;
      ymin = hdr.ymin;
      xmax = hdr.xmax;
      ymax = hdr.ymax;
      dx = hdr.dx;
      dy = hdr.dy;

      /* Support evaluating points beyond x/ymin/max by one row */
      xmax_dx = xmax + dx;
      // The accepted range is widened by one cell on every side. Points in that margin get move
      // flags of ±1, so calculate_shift blends toward zero shift outside the grid.
      xmin_dx = xmin - dx;
      ymax_dy = ymax + dy;
      ymin_dy = ymin - dy;

      int npoints = 0;
      /* Iteratively calculate inverse */
      for (int p = 0; p < n; p++) {
        int ilon, ilat, nlon, nlat, move_lon, move_lat;
        double lon, lat, lon_iter, lat_iter, lon_shift, lat_shift;
        double flon, flat, dlon, dlat;
        double mag_d_lon, mag_d_lat;

        lat = PeMacros.PE_RAD_TO_DEG(coord[p, 1]);
        lon = PeMacros.PE_RAD_TO_DEG(coord[p, 0]);

        lon = lon > 140.0 ? lon - 360.0 : lon;

        double y_sign = 1.0;
        /* Do southern hemisphere */
        if (lat < 0.0 && lon < -164.0) {
          lat = -lat;
          y_sign = -1.0;
        }

        /* Only convert if in lon-lat bounds */
        if (!(lon > xmin_dx && lon < xmax_dx && lat > ymin_dy && lat < ymax_dy)) {
          continue;
        }

        /* Initial guess */
        lon_iter = lon;
        lat_iter = lat;

        /* Iterate */
        int i = 0;
        // Fixed-point iteration: each pass shifts the guess forward, measures how far it lands
        // from the target, and subtracts that miss. For example, with target 10.0, a guess of 10.0
        // that lands at 10.0005 becomes 9.9995.
        while (true) {
          flon = (lon_iter - xmin) / dx;
          flat = (lat_iter - ymin) / dy;

          ilon = flon < 0 ? -1 : (int)flon;
          ilat = flat < 0 ? -1 : (int)flat;

          /* Check if within grid */
          if (ilon < -1 || ilon > hdr.ncols - 1 ||
              ilat < -1 || ilat > hdr.nrows - 1) {
            // Leaving the grid ends the loop early; the current guess is still written out and
            // counted.
            break;
          }

          dlon = flon - ilon;
          dlat = flat - ilat;
          move_lon = ilon < 0 ? -1 : ilon > ncols_m1 ? 1 : 0;
          move_lat = ilat < 0 ? -1 : ilat > nrows_m1 ? 1 : 0;
          nlon = ilon < 0 ? 0 : ilon > ncols_m1 ? ncols_m1 : ilon;
          nlat = ilat < 0 ? 0 : ilat > nrows_m1 ? nrows_m1 : ilat;

          lon_shift = hdr.calculate_shift(nlon, nlat, move_lon, move_lat,
                            dlon, dlat, 0);
          lat_shift = hdr.calculate_shift(nlon, nlat, move_lon, move_lat,
                            dlon, dlat, 1);

          /* offset difference between initial guess and actual */
          mag_d_lon = (lon_iter - (lon_shift / 3600.0)) - lon;
          mag_d_lat = (lat_iter + (lat_shift / 3600.0)) - lat;


          i++;

          // Stops when both misses are zero within PE_ZERO's tolerance, or after 51 evaluations,
          // which means 50 corrections.
          if ((PeMacros.PE_ZERO(mag_d_lon) && PeMacros.PE_ZERO(mag_d_lat)) ||
            i > 50) {
            break;
          }

          lon_iter -= mag_d_lon;
          lat_iter -= mag_d_lat;
        }

        double lon1 = PeMacros.PE_DEG_TO_RAD(lon_iter);
        double lat1 = PeMacros.PE_DEG_TO_RAD(lat_iter);

        coord[p, 0] = PeMath.delta(lon1);
        coord[p, 1] = lat1 * y_sign;
        npoints++;
      }

      return npoints;
    }


    /// <summary>
    /// Loads the grid pair named by dataset_name from the given subdirectory. On any load failure
    /// it releases the streams through Delete and returns null.
    /// </summary>
    internal static PeConstants constants(String dataset_name, String directory) {
      HarnHdr hdr = new HarnHdr();
      if (hdr.load(directory, dataset_name) != 0) {
        hdr.Delete();
        return null;
      }

      PeConstants constants = new PeConstants();
      constants.setData(hdr);
      return constants;
    }

  }


  /// <exclude/>
  internal class HarnHdr {
    /// <exclude/>
    internal int ncols;
    /// <exclude/>
    internal int nrows;
    /// <exclude/>
    internal int nz;
    /// <exclude/>
    internal double xmin;
    /// <exclude/>
    internal double xmax;
    /// <exclude/>
    internal double ymin;
    /// <exclude/>
    internal double ymax;
    /// <exclude/>
    internal double dx;
    /// <exclude/>
    internal double dy;
    /// <exclude/>
    internal double angle;
    /// <exclude/>
    internal int reclen;      /* length of a record in bytes */
    /// <exclude/>
    internal int nzskip;      /* optional z values to skip */
    /// <exclude/>
    internal float[] las_data;   /* latitude shift data array */
    /// <exclude/>
    internal float[] los_data;   /* longitude shift data array */
    /// <exclude/>
    internal PeBinaryStream fp_las;
    /// <exclude/>
    internal PeBinaryStream fp_los;
    /// <exclude/>
    internal HarnStream hs;


    /// <exclude/>
    internal HarnHdr() {
      ncols = 0;
      nrows = 0;
      nz = 0;
      xmin = 0.0;
      xmax = 0.0;
      ymin = 0.0;
      ymax = 0.0;
      dx = 0.0;
      dy = 0.0;
      angle = 0.0;
      reclen = 0;
      nzskip = 0;
      las_data = null;
      los_data = null;
      fp_las = null;
      fp_los = null;
      hs = null;
    }

    /// <exclude/>
    private int open(String directory, String dataset) {
      // The longitude file feeds fp_los and the latitude file feeds fp_las. When opening fails,
      // HarnStream has already closed whatever it opened.
      hs = new HarnStream();
      if (hs.open(directory, dataset) != 0) {
        return -1;
      }

      fp_los = new PeBinaryStream(hs.inLon);
      fp_las = new PeBinaryStream(hs.inLat);

      return 0;
    }

    /// <exclude/>
    internal void Delete() {
      // Can be called after a partial load: it closes the streams if they are still open and drops
      // both arrays.
      if (hs != null) {
        hs.close();
        hs = null;
      }

      fp_las = null;
      fp_los = null;

      las_data = null;
      los_data = null;
    }

    /// <exclude/>
    private int readHeader() {
      try {
        // The header record begins with 64 bytes of text. Then come ncols, nrows and nz as ints,
        // and xmin, dx, ymin, dy and angle as floats, 96 bytes in all.
        fp_las.readString(64); /* skip various header informational strings */

        ncols = fp_las.readInt();

        // A column count above 999999 in magnitude is taken to mean the other byte order. The flip
        // is set on both streams, and the later Flip reads use it.
        if (Math.Abs(ncols) > 999999) {   /* FLIP */
          fp_las.setFlip(true);
          fp_los.setFlip(true);
          ncols = PeSwap.pe_swap4_int(ncols);
        }
        nrows = fp_las.readIntFlip();
        nz = fp_las.readIntFlip();
        xmin = fp_las.readFloatFlip();
        dx = fp_las.readFloatFlip();
        ymin = fp_las.readFloatFlip();
        dy = fp_las.readFloatFlip();
        angle = fp_las.readFloatFlip();

        // The extent follows from origin and spacing: ncols = 5, xmin = -100 and dx = 0.25 give
        // xmax = -99.
        xmax = xmin + (dx * (ncols - 1));
        ymax = ymin + (dy * (nrows - 1));
        // Each record holds nz leading values plus ncols floats, at 4 bytes each; ncols = 100 and
        // nz = 1 give 404 bytes.
        reclen = 4 * (ncols + nz);
        nzskip = 4 * nz;


        // Moves to the end of the header record. The latitude stream has already read 96 bytes of
        // it, while the longitude stream skips it whole. Both then sit at the first data row.
        fp_las.skip(reclen - 96);
        fp_los.skip(reclen);

        return 0;
      } catch (System.IO.IOException ) {
        return -1;
      }
    }
    /// <exclude/>
    private int readData() {
      las_data = new float[nrows * ncols];
      los_data = null;
      if (las_data == null) {
        return -1;
      }
      los_data = new float[nrows * ncols];
      if (los_data == null) {
        return -1;
      }

      try {
        int x = 0;
        // Fills row by row. Each row first skips its nzskip leading bytes, so element (row, col)
        // lands at row*ncols + col, the index get_shift computes.
        for (int i = 0; i < nrows; i++) {
          fp_los.skip(nzskip);
          for (int j = 0; j < ncols; j++) {
            los_data[x++] = fp_los.readFloatFlip();
          }
        }
        x = 0;
        for (int i = 0; i < nrows; i++) {
          fp_las.skip(nzskip);
          for (int j = 0; j < ncols; j++) {
            las_data[x++] = fp_las.readFloatFlip();
          }
        }

        return 0;
      } catch (System.IO.IOException) {
        return -1;
      }
    }
    /// <exclude/>
    internal int load(String directory, String dataset) {
      if (open(directory, dataset) != 0) {
        return -1;
      }

      if (readHeader() != 0) {
        return -1;
      }

      if (readData() != 0) {
        return -1;
      }

      // After a successful load the files are closed; only las_data and los_data remain, so
      // calculate_shift needs no open stream.
      hs.close();
      hs = null;
      fp_las = null;
      fp_los = null;
      return 0;
    }

    private double get_shift(int irow, int icol, int type) {
      int index = irow * ncols + icol;
      if (type == 0) {
        return los_data[index];
      } else {
        return las_data[index];
      }
    }

    /// <summary>
    /// Bilinear interpolation among corners a (irow, icol), b (next column), c (next row) and d
    /// (both). For example, a=2, b=4, c=6, d=8 at fractions 0.5, 0.5 give 2 + 1 + 2 + 0 = 5.
    /// </summary>
    internal double calculate_shift(int icol, int irow, int move_shifts_horz,
        int move_shifts_vert, double x_cellfrac,
        double y_cellfrac, int type) {

      double a = get_shift(irow, icol, type);
      double b = get_shift(irow, icol + 1, type);
      double c = get_shift(irow + 1, icol, type);
      double d = get_shift(irow + 1, icol + 1, type);
      // For a point left of the grid, the real edge column serves as the right corners and zeros
      // fill the left, so the shift fades to zero across one outside cell. A flag of +1 mirrors
      // this on the right, and the vertical flags do the same for rows.
      if (move_shifts_horz == -1) {
        b = a;
        d = c;
        a = 0.0;
        c = 0.0;
      } else if (move_shifts_horz == 1) {
        a = b;
        c = d;
        b = 0.0;
        d = 0.0;
      }
      if (move_shifts_vert == -1) {
        c = a;
        d = b;
        a = 0.0;
        b = 0.0;
      } else if (move_shifts_vert == 1) {
        a = c;
        b = d;
        c = 0.0;
        d = 0.0;
      }

      double ae = b - a;
      double ac = c - a;
      double acbd = d - b - c + a;
      double f = a + (ae * x_cellfrac) + (ac * y_cellfrac) + (acbd * x_cellfrac * y_cellfrac);
      return f;
    }
  }

  /// <exclude/>
  internal class HarnStream {
    /// <exclude/>
    internal System.IO.FileStream inLon;
    /// <exclude/>
    internal System.IO.FileStream inLat;

    /// <exclude/>
    internal HarnStream() {
      inLon = null;
      inLat = null;
    }

    /// <exclude/>
    internal int open(String directory, String dataset) {
      String name = dataset.ToLower();
      // The prefix test ignores case, but the text left after the 8-character prefix keeps its
      // original case. File paths become dataHome/directory/name plus .los or .las.
      if (name.StartsWith("dataset_")) {
        name = dataset.Substring(8);
      } else {
        name = dataset;
      }
      String dataHome = PeDataHome.getDataHome();
      if (dataHome == null) {
        return -1;
      }
      String fname_lon = dataHome + "/" + directory + "/" + name + ".los";
      String fname_lat = dataHome + "/" + directory + "/" + name + ".las";

      try {
        inLon = new System.IO.FileStream(fname_lon, System.IO.FileMode.Open,
          System.IO.FileAccess.Read, System.IO.FileShare.Read);
        inLat = new System.IO.FileStream(fname_lat, System.IO.FileMode.Open,
          System.IO.FileAccess.Read, System.IO.FileShare.Read);
      } catch (System.IO.FileNotFoundException ) {

      } catch (System.IO.DirectoryNotFoundException ) {

      }

      // Both files must open. If only one did, it is closed so no handle is left behind, and -1 is
      // returned.
      if (inLat == null || inLon == null) {
        if (inLat != null) {
          inLat.Close();
          inLat = null;
        }
        if (inLon != null) {
          inLon.Close();
          inLon = null;
        }
        return -1;
      }
      return 0;
    }

    /// <exclude/>
    internal void close() {
      if (inLon != null) {
        inLon.Close();
        inLon = null;
      }
      if (inLat != null) {
        inLat.Close();
        inLat = null;
      }
    }
  }



}
