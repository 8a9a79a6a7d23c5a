// Stand-in for the device designer's services (Visual Studio smart-device SDK, not to be had
// here). Visual Studio hands them to a designer through its site; outside it nothing offers them,
// and a designer asking for them gets null.
using System.Reflection;

namespace Microsoft.CompactFramework.Build
{
    /// <summary>
    /// Resolves types against the device platform the project targets.
    /// </summary>
    public interface IDeviceTypeResolutionService
    {
    }

    /// <summary>
    /// Loads the design-time metadata assembly (asmmeta) of a device assembly for the target
    /// platform; null when there is none.
    /// </summary>
    public interface IAsmmetaBindingService
    {
        Assembly LoadAsmMetaAssembly(AssemblyName assemblyName, IDeviceTypeResolutionService deviceTypeResolutionService);
    }
}
