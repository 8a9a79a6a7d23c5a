namespace ESRI.ArcGIS.PE
{
using System;


/*.PE_VTTRANSFORMATIONS
NAME
        PE_VTTRANSFORMATIONS -- Pe Vertical Transformations

DESCRIPTION

Methods for direct and bulk transformation between a pair of vertical
 datums
*/

//########################################################################

public class PeVTTransformations
{
//pe_vertToVert() --
public static int vertToVert(PeVerttran verttran, int n, double[,] coord, double[] h,
                    int direction)
{
// Converts n heights in h in place between the two vertcs of verttran, vertcs1 to vertcs2 for
// forward. Returns the method function's result, or 0 without touching h for empty input, a
// missing coord or constants, or an unhandled method code.
PeGeogcs geogcs = null;
PeVertcs vertcs1 = null, vertcs2 = null;
PeVTMethod vertMethod = null;
PeDatum datum = null;
PeSpheroid spheroid = null;
PePrimem primem = null;
PeLinunit unit1 = null, unit2 = null;
PeAngunit angunit = null;
PeVTMethodFunction method = null, forward = null, inverse = null;
PeParameter[] parms = new PeParameter[16];
PeConstants constants = null;

double[] abcd = new double[2];
double c0,     //primem offset from greenwich
      u,     //angular conversion factor (1 radian = units)
      f0,    //source vertcs unit factor
      df0;   //destination vertcs unit factor
double[] hParms = new double[16];
double    s_f0,        /* source direction sign        */
    s_df0,       /* destination direction sign   */
    so;          /* source vertical shift        */
double  zf_df0;      /* destination vertical shift   */
String vm_name = null;
int[] vm_ivals = null;
float[] vm_fvals = null;
double[] vm_dvals = null;


int retVal, i;

int dir = direction;
switch (dir)
{
  //peVTTransForward, peVTTransInverse --
  case (int)PeDefs.PE_TRANSFORM_1_TO_2:
  case (int)PeDefs.PE_TRANSFORM_2_TO_1:

  if ((verttran == null) || (h == null) || (n <= 0)) return 0;

  //get geogcs; a verttran between two vertcs alone has none, and only methods that need no
  //coordinates can run then
  geogcs = (PeGeogcs)verttran.getCoordsys();
  c0 = 0.0;
  u = PeDefs.PE_PI180;
  if (geogcs != null)
  {
  //get primem
  primem = geogcs.getPrimem();
  c0     = primem.getLongitude();

  //get angular conversion unit
  angunit = geogcs.getUnit();
  u = angunit.getUnitFactor();

  //get spheroid
  datum   = geogcs.getDatum();
  spheroid = datum.getSpheroid();
  abcd[0] = spheroid.getAxis();
  abcd[1] = spheroid.getFlattening();
  // Flattening becomes eccentricity squared, e2 = f(2 - f): f = 1/298.257223563 gives about
  // 0.00669438.
  abcd[1] = abcd[1] * (2 - abcd[1]);
  }

  //get source vertcs conversion factor
  vertcs1 = verttran.getVertcs1();
  unit1   = vertcs1.getUnit();
  f0      = unit1.getUnitFactor();

  //get destination vertcs conversion factor
  vertcs2 = verttran.getVertcs2();
  unit2   = vertcs2.getUnit();
  df0     = unit2.getUnitFactor();

  //get vtmethod
  vertMethod = verttran.getVTMethod();

  //get functions for direct and inverse transforms
  forward = vertMethod.getForward();
  inverse = vertMethod.getInverse();

  //get vtmethod code
  int vtmeth = vertMethod.getCode();

  //choose direction...
  method = ((direction == (int)PeDefs.PE_TRANSFORM_1_TO_2)) ? forward : inverse;

  //fill allowed parms with their defaults, given inputs...
  parms = vertcs1.getParameters();
  s_f0  = (parms[1] != null) ? parms[1].getValue() : 1.0;
  s_f0  = PeMacros.PE_SGN(1.0, s_f0);
  so    = (parms[0] != null) ? parms[0].getValue() : 0.0;

  parms = vertcs2.getParameters();
  s_df0 = (parms[1] != null) ? parms[1].getValue() : 1.0;
  s_df0 = PeMacros.PE_SGN(1.0, s_df0);
  zf_df0  = (parms[0] != null) ? parms[0].getValue() : 0.0;

  parms = verttran.getParameters();
  // verttran parameters must have at least 16 slots. An absent parameter contributes 0.
  for (i=0; i<16; i++)
  {
    hParms[i] = (parms[i] != null) ? parms[i].getValue() : 0.0;
  }

  // Parameter 0 moves into destination units, and parameters 2 and 6 into radians via u, before
  // the method function sees them.
  hParms[0] = hParms[0] * df0;
  hParms[2] = hParms[2] * u;
  hParms[6] = hParms[6] * u;

  //arc-seconds to radians
  hParms[13] = hParms[13] * 4.84813681109536e-06;
  hParms[14] = hParms[14] * 4.84813681109536e-06;

  switch (vtmeth)
  {
    //methods that need coordinates and constants --
    case 129600:
    case 129658:
    case 129661:
    case 129665:
    case 129761:
    case 129861:
    case 129961:
      if (coord == null || geogcs == null) return 0;

      // The name of parameter 15, not its value, selects the constants these methods need.
      vm_name = (parms[15] != null) ? parms[15].getName() : null;
      if (vm_name == null || vm_name.Length == 0) return 0;

      // Status -1 stops here. Status 0 triggers a single loadConstants call, and a failed load
      // returns 0.
      int status = verttran.getConstStatus();
      if (status == -1) return 0;
      if (status == 0 && !verttran.loadConstants(true)) return 0;

      constants = verttran.getVTConstants();
      if (constants == null) return 0;

      vm_ivals = constants.getIvals();
      vm_fvals = constants.getFvals();
      vm_dvals = constants.getDvals();
      break;

    //methods that need coordinates --
    case 129657:
      if (coord == null || geogcs == null) return 0;
      break;

    case 129616:
      break;

    //default --
    default:
      return 0;
  }


  //########################################################
  // this stuff has to be done for all transforms...
  //
  switch (dir)
  {
  //case PE_VTTRANS_FORWARD --
  case (int)PeDefs.PE_TRANSFORM_1_TO_2:
    // Heights enter the method in its working units: forward uses (h - so) * f0, so so = 10 and f0
    // = 0.3048 turn 110 into 30.48. The loop is skipped for factor 1 and shift 0.
    if (f0 != 1 || so != 0)
    {
      for (i = 0; i < n; i++)
      {
        h[i] = (h[i] - so) * f0;
      }
    }
    break;

  //case PE_VTTRANS_INVERSE --
  case (int)PeDefs.PE_TRANSFORM_2_TO_1:
    if (df0 != 1 || zf_df0 != 0)
    {
      for (i = 0; i < n; i++)
      {
        h[i] = (h[i] - zf_df0) * df0;
      }
    }
    break;
  }
  retVal = method.Invoke(abcd, u, c0, s_f0, s_df0, hParms, vm_name, vm_ivals, vm_fvals, vm_dvals, n, coord, h);

  // Each post step undoes the matching pre step of the other direction: h / f0 + so reverses (h -
  // so) * f0.
  switch (dir)
  {
  //case PE_VTTRANS_FORWARD --
  case (int)PeDefs.PE_TRANSFORM_1_TO_2:
    if (df0 != 1 || zf_df0 != 0)
    {
      for (i = 0; i < n; i++)
      {
        h[i] = h[i] / df0 + zf_df0;
      }
    }
    break;

  //case PE_VTTRANS_INVERSE --
  case (int)PeDefs.PE_TRANSFORM_2_TO_1:
    if (f0 != 1 || so != 0)
    {
        for (i = 0; i < n; i++)
        {
          h[i] = h[i] / f0 + so;
        }
    }
    break;
  }

  return retVal;

  //default --
  default:
    break;
}

// An unknown direction returns 0 and leaves h unchanged.
return 0;
}


    //PeVert1ToVert2() --
    public static int vert1ToVert2(PeVerttran verttran, int n, double[,] coord, double[] h)
    {
        return vertToVert(verttran, n, coord, h, (int)PeDefs.PE_TRANSFORM_1_TO_2);
    }

    //PeVert2ToVert1() --
    public static int vert2ToVert1(PeVerttran verttran, int n, double[,] coord, double[] h)
    {
        return vertToVert(verttran, n, coord, h, (int)PeDefs.PE_TRANSFORM_2_TO_1);
    }
}

//########################################################################

}
