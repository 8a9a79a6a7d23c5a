/*
 * Holds two token strings, each a new random GUID created once per process when the class is first
 * used.
 */
using System;

namespace SELVEREN.Aspect.Desktop.Messages
{
  public static class PayloadTokens
  {
    public static readonly string ActivationOverride;
  	public static readonly string MobileInstall;
    static PayloadTokens()
    {
      ActivationOverride = Guid.NewGuid().ToString();
      MobileInstall = Guid.NewGuid().ToString();
    }
  }
}
