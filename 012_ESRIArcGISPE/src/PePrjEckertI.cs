using System;

namespace ESRI.ArcGIS.PE
{
  internal class PePrjEckertI
  {
    const double ECKI = 0.921317731923561299797648401676108523704;
	internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
    {
		double	 a_circum, lon,lat, x, y, lon_0;
		int		i;
		double		F1;

		a_circum = sph[0];
		lon_0 = parm[2];
		
		F1 = a_circum * ECKI;
		int f=0;

		for (i = 0; i < n_in; i++) {
			lat = coord[i, 1];
			lon = PeMath.delta (coord[i, 0] - lon_0);
			// The width shrinks linearly with latitude: at lat 0, x = F1·lon, and at lat ±π/2 the
			// factor 1 − |lat|/π is 0.5.
			x = F1*lon*(1.0 - Math.Abs(lat)/Math.PI);
			y = F1*lat;

			coord[i,0]=x;
			coord[i,1]=y;
			f++;
		}
		return f;
    }

    internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
    { 
      double  a_circum, lon, x, y,ly, lon_0;
      int cc;
      
      double F1;
      
      a_circum = sph[0];
      F1 = a_circum * ECKI;
      
      lon_0 = parm[2];

      cc=0;
      
      for(int i=0; i<n_in; i++)
      {
		x = coord[i, 0];
		y = coord[i, 1];
		
		ly = y / F1;
		// Latitude comes straight from y, so the same width factor is rebuilt from ly and divided
		// out.
		lon = x / (F1*(1.0 - Math.Abs (ly)/Math.PI));
		
      	coord[i,1]=ly;
      	coord[i,0]= PeMath.delta (lon + lon_0);
      	cc++;
      }
     	 	return cc;
    }

    public PePrjEckertI()
    {
    }

	internal static PeProjListEntry vector = new PeProjListEntry(
		43015, "ESRI","10.1.0", "Eckert_I",
		new PeProjectionFunction(forward),
		new PeProjectionFunction(inverse),
		null);
  }
}
