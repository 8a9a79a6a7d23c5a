namespace SELVEREN.Aspect
{
    /// <summary>
    /// A type with a dirty state that can be "canned", i.e. made clean.
    /// </summary>
    public interface ICannable
    {
        /// <summary>
        /// Gets a value indicating whether the object changed since it was last made clean.
        /// </summary>
        bool IsDirty { get; }

        /// <summary>
        /// Marks the current state as the clean one.
        /// </summary>
        void MakeClean();
    }
}
