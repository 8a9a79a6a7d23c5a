using System.Data;
using System;
using System.Data.Common;
using ESRI.ArcGIS.Mobile.SpatialReferences;
namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  /// Serializable, and a DataTable underneath, so it serializes and binds like any other table.
  /// </summary>
  [Serializable]
    public sealed class CodedValueDomain : DataTable
    {
    }
}
