using System;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  /// Abstract base that takes native handles and follows the Dispose pattern.
  /// </summary>
  public abstract class Crypto
  {
    /// <summary>
    /// Takes raw native pointers for the message digest and public key.
    /// </summary>
    protected void Initialize(IntPtr messageDigest, IntPtr publicKey) { }
    protected virtual void Dispose(bool disposing) { }
    public void Dispose() { }
  }
}
