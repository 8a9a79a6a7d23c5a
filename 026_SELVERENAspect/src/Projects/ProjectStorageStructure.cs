namespace SELVEREN.Aspect.Projects {
	/// <summary>
	/// Represents the database storage enigns that the project data box uses to serialize data
	/// </summary>
	public enum StorageEngine {
		SqlCe,

		// Names the programs use.
		SqlCE = SqlCe,
		SqlServerCompact = SqlCe,
	}

	/// <summary>
	/// Represents the sort orders of a project listing
	/// </summary>
	public enum ProjectSortOrder {
		AlphabeticalAscending, AlphabeticalDescending, DateAscending, DateDescending,

		// Names the programs use.
		ByNameAscending = AlphabeticalAscending,
		ByNameDescending = AlphabeticalDescending,
		ByDateTimeAscending = DateAscending,
		ByDateTimeDescending = DateDescending,
	};

}
