namespace SELVEREN.Aspect {
	/// <summary>
	/// Represents the ways geometry vertices can be collected (by time, by distance or manually).
	/// </summary>
	public enum GeometryCollectionStyle {
		Time, Distance, Manual,

		// Names the programs use.
		Continuous = Manual,
	}

}
