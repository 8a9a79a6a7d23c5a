using System;
using System.Devices;
using SELVEREN.Common.Tasks;
using SELVEREN.MobileBridge.MobileDevice;

namespace SELVEREN.MobileBridge.Rapi
{
    /// <summary>
    /// Invokes device DLL functions on the task broker's thread; failures surface as
    /// RapiInvokeException.
    /// </summary>
    internal class WindowsMobileRapiInvoker : WindowsMobileTasker<RapiInvokeException>, IRapiInvoker
    {
        private readonly RemoteDevice _remoteDevice;

        internal WindowsMobileRapiInvoker(RemoteDevice remoteDevice, TaskBroker taskBroker)
            : base(taskBroker)
        {
            if (remoteDevice == null)
                throw new ArgumentNullException("remoteDevice");

            _remoteDevice = remoteDevice;
        }

        public TOut Invoke<TIn, TOut>(string dllPath, string functionName, TIn input, Func<TIn, byte[]> toByteArray, Func<byte[], TOut> fromByteArray)
        {
            if (toByteArray == null)
                throw new ArgumentNullException("toByteArray");
            if (fromByteArray == null)
                throw new ArgumentNullException("fromByteArray");

            byte[] output = RunTask(() => _remoteDevice.Invoke(dllPath, functionName, toByteArray(input)));
            return fromByteArray(output);
        }
    }
}
