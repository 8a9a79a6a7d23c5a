/*
 * Converts geographic coordinates to text and back in degrees-minutes-seconds,
 * degrees-decimal-minutes and decimal-degree form. Each geog_to_* method scales a pair (longitude
 * at [i,0], latitude at [i,1]) by the geogcs unit factor, or PE_PI180 when geogcs is null,
 * normalizes it and writes one string per point with latitude first, each part ending in its
 * hemisphere letter. All the parsing methods route through dms_to_geog, which fills coord from the
 * strings and counts the points that parsed. The double[] overloads only repack the data into an
 * n×2 array and call the two-dimensional versions.
 */
using System;

namespace ESRI.ArcGIS.PE{
	public class PeNotationDms {
		public const char PE_NOTATION_NORTH	='N';
		public const char PE_NOTATION_SOUTH	='S';
		public const char PE_NOTATION_EAST	='E';
		public const char PE_NOTATION_WEST	='W';

		/// <summary>
		/// Builds the fractional part of a format: "0" padded with '#' to n characters, so n=3
		/// gives "0##" (one to three decimals), and both 0 and 1 give "0".
		/// </summary>
		static string rep(int n) {
			string start="0";
 			return start.PadRight(Math.Max(n,0),'#');
		}

		static public int geog_to_dms(
			PeGeogcs geogcs,
			int n,
			double[,] coord,
			int num_digits,
			string[] str
		) {
			double angfac=PeDefs.PE_PI180;
			// Null arrays or n<=0 return 0; otherwise n is returned whatever the values.
			if (coord==null || str==null || n<=0) {
				return 0;
			}
			if (geogcs!=null) {
				angfac=geogcs.getUnit().getUnitFactor();
			}
			// Decimal places are clamped to 0..16.
			if (num_digits<0) {
				num_digits=0;
			}
			else if (num_digits>16) {
				num_digits=16;
			}
			for (int i=0;i<n;i++) {
				if (str[i]==null) {
					str[i]="";
				}
				// Multiplying by the unit factor gives radians; longitude is normalized by
				// PeMath.delta and latitude clamped to ±PE_PI2 before both become degrees.
				double lat=coord[i,1]*angfac;
				double lon=coord[i,0]*angfac;
				lon=PeMath.delta(lon);
				if (lat>PeDefs.PE_PI2) {
					lat=PeDefs.PE_PI2;
				}
				else if (lat<-PeDefs.PE_PI2) {
					lat=-PeDefs.PE_PI2;
				}
				lat=PeMacros.PE_RAD_TO_DEG(lat);
				lon=PeMacros.PE_RAD_TO_DEG(lon);
				// Hemisphere letters are chosen before taking absolute values, so zero maps to N
				// and E.
				char nsout=(lat>=0.0)?PE_NOTATION_NORTH:PE_NOTATION_SOUTH;
				char ewout=(lon>=0.0)?PE_NOTATION_EAST:PE_NOTATION_WEST;
				lat=PeMacros.PE_ABS(lat);
				lon=PeMacros.PE_ABS(lon);
				double deg1=Math.Floor(lat);
				double deg2=Math.Floor(lon);
				lat=(lat-deg1)*60.0;
				lon=(lon-deg2)*60.0;
				double min1=Math.Floor(lat);
				double min2=Math.Floor(lon);

				double sec1=(lat-min1)*60.0;
				double sec2=(lon-min2)*60.0;
				// A seconds value PE_EQ_EPS treats as 60 within 0.0001 carries into minutes, and
				// 60 minutes into degrees: latitude 10.99999999 gives 59 min and about 59.999964
				// s, which becomes 11 00 00.
				if (PeMacros.PE_EQ_EPS(sec1,60.0,
						0.0001)) {
					sec1=0.0;
					min1++;
					if (min1==60.0) {
						min1=0;
						deg1++;
					}
				}
				if (PeMacros.PE_EQ_EPS(sec2,60.0,
						0.0001)) {
					sec2=0.0;
					min2++;
					if (min2==60.0) {
						min2=0;
						deg2++;
					}
				}
				// Latitude gets two degree digits, longitude three; with default units and
				// num_digits 2, 45.5, -122.25 prints as 45 30 00.0N 122 15 00.0W, with the current
				// culture's decimal separator since no format provider is given.
				string fmtspec1="{0:00} {1:00} {2:00."+rep(num_digits)+"}";
				string fmtspec2="{0:000} {1:00} {2:00."+rep(num_digits)+"}";
				str[i]=
					string.Format(fmtspec1,deg1,min1,sec1)+nsout+" "+
					string.Format(fmtspec2,deg2,min2,sec2)+ewout;
			}/* i loop */
			return n;
		}/* geog_to_dms */

