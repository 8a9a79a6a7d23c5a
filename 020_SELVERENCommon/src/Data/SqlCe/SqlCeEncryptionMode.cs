/*
 * Encryption modes a SQL Server Compact database can be opened with, with the engine default at
 * zero.
 */
using System.Linq.Expressions;

namespace SELVEREN.Common.Data.SqlCe
{
    public enum SqlCeEncryptionMode
    {
        EngineDefault = 0,
        PlatformDefault,
        Ppc2003Compatibility,
    }
}
