using SELVEREN.MobileBridge.Rapi;

namespace SELVEREN.MobileBridge.MobileDevice
{
    /// <summary>
    /// A Windows Mobile handheld reached over RAPI: besides files, its registry, processes, windows
    /// and the functions of DLLs on it.
    /// </summary>
    public interface IWindowsMobileDevice : IMobileDevice
    {
        IRapiInvoker RapiInvoker { get; }

        IMobileDeviceRegistry Registry { get; }

        WindowsMobileSecurityConfiguration SecurityConfiguration { get; }

        string GetTempPath();

        bool IsWindowShowing(string query, WindowQueryType queryType);

        void StartProcess(string applicationName, string commandLine);
    }
}
