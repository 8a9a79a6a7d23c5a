namespace SELVEREN.Aspect.Projects {
	/// <summary>
	/// Represents the database storage enigns that the project data box uses to serialize data
	/// </summary>
	public enum StorageEngine { SqlCe }

	/// <summary>
	/// Represents the sort orders of a project listing
	/// </summary>
	public enum ProjectSortOrder { AlphabeticalAscending, AlphabeticalDescending, DateAscending, DateDescending };

}
