namespace SELVEREN.Aspect
{
    /// <summary>
    /// A type that changes on a whim (e.g. a part layer) and must be "canned" at times,
    /// i.e. clean.  In other words a type that has a concept of a dirty state.  This interface
    /// also provides a revert operation with which data can travel between dirty and clean states.
    /// </summary>
    public interface IRevertable : ICannable
    {
        /// <summary>
        /// Reverts the object back to its clean state.
        /// </summary>
        void Revert();
    }
}
