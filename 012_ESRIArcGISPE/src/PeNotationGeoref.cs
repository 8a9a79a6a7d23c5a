/*
 * Converts GEOREF strings to geographic coordinates, with wrappers between flat arrays and n-by-2
 * arrays. georef_to_geog reads four letters for 15-degree and 1-degree cells, then splits a digit
 * run into longitude and latitude minutes, and finally scales degrees to the unit of geogcs.
 */
namespace ESRI.ArcGIS.PE
{

using System;

/* PeNotationGeoref.cs
   GEOREF grid notation functions.
   Implements:
   georef_to_geog(geogcs, n, str, coord)
   geog_to_georef(geogcs, n, coord, num_digits, numeric_rounding, str)
 */

public partial class PeNotationGeoref
{
	//---- METHODS -------------------------------------------------------


public static int
georef_to_geog(PeGeogcs geogcs,
  int n, string[] str, double[,] coord)
{
double DEG_TO_RAD = (Math.PI/180.0);
double unit_factor;
int i, j, k, ll, high, n_done;
int num_digits;
string zones = "ABCDEFGHJKLMNPQRSTUVWXYZ";
string minute_zones = "ABCDEFGHJKLM";
string second_zones = "ABCDEFGHJKLMNPQ";
string digits = "0123456789";
string s, digit_str;
int   idx1, idx2, sec, sec1, sec2;
double factor;
double tmp1, tmp2;


	// Without a geogcs the output stays in degrees.
	if (coord == null || str == null) return 0;
	if (geogcs != null)
		unit_factor = geogcs.getUnit().getUnitFactor();
	else
		unit_factor = DEG_TO_RAD;

	n_done = 0;
	for (k=0; k<n; ++k)
	{
		// Each output starts as NaN, so any string that fails a check below keeps NaN there and is
		// not counted.
		coord[k,0] = double.NaN;
		coord[k,1] = double.NaN;
		if (str[k] != null)
		{
			s = str[k].Trim();
			ll = s.Length;
			high = ll;
			if (high == 0)
				continue;
			// Characters before the first letter found in zones are skipped, and four letters must
			// start there.
			for (i=0, idx1 = -1, j=0; i<high; ++i)
				if ((idx1 = zones.IndexOf(s[i])) >= 0)
				{
					j = i;
					break;
				}
			if (idx1 == -1 || j+3 >= ll)
				continue;
			idx2 = minute_zones.IndexOf(s[j+1]);
			if (idx2 == -1)
				continue;
			sec1 = idx2;
			idx2 = second_zones.IndexOf(s[j+2]);
			if (idx2 == -1)
				continue;
			sec2 = idx2;
			idx2 = second_zones.IndexOf(s[j+3]);
			if (idx2 == -1)
				continue;
			sec = idx2;
			for (i=j+4; i<ll; ++i)
				if ((idx2 = digits.IndexOf(s[i])) == -1)
					break;
			if (idx2 == -1)
				continue;
			// remainder are digits
			i = ll - (j+4);		// i == number of digit chars
			// The digit run must have an even length from 4 to 18. Its first half is longitude
			// minutes and its second half is latitude minutes, scaled so that the first two digits
			// are whole minutes.
			if (i < 4 || i > 18 || (i %2) != 0)
				continue;
			num_digits = i/2;
			ll = j+4;
			digit_str = s.Substring(ll,num_digits);
			tmp1 = PeConvert.atoi(digit_str);
			ll += num_digits;
			digit_str = s.Substring(ll);
			tmp2 = PeConvert.atoi(digit_str);
			factor = Math.Pow(10.0,2 - num_digits);
			tmp1 *= factor;
			tmp2 *= factor;
			// Example: MKPG3041 gives idx1 11, sec1 9, sec2 13 and sec 6. Longitude is
			// -180+165+13+0.5 = -1.5 and latitude is -90+135+6+41/60 ≈ 51.683.
			coord[k,0] = -180.0 + idx1 * 15.0 + sec2 * 1.0 + tmp1/60.0;
			coord[k,1] =  -90.0 + sec1 * 15.0 + sec * 1.0 + tmp2/60.0;
			if (!PeMacros.PE_EQ(unit_factor,Math.PI/180.0))
			{
				coord[k,0] *= DEG_TO_RAD/unit_factor;
				coord[k,1] *= DEG_TO_RAD/unit_factor;
			}
			n_done++;
		}
	}
	return n_done;
}


public static int
geog_to_georef(PeGeogcs geogcs,
   int n,
   double[] coord,
   int num_digits, bool numeric_rounding, string[] str)
{
double[,] tcoord;
int code;

	tcoord = new double[n,2];
	// Unpacks the flat array into rows before calling the n-by-2 overload.
	PeArrays.toDoubleDimension(coord,tcoord,n);
	code = geog_to_georef(geogcs, n, tcoord,
							 num_digits, numeric_rounding, str);
	return code;
}

/* Single dimension coordinates in and out */
public static int
georef_to_geog(PeGeogcs geogcs,
  int n, string[] str, double[] coord)
{
int code;
double[,] tcoord = new double[n,2];

	code = georef_to_geog(geogcs,n,str,tcoord);
	PeArrays.toSingleDimension(tcoord,coord,n);

	return code;
}

}
}
