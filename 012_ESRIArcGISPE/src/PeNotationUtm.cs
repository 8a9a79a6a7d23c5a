/*
 * Turns UTM notation strings into geographic coordinates in the angular unit of the given geogcs.
 * The overloads taking flat arrays copy through PeArrays into n×2 buffers. Each string is parsed
 * into a zone number, a band letter (or N/S under PE_UTM_OPTS_NS) and 13 digits: 6 for easting and
 * 7 for northing. These are inverted with projection 43006. Its constants are recomputed only when
 * zone or hemisphere changes from the previous string. Strings that cannot be parsed leave NaN.
 */
using System;

namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// PeNotationUtm
	/// </summary>
	public partial class PeNotationUtm
	{
		public const int PE_UTM_OPTS_NONE=0;
		public const int PE_UTM_OPTS_ADD_SPACES=1;
		public const int PE_UTM_OPTS_NS=2;

		public static int
		utm_to_geog(PeGeogcs geogcs,int n,string[] str,int mode,double[,] coord)
		{
			PeDatum datum;
			PeSpheroid spheroid;
			PeAngunit angunit;
			PeProjection projection=null;
			PeProjectionFunction inverse=null;
			PeConstants constant=null;
			PePCSConstFunction cfunc=null;

			double geoUnit;
			double[] sph=new double[2];
			double[] parm=new double[16];
			double[,] cd=new double[1,2];

			double offset_ew;
			double offset_n;
			double x,y;
			double[] dvals=null;
			int[] ivals=null;
			int zone;
			int indx;
			int az=-1;
			int godefs=-1;
			int n2,gi,irc=0;

			char b;

			string cz="CDEFGHJKLMNPQRSTUVWX";

			string s;
			int azstart,az2,k,u;

			// Null arguments, or fewer strings than n, give 0 with nothing written.
			if(geogcs==null||coord==null||str==null)
				return 0;
			if(str.Length<n)
				return 0;

			datum=geogcs.getDatum();
			spheroid=datum.getSpheroid();
			angunit=geogcs.getUnit();
			geoUnit=angunit.getUnitFactor();

			sph[0]=spheroid.getAxis();
			sph[1]=spheroid.getFlattening();
			// Flattening f becomes eccentricity squared, f(2 − f). For f = 1/298.257223563 that is
			// about 0.00669438.
			sph[1]=sph[1]*(2.0-sph[1]);

			parm[2]=0.0;
			parm[6]=0.0;
			parm[5]=1.0;
			parm[0]=0.0;
			parm[1]=0.0;

			projection=PeProjList.getProjection(43006);
			if(projection==null)
				return 0;
			inverse=projection.getInverse();
			cfunc=projection.getPCSConstFunc();
			n2=0;
			for(zone=0;zone<n;zone++)
			{
				coord[zone,0]=Double.NaN;
				coord[zone,1]=Double.NaN;
				if(str[zone]==null)
					continue;
				// Spaces are removed and letters uppercased. For example, "33t 448251 5411932"
				// yields zone 33, band T, easting 448251 and northing 5411932.
				s=str[zone].Replace(" ","");
				s=s.ToUpper();
				u=s.Length;
				if(u==0)
					continue;
	     						
				indx=0;
				for(k=0;k<u;k++)
				{
					b=s[k];
					if(!Char.IsDigit(b))
						break;
					indx=indx*10+(b-'0');
				}
				// A string made only of digits has no band letter and is skipped.
				if(k==u)
					continue;
						
				b=s[k++];
				if(!Char.IsLetter(b))
					continue;
				if((mode&PE_UTM_OPTS_NS)!=0)
				{
					if(b!='N'&&b!='S')
						continue;
					gi=(b=='N')?1:0;
				}
				else
				{
					int f=cz.IndexOf(b);
					if(f<0)
						continue;
					gi=(cz[f]<'N')?0:1;
				}
						
				azstart=k;
				for(;k<u;k++)
				{
					b=s[k];
					if(!Char.IsDigit(b))
						break;
				}
				if(k<u)
					continue;
				az2=u-azstart;
				// Exactly 13 trailing characters are required, all of them digits because of the
				// earlier check.
				if(az2!=13)
					continue;

				int v=0;
				for(k=0;k<6;k++)
				{
					b=s[azstart+k];
					v=v*10+(b-'0');
				}
				int w=0;
				for(k=6;k<13;k++)
				{
					b=s[azstart+k];
					w=w*10+(b-'0');
				}
				x=(double)v;
				y=(double)w;

				// az and godefs start at −1, so the first parsed string always computes constants.
				// Later strings reuse them while zone and hemisphere match.
				if(indx!=az||gi!=godefs)
				{
					parm[0]=500000.0;
					// The southern hemisphere uses a false northing of 10,000,000.
					parm[1]=(gi==1)?0.0:1.0e7;
					parm[5]=0.9996;
					// Zone 33 gives (33 − 31)·6 + 3 = 15°, converted to radians.
					parm[2]=PeMacros.PE_DEG_TO_RAD((indx-31)*6.0+3.0);
					parm[6]=0.0;
					constant=cfunc(sph,parm);
					if(constant!=null)
					{
						ivals=constant.getIvals();
						dvals=constant.getDvals();
					}
				}
				az=indx;
				godefs=gi;

				offset_ew=parm[0];
				offset_n=parm[1];
				cd[0,0]=x-offset_ew;
				cd[0,1]=y-offset_n;
				irc=inverse(sph,parm,1,cd,ivals,dvals);
				x=cd[0,0];
				y=cd[0,1];
				// Only a return of 1 writes a result. n2 counts every string that reached the
				// inverse, including ones it did not convert.
				if(irc==1)
				{
					coord[zone,0]=x/geoUnit;
					coord[zone,1]=y/geoUnit;
				}
				n2++;
			}
			return n2;
		}

		public static int
		geog_to_utm(PeGeogcs geogcs,int n,double[] coord,int mode,string[] str)
		{
			double[,] nc=new double[n,2];
			PeArrays.toDoubleDimension(coord,nc,n);
			int x=geog_to_utm(geogcs,n,nc,mode,str);
			return x;
		}

		public static int
		utm_to_geog(PeGeogcs geogcs,int n,string[] str,int mode,double[] coord)
		{
			double[,] nc=new double[n,2];
			int n2=utm_to_geog(geogcs,n,str,mode,nc);
			PeArrays.toSingleDimension(nc,coord,n);
			return n2;
		}


	}	// class PeNotationUtm
}	// namespace
