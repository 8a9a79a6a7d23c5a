using System;

namespace SELVEREN.MobileBridge.Rapi
{
    /// <summary>
    /// Calls a function of a DLL on the device, converting the input to and the answer from bytes.
    /// </summary>
    public interface IRapiInvoker
    {
        TOut Invoke<TIn, TOut>(string dllPath, string functionName, TIn input, Func<TIn, byte[]> toByteArray, Func<byte[], TOut> fromByteArray);
    }
}
