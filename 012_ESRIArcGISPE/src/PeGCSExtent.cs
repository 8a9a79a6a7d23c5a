/*
 * Holds a longitude/latitude rectangle as four raw bounds in the extent's own units, plus a prime
 * meridian and a unit factor. Most tests first return early for an empty extent, meaning zero
 * width or zero height. They then multiply the bounds by m_factor, add the prime meridian scaled
 * by PeDefs.PE_PI180, and pass longitudes through PeMath.delta, so extents and points given in
 * different units or meridians are compared on one scale. When the converted left longitude
 * exceeds the right one, the extent is treated as crossing the seam. gcs_extent_intersect splits
 * such extents into shifted copies, merges the overlap pieces and writes at most two result
 * extents in extent1's units.
 */
namespace ESRI.ArcGIS.PE
{
/*******************************************************************************
 *                                  CLASS:
 *    Geographic (longitude/latitude) extent with prime meridian and unit factor.
 *******************************************************************************/
public class PeGCSExtent
{
 	/// <summary>
 	/// The latitude bounds are used as south (m_slat) and north (m_nlat); setters store values
 	/// unchecked, so a south bound above the north bound is kept as given.
 	/// </summary>
 	private double m_llon;
	private double m_slat;
	private double m_rlon;
	private double m_nlat;
	/// <summary>
	/// m_factor converts every bound into the angle scale the tests use; clear() sets it to 0.
	/// </summary>
	private double m_primem;
	private double m_factor;
  	/**Fields***********************************************************************/
	public double getLLon()
	{
		// Getters return the raw stored values, not the converted ones.
		return m_llon;
	}
	public double getSLat()
	{
		return m_slat;
	}
	public double getRLon()
	{
		return m_rlon; 
	}
	public double getNLat()
	{
		return m_nlat;
	}
	public double getPrimem()
	{
		return m_primem;
	}
	public double getFactor()
	{
		return m_factor; 
	}
    
	public void setLLon(double llon)
	{
		m_llon = llon;
	}

	public void setSLat(double slat)
	{
		m_slat = slat;
	}

	public void setRLon(double rlon)
	{
		m_rlon=rlon; 
	}


	public void setNLat(double nlat)
	{
		m_nlat = nlat;
	}

	public void setPrimem(double primem)
	{
		m_primem=primem;
	}
	public void setFactor(double factor)
	{
		m_factor=factor; 
	}
  	/**Methods*********************************************************************/
  	/* Constructors **/
/*******************************************************************************/
public PeGCSExtent()
{
    // Zeroes all fields, so a new extent is empty.
    clear();
}
/*******************************************************************************/
public PeGCSExtent(double llon, double slat, double rlon, double nlat,
			double primem, double factor)
{
	m_llon = llon;
	m_slat = slat ;
	m_rlon = rlon;
	m_nlat = nlat;
	m_primem = primem;
	m_factor = factor;
}
/*******************************************************************************/
public PeGCSExtent(double llon, double slat, double rlon, double nlat)
{
	m_llon= llon;
	m_slat = slat;
	m_rlon = rlon;
	m_nlat = nlat ;
	m_primem =  0.0;
	// The default factor 1.7453292519943295E-2 is pi/180, so these bounds are read as degrees with
	// prime meridian 0.
	m_factor = 1.7453292519943295E-2;
}
/*******************************************************************************/
public PeGCSExtent(PeGCSExtent e)
{
	// Copies all six fields; a null e throws NullReferenceException.
	m_llon= e.m_llon;
	m_slat = e.m_slat;
	m_rlon = e.m_rlon;
	m_nlat = e.m_nlat ;
	m_primem = e.m_primem;
	m_factor = e.m_factor;
}

