/*
 * Bit flags for a path; enumCalcMask and enumOGCStartPolygon share bit 0x4.
 */
namespace aldeVio
{
  enum PathFlags
  {
    enumClosed            = 0x1,
    enumHasNonLinearSegments = 0x2,
    enumCalcMask          = 0x4,
    enumOGCStartPolygon   = 0x4
  }
}
