/*
 * Maps each synchronizable item of type T to the project version info paired with it.
 */
using System.Collections.Generic;
using SELVEREN.Common.Data.SqlCe;

namespace SELVEREN.Aspect
{
    public interface ISynchableItemEnumerator<T>
        where T : SynchableItemInfo
    {
        Dictionary<T, ProjectVersionInfo> EnumerateItems();
    }
}
