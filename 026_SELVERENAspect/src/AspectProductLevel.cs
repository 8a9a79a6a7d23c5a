namespace SELVEREN.Aspect {
	/// <summary>
	/// Represents the product levels (editions) of the application.
	/// </summary>
	public enum AspectProductLevel { None, Standard, Professional, Free, Demo }

}
