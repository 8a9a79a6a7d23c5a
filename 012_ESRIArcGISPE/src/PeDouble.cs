using System;

namespace ESRI.ArcGIS.PE 
{
  
/********************************************************************
 #K PeDouble */
 /// class PeDouble */
 public class PeDouble {
  /// double */
  public double val;
  
/********************************************************************
 #K PeDouble */
 /// PeDouble */
 public PeDouble(){
  val = 0;
 }

/********************************************************************
 #K PeDouble */
 /// PeDouble */
 public PeDouble(double dval){
  val = dval;
 }

/********************************************************************
#E PeDouble */
 /// NaN */
 public static double NaN() {
  return System.Double.NaN;
 }

/********************************************************************
 #E PeDouble */
 /// isNaN */
 public static bool isNaN(double d) {
  return System.Double.IsNaN(d);
 }

/********************************************************************
 #E PeDouble */
 /// Infinity */
 public static double Infinity(int isign) {

    if (isign >= 0)
     return System.Double.PositiveInfinity;
   else
     return System.Double.NegativeInfinity;

 }

/********************************************************************
 #E PeDouble */
 /// isInfinity */
 public static bool isInfinity(double d) {
  return (System.Double.IsPositiveInfinity(d) || System.Double.IsNegativeInfinity(d));
 }
 
/********************************************************************
 #E PeDouble */
 /// isPosInfinity */
 public static bool isPosInfinity(double d) {
  return System.Double.IsPositiveInfinity(d);
 }
 
/********************************************************************
 #E PeDouble */
 /// isNegInfinity */
 public static bool isNegInfinity(double d) {
  return System.Double.IsNegativeInfinity(d);
 }

}



}