		static public int dms_to_geog(
			PeGeogcs geogcs,
			int n,
			string[] str,
			double[,] coord
		) {
			double angfac=PeDefs.PE_PI180;
			PeDouble lat=new PeDouble();
			PeDouble lon=new PeDouble();
			int n_good=0;
			if (coord==null || str==null || n<=0) {
				return 0;
			}
			if (geogcs!=null) {
				angfac=geogcs.getUnit().getUnitFactor();
			}
			for (int i=0;i<n;i++) {
				// Each point starts as NaN, so null or unparsable strings leave NaN in both slots
				// and are left out of the returned count.
				coord[i,1]=double.NaN;
				coord[i,0]=double.NaN;
				if (str[i]!=null) {
					if (PeNotationDmsConvert.str_to_lat_lon(str[i],lat,lon)==0) {
						// Parsed degrees become radians and are divided by the unit factor, giving
						// values in the geogcs unit.
						coord[i,1]=PeMacros.PE_DEG_TO_RAD(lat.val)/angfac;
						coord[i,0]=PeMacros.PE_DEG_TO_RAD(lon.val)/angfac;
						n_good++;
					}
				}
			}/* i loop */
			return n_good;
		}/* dms_to_geog */

		static public int geog_to_ddm(
			PeGeogcs geogcs,
			int n,
			double[,] coord,
			int num_digits,
			string[] str
		) {
			double angfac=PeDefs.PE_PI180;
			if (coord==null || str==null || n<=0) {
				return 0;
			}
			if (geogcs!=null) {
				angfac=geogcs.getUnit().getUnitFactor();
			}
			if (num_digits<0) {
				num_digits=0;
			}
			else if (num_digits>16) {
				num_digits=16;
			}
			for (int i=0;i<n;i++) {
				if (str[i]==null) {
					str[i]="";
				}
				double lat=coord[i,1]*angfac;
				double lon=coord[i,0]*angfac;
				lon=PeMath.delta(lon);
				if (lat>PeDefs.PE_PI2) {
					lat=PeDefs.PE_PI2;
				}
				else if (lat<-PeDefs.PE_PI2) {
					lat=-PeDefs.PE_PI2;
				}
				lat=PeMacros.PE_RAD_TO_DEG(lat);
				lon=PeMacros.PE_RAD_TO_DEG(lon);
				char nsout=(lat>=0.0)?PE_NOTATION_NORTH:PE_NOTATION_SOUTH;
				char ewout=(lon>=0.0)?PE_NOTATION_EAST:PE_NOTATION_WEST;
				lat=PeMacros.PE_ABS(lat);
				lon=PeMacros.PE_ABS(lon);
				double deg1=Math.Floor(lat);
				double deg2=Math.Floor(lon);
				double min1=(lat-deg1)*60.0;
				double min2=(lon-deg2)*60.0;
				// Same carry as the DMS form, applied to minutes within 0.0001 of 60.
				if (PeMacros.PE_EQ_EPS(min1,60.0,
						0.0001)) {
					min1=0.0;
					deg1++;
				}
				if (PeMacros.PE_EQ_EPS(min2,60.0,
						0.0001)) {
					min2=0.0;
					deg2++;
				}
				string fmtspec1="{0:00} {1:00."+rep(num_digits)+"}";
				string fmtspec2="{0:000} {1:00."+rep(num_digits)+"}";
				str[i]=
					string.Format(fmtspec1,deg1,min1)+nsout+" "+
					string.Format(fmtspec2,deg2,min2)+ewout;
			}/* i loop */
			return n;
		}/* geog_to_ddm */

		static public int ddm_to_geog(
			PeGeogcs geogcs,
			int n,
			string[] str,
			double[,] coord
		) {
			// DDM text goes through the same parser as DMS text.
			return dms_to_geog(geogcs,n,str,coord);
		}/* ddm_to_geog */

