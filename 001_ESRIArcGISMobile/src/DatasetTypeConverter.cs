/*
 * Internal enums for render status, native field type codes and the result of opening a store;
 * NativeFieldType runs 0 to 11, with Invalid at -1 and DateTime set apart at 64.
 */
using ESRI.ArcGIS.Mobile.DataProducts;
using ESRI.ArcGIS.Mobile.DataProducts.RasterData;
using ESRI.ArcGIS.Mobile.MobileServices;

namespace ESRI.ArcGIS.Mobile
{
  internal enum RenderStatus
  {
    None,
    Restart,
    Partial,
    Layers,
    Full
  };

  #region NativeFieldType

  internal enum NativeFieldType
  {
    Invalid = -1,
    Int16 = 0,
    Int32 = 1,
    Single = 2,
    Double = 3,
    String = 4,
    Date = 5,
    Oid = 6,
    Geometry = 7,
    Blob = 8,
    Raster = 9,
    Guid = 10,
    GlobalID = 11,
    DateTime = 64
  }

  #endregion NativeFieldType

  #region OpenResult

  internal enum OpenResult
  {
    Success = 0,
    FileNotFound = 1,
    InvalidVersion = 2,
    Failure = 3
  }

  #endregion OpenResult
}