  /**Methods**********************************************************************/
/*******************************************************************************/
public void clear()
{
    m_llon = 0.0;
    m_slat = 0.0; 
    m_rlon = 0.0; 
    m_nlat = 0.0;
    m_primem = 0.0;
    m_factor = 0.0;
}
/*******************************************************************************/
public bool isEmpty()
{
    // Zero width or zero height under PE_EQ counts as empty; inverted bounds do not.
    if (PeMacros.PE_EQ(m_llon, m_rlon) || PeMacros.PE_EQ(m_slat, m_nlat))
    {
       return true;
    }
    return false;
}
/*******************************************************************************/
public bool isWorld()
{
    // An empty extent is never the world. Otherwise the converted south bound must equal -PE_PI2,
    // the north bound PE_PI2, and the right minus left longitude after delta must equal 2*pi
    // (6.2831853071795862).
    if (isEmpty())
    {
        return false;
    }
	  double p = m_primem * PeDefs.PE_PI180;
	  double llon = PeMath.delta((m_llon * m_factor) + p);
	  double rlon = PeMath.delta((m_rlon * m_factor) + p);
	  double tlat = m_slat * m_factor;
	  double blat = m_nlat * m_factor;
	  double lon_delta = rlon - llon;  
	  
	  return PeMacros.PE_EQ(tlat, -PeDefs.PE_PI2) && PeMacros.PE_EQ(blat, PeDefs.PE_PI2) && PeMacros.PE_EQ(lon_delta, 6.2831853071795862);
}
/*******************************************************************************/
public bool isEqual(PeGCSExtent e)
{
	// A null argument gives false. Two empty extents are equal whatever their fields, and an empty
	// and a non-empty extent are unequal. Otherwise all six raw fields are compared, so the same
	// rectangle in degrees and in radians is not equal.
	if (e != null)
	{
        bool emptya = isEmpty();
        bool emptyb = e.isEmpty();
        if (emptya && emptyb)
		{
		  return true;
		}
        if (emptya && !emptyb)
		{
          return false;
		}
        if (!emptya && emptyb)
		{
          return false;
		}

        if (PeMacros.PE_EQ(m_llon, e.m_llon) 
			&& PeMacros.PE_EQ(m_slat,e.m_slat) 
			&& PeMacros.PE_EQ(m_rlon,e.m_rlon) 
			&& PeMacros.PE_EQ(m_nlat, e.m_nlat) 
			&& PeMacros.PE_EQ(m_primem,e.m_primem)
			&& PeMacros.PE_EQ(m_factor, e.m_factor)
			)
		{
           return true;
		}

	}
    return false;
}/*extentIsEqual*/
/*******************************************************************************/
public double extentArea(double a, double e2)
{
	// An empty extent has area 0.
	double area = 0.0;
	if (!isEmpty()) 
	{
		double blat = m_slat * m_factor;
		double tlat = m_nlat * m_factor;
		double llon = m_llon * m_factor;
		double rlon = m_rlon * m_factor;

        double lon = rlon - llon;
        // When the converted right longitude is less than the left, 2*pi is added for the seam;
        // for example, 170 to -170 degrees gives -340 + 360 = 20 degrees of width.
        if (lon < 0.0)
		  lon += PeDefs.PE_2PI;

        area = PeMath.lune_surface_area(a, e2, blat, tlat, lon);
	}
    return area;
}
/*******************************************************************************/
public double extentAreaWGS84()
{
        // These are the WGS84 semi-major axis in meters and first eccentricity squared.
        double a = (double)6.378137e+6;
	double e2 = (double)6.6943799901413165e-3;
        return extentArea(a, e2);
}
/*******************************************************************************/
public int gcs_extent_relation(double lon, double lat, double factor,
                            double primem)
{
    // Returns 0 when the extent is empty or the point is outside, 4 when it is inside, 1 when it
    // is on an edge and 3 when it is on a corner.
    int relation;
	bool lon_inside;
	bool lat_inside;

    if (isEmpty())
    {
       return 0;
    }
  // The point is converted with its own factor and prime meridian, and the extent with its own.
  double gcs_primem = primem * PeDefs.PE_PI180;
  double clon = PeMath.delta((lon * factor) + gcs_primem);
  double clat = lat * factor;
  gcs_primem = this.m_primem * PeDefs.PE_PI180;
  double llon = PeMath.delta((this.m_llon * this.m_factor) + gcs_primem);
  double rlon = PeMath.delta((this.m_rlon * this.m_factor) + gcs_primem);
  double blat = this.m_slat * this.m_factor;
  double tlat = this.m_nlat * this.m_factor;

  // Left greater than right marks a seam crossing, where inside means east of left or west of
  // right; with llon 3.0 and rlon -3.0, a clon of 3.1 is inside and 0 is outside.
  if (llon > rlon)
    lon_inside = clon >= llon || clon <= rlon ? true : false;
  else
    lon_inside = clon >= llon && clon <= rlon ? true : false;

  lat_inside = clat >= blat && clat <= tlat ? true : false;
  relation = lon_inside && lat_inside ? 4 : 0;
  if (relation == 4)
  {
    // Edges are matched with PE_EQ; a corner needs both a longitude edge and a latitude edge to
    // match.
    bool left = PeMacros.PE_EQ(clon, llon);
    bool bott = PeMacros.PE_EQ(clat, blat);
    bool rite = PeMacros.PE_EQ(clon, rlon);
    bool  top = PeMacros.PE_EQ(clat, tlat);

    if (left || bott || rite || top)
	{
      relation = 1;

      if ((left && bott) || (left && top) || (rite && bott) || (rite && top))
	  {
        relation = 3;
	  }

    } 
  }/*if*/
  return relation;
}/*gcs_extent_relation*/
/*******************************************************************************/
public bool gcs_extent_inside(double lon, double lat, double factor,
                            double primem)
{
  // Uses the same tests as gcs_extent_relation, with points on edges and corners counted as
  // inside.
  bool lon_inside;
  bool lat_inside;

    if (isEmpty())
    {
       return false;
    }
  double gcs_primem = primem * PeDefs.PE_PI180;
  double clon = PeMath.delta((lon * factor) + gcs_primem);
  double clat = lat * factor;
  gcs_primem = this.m_primem * PeDefs.PE_PI180;
  double llon = PeMath.delta((this.m_llon * this.m_factor) + gcs_primem);
  double rlon = PeMath.delta((this.m_rlon * this.m_factor) + gcs_primem);
  double blat = this.m_slat * this.m_factor;
  double tlat = this.m_nlat * this.m_factor;

  if (llon > rlon)
    lon_inside = clon >= llon || clon <= rlon ? true : false;
  else
    lon_inside = clon >= llon && clon <= rlon ? true : false;

  lat_inside = clat >= blat && clat <= tlat ? true : false;

  if (lon_inside)
    return lat_inside;

  return false;
}/*gcs_extent_inside*/
/*******************************************************************************/
/* Intersects two unrotated geographic extents.  The pieces of the
   intersection are stored in results, in the units and prime meridian
   of extent1.
*/
public static int gcs_extent_intersect(PeGCSExtent extent1, PeGCSExtent extent2,
    PeGCSExtent[] results)
{
	PeGCSExtent e1 = extent1;
	PeGCSExtent e2 = extent2;
	PeGCSExtent[] lresults = null;
  bool e2_completely_within_e1;
  bool e1_lon_covered;
  bool min_in_range;
  bool max_in_range;
  bool found;
  bool duplicate;
  int count, jj;
  double s;
  double[] min = new double[2], max_lat =new double[2];
  double[] orig_min = new double[2], orig_max = new double[2];
  double[] orig_min_lat = new double[2], orig_max_lat = new double[2];
	
	// A null results array is replaced by a local one, so the caller then gets only the return
	// code.
	if (results == null) {
		lresults = new PeGCSExtent[2];
		results = lresults;
	}
	// Both slots are filled and cleared, so results needs at least two elements and an unused slot
	// stays empty.
	if (results[0] == null) results[0] = new PeGCSExtent();
	if (results[1] == null) results[1] = new PeGCSExtent();

    //*clear these as we begin
	results[0].clear();
	results[1].clear();

	// A null or empty input returns 1, the same code as the degenerate check below.
	if (e2 == null || e2.isEmpty()) return 1;
	if (e1 == null || e1.isEmpty()) return 1;

	
  e2_completely_within_e1 = false;
  double gcs_primem = (e2.m_primem * PeDefs.PE_PI180);
  double llon2 = PeMath.delta((e2.m_llon * e2.m_factor) + gcs_primem);
  double rlon2 = PeMath.delta((e2.m_rlon * e2.m_factor) + gcs_primem);
  double blat2 = e2.m_slat * e2.m_factor;
  double tlat2 = e2.m_nlat * e2.m_factor;
  gcs_primem = (e1.m_primem * PeDefs.PE_PI180);
  double llon1 = PeMath.delta((e1.m_llon * e1.m_factor) + gcs_primem);
  double rlon1 = PeMath.delta((e1.m_rlon * e1.m_factor) + gcs_primem);
  double blat1 = e1.m_slat * e1.m_factor;
  double tlat1 = e1.m_nlat * e1.m_factor;

/*degenerate extents*/
  if (PeMacros.PE_EQ(blat2, tlat2) || PeMacros.PE_EQ(llon2, rlon2) ||
    PeMacros.PE_EQ(blat1, tlat1) || PeMacros.PE_EQ(llon1, rlon1))
  {
    return 1;
  }

/*completely outside in latitude*/
  if (blat1 >= tlat2 || tlat1 <= blat2)
  {
    return 0;
  }
  // Clips latitude to the overlap. With e1 at 10..40 and e2 at 0..30, min_lat1 is 10 and max_lat1
  // is 30; the flag is set only when both of e1's latitude bounds lie within e2's range.
  min_in_range = ((blat1 - blat2) >= 0 && (tlat2 - blat1) >= 0);
  max_in_range = ((tlat1 - blat2) >= 0 && (tlat2 - tlat1) >= 0);
  double min_lat1 = min_in_range ? blat1 : blat2;
  double max_lat1 = max_in_range ? tlat1 : tlat2;
  e2_completely_within_e1 = min_in_range && max_in_range ? true : false;

  bool  llon2_grtr_rlon2 = llon2 > rlon2 ? true : false;
  bool  llon1_grtr_rlon1 = llon1 > rlon1 ? true : false;
  
  // A seam-crossing e1 is unrolled twice, once ending at rlon1 and once starting at llon1, so an
  // overlap on either side is found; llon1 3 and rlon1 -3 give about [-3.28, -3] and [3, 3.28].
  if (llon1_grtr_rlon1)
  {
    orig_min[0] = llon1 - PeDefs.PE_2PI;
    orig_max[0] = rlon1;
    orig_min[1] = llon1;
    orig_max[1] = rlon1 + PeDefs.PE_2PI;
    count = 2;
  }
  else
  {
    orig_min[0] = llon1;
    orig_max[0] = rlon1;
    count = 1;
  }

  // e2's longitudes are unrolled the same way; the *_lat arrays hold longitudes.
  if (llon2_grtr_rlon2)
  {
    orig_min_lat[0] = llon2 - PeDefs.PE_2PI;
    orig_max_lat[0] = rlon2;
    orig_min_lat[1] = llon2;
    orig_max_lat[1] = rlon2 + PeDefs.PE_2PI;
  }
  else
  {
    orig_min_lat[0] = llon2;
    orig_max_lat[0] = rlon2;
  }

  // Strict comparisons mean longitude ranges that only touch count as no overlap, which returns 0.
  found = false;
  for (int ii = 0; ii < count; ii++)
  {
    for (jj = 0; jj < ((llon2_grtr_rlon2)?2:1); jj++)
    {
	    if (orig_min[ii] < orig_max_lat[jj] && orig_max[ii] > orig_min_lat[jj])
	    {
        found = true;
        break;
	    }
    }/*for jj*/
    if (found) break;
  }/*for ii*/
  if (!found) return 0;

  /* locate the intercepts between eXtents */
  jj = 0;

  // Each overlapping pair gives a piece from the larger minimum to the smaller maximum, passed
  // through delta.
  for (int ii = 0; ii < count; ii++)
  {
      /* for each portion of e1 */
      for (int k = 0; k < ((llon2_grtr_rlon2)?2:1); k++)
      {
		  /* with respect to each portion of e2 */
		  if (orig_min[ii] < orig_max_lat[k] && orig_max[ii] > orig_min_lat[k])
		  {
			  /* if the portion of e1 overlaps the portion of e2 */
			  min_in_range = orig_min[ii] - orig_min_lat[k] >= 0 && orig_max_lat[k] - orig_min[ii] >= 0 ? true: false;
			  max_in_range = orig_max[ii] - orig_min_lat[k] >= 0 && orig_max_lat[k] - orig_max[ii] >= 0 ? true : false;
			  double min1 = min_in_range ? orig_min[ii] : orig_min_lat[k];
			  double max1 = max_in_range ? orig_max[ii] : orig_max_lat[k];
			  min1 = PeMath.delta(min1);
			  max1 = PeMath.delta(max1);
			  // A piece equal to a stored one is dropped. A piece that starts where a stored one
			  // ends, or that starts at -PE_PI while the stored one ends at PE_PI, extends it, and
			  // the mirror case extends the stored start. Only unmatched pieces are appended, and
			  // jj counts them.
			  duplicate = false;
			  for (int m = 0; m < jj; m++) /* check if this segment is already represented */
  			  {
				  if (PeMacros.PE_EQ(min1, min[m]) && PeMacros.PE_EQ(max1, max_lat[m]))
				  {
					  duplicate = true;
				  } 
				  else if (PeMacros.PE_EQ(min1, max_lat[m]) || (PeMacros.PE_EQ(min1, -PeDefs.PE_PI) && PeMacros.PE_EQ(max_lat[m], PeDefs.PE_PI)))
				  {
					  max_lat[m] = max1;
					  duplicate = true;
				  }
				  else if (PeMacros.PE_EQ(max1, min[m]) || (PeMacros.PE_EQ(max1, PeDefs.PE_PI) && PeMacros.PE_EQ(min[m], -PeDefs.PE_PI)))
				  {
					  min[m] = min1;
					  duplicate = true;
				  }
				}
				 if (!duplicate)
				 {
					min[jj] = min1;
					max_lat[jj] = max1;
					jj = jj + 1;
				 }
			 }/*if (orig_min[ii]*/
		  }/*for (int k = 0*/
  }/*for (ii*/
  // s sums the piece widths and is compared with rlon1 - llon1.
  s = 0.0;
  for (int ii = 0; ii < jj; ii++)
  {
      /* sum up the differences between present slices */
	  s = s + (max_lat[ii] - min[ii]);
  }
  e1_lon_covered = PeMacros.PE_EQ(s, rlon1 - llon1) ? true : false;

  // llon1 is reused for e1's prime meridian, which is subtracted when each piece is converted back
  // to e1's units; every piece shares the clipped latitudes.
  llon1 = e1.m_primem * PeDefs.PE_PI180;
  for (int ii = 0; ii < jj; ii++)
  {
    results[ii].m_llon = (PeMath.delta(min[ii] - llon1)) / e1.m_factor;
    results[ii].m_slat = (PeMath.delta(min_lat1)) / e1.m_factor;
    results[ii].m_rlon = (PeMath.delta(max_lat[ii] - llon1)) / e1.m_factor;
    results[ii].m_nlat = (PeMath.delta(max_lat1)) / e1.m_factor;
    results[ii].m_factor = e1.m_factor;
    results[ii].m_primem = e1.m_primem;
  }
  int relation;
  // Returns 4 when both flags hold, 2 for two pieces, 3 for one piece and 0 for none.
  relation = e2_completely_within_e1 && e1_lon_covered ?
                4 : (jj > 1) ? 2 :
                    (jj == 1) ? 3 :
                                0;

  return relation;
}/*gcs_extent_intersect*/
}/*Class*/
}/*Namespace*/
