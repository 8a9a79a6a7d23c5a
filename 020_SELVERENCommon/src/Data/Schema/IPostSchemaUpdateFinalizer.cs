namespace SELVEREN.Common.Data.Schema
{
    /// <summary>
    /// Provides an interface for a post schema update finalizers - 
    /// used to finalize updates and make adjustments to data after all schema update commands have been executed.
    /// </summary>
    public interface IPostSchemaUpdateFinalizer
    {
        /// <summary>
        /// Runs once after all schema update commands, so data fixes can rely on the final schema.
        /// </summary>
        void FinalizeSchemaUpdate(Database database);
    }
}