		static public int geog_to_dd(
			PeGeogcs geogcs,
			int n,
			double[,] coord,
			int num_digits,
			string[] str
		) {
			double angfac=PeDefs.PE_PI180;
			if (coord==null || str==null || n<=0) {
				return 0;
			}
			if (geogcs!=null) {
				angfac=geogcs.getUnit().getUnitFactor();
			}
			if (num_digits<0) {
				num_digits=0;
			}
			else if (num_digits>16) {
				num_digits=16;
			}
			for (int i=0;i<n;i++) {
				if (str[i]==null) {
					str[i]="";
				}
				double lat=coord[i,1]*angfac;
				double lon=coord[i,0]*angfac;
				lon=PeMath.delta(lon);
				if (lat>PeDefs.PE_PI2) {
					lat=PeDefs.PE_PI2;
				}
				else if (lat<-PeDefs.PE_PI2) {
					lat=-PeDefs.PE_PI2;
				}
				lat=PeMacros.PE_RAD_TO_DEG(lat);
				lon=PeMacros.PE_RAD_TO_DEG(lon);
				char nsout=(lat>=0.0)?PE_NOTATION_NORTH:PE_NOTATION_SOUTH;
				char ewout=(lon>=0.0)?PE_NOTATION_EAST:PE_NOTATION_WEST;
				lat=PeMacros.PE_ABS(lat);
				lon=PeMacros.PE_ABS(lon);
				// At least one integer digit and no leading zeros: with num_digits 2 the earlier
				// point prints as 45.5N 122.25W.
				string fmtspec1="{0:##0."+rep(num_digits)+"}";
				string fmtspec2="{0:##0."+rep(num_digits)+"}";
				str[i]=
					string.Format(fmtspec1,lat)+nsout+" "+
					string.Format(fmtspec2,lon)+ewout;
			}/* i loop */
			return n;
		}/* geog_to_dd */

		static public int dd_to_geog(
			PeGeogcs geogcs,
			int n,
			string[] str,
			double[,] coord
		) {
			return dms_to_geog(geogcs,n,str,coord);
		}/* dd_to_geog */

		static public int geog_to_dms(
			PeGeogcs geogcs,
			int n,
			double[] coord,
			int num_digits,
			string[] str
		) {
			double[,] m_coord=new double[n,2];
			PeArrays.toDoubleDimension(coord,m_coord,n);
			int n_good=geog_to_dms(geogcs,n,m_coord,num_digits,str);
			return n_good;
		}/* geog_to_dms */

		static public int dms_to_geog(
			PeGeogcs geogcs,
			int n,
			string[] str,
			double[] coord
		) {
			// Parses into a temporary n×2 array and copies it back with
			// PeArrays.toSingleDimension, so unparsed points come back as NaN here too.
			double[,] m_coord=new double[n,2];
			int n_good=dms_to_geog(geogcs,n,str,m_coord);
			PeArrays.toSingleDimension(m_coord,coord,n);
			return n_good;
		}/* dms_to_geog */

		static public int geog_to_ddm(
			PeGeogcs geogcs,
			int n,
			double[] coord,
			int num_digits,
			string[] str
		) {
			double[,] m_coord=new double[n,2];
			PeArrays.toDoubleDimension(coord,m_coord,n);
			int n_good=geog_to_ddm(geogcs,n,m_coord,num_digits,str);
			return n_good;
		}/* geog_to_ddm */

		static public int ddm_to_geog(
			PeGeogcs geogcs,
			int n,
			string[] str,
			double[] coord
		) {
			return dms_to_geog(geogcs,n,str,coord);
		}/* ddm_to_geog */

		static public int geog_to_dd(
			PeGeogcs geogcs,
			int n,
			double[] coord,
			int num_digits,
			string[] str
		) {
			double[,] m_coord=new double[n,2];
			PeArrays.toDoubleDimension(coord,m_coord,n);
			int n_good=geog_to_dd(geogcs,n,m_coord,num_digits,str);
			return n_good;
		}/* geog_to_dd */

		static public int dd_to_geog(
			PeGeogcs geogcs,
			int n,
			string[] str,
			double[] coord
		) {
			return dms_to_geog(geogcs,n,str,coord);
		}/* dd_to_geog */
	}
}
