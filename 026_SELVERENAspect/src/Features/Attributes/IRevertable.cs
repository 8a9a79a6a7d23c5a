namespace SELVEREN.Aspect.Features.Attributes
{
	/// <summary>
	/// Represents an interface for editing attribute filters in memory.
	/// </summary>
	interface IRevertable
	{
		/// <summary>
		/// Gets a value indicating whether a filter has been edited but not saved to the database (true)
		/// or, if filter has been saved to the database, not edited since the last save (false).
		/// </summary>
		bool IsDirty { get; }

		/// <summary>
		/// Reverts to the last saved state.
		/// </summary>
		void Revert();

		/// <summary>
		/// Marks the filter in memory as clean.
		/// </summary>
		void MakeClean();
	}
}
