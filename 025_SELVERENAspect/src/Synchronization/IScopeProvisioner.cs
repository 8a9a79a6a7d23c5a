using SELVEREN.Common.Data.SqlCe;

namespace SELVEREN.Aspect.Synchronization
{
    /// <summary>
    /// Prepares a database for sync under one scope, or removes that preparation.
    /// </summary>
    public interface IScopeProvisioner
    {
        string ObjectPrefix { get; }

        string ScopeName { get; }

        void Provision(SqlCeDatabase project);

        void Deprovision(SqlCeDatabase project);
    }
}
