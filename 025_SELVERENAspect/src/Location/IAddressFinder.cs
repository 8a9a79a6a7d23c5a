/*
 * Looks up an address string and returns the results; the token lets the caller cancel the lookup.
 */
using System.Collections.Generic;
using System.Threading;

namespace SELVEREN.Aspect.Location
{
    public interface IAddressFinder
    {
        IList<AddressResult> FindAddress(string address, CancellationToken token);
    }
}
