namespace SELVEREN.Aspect {
	/// <summary>
	/// Represents the units of measure.
	/// </summary>
	public enum MeasureUnit {
		Feet, Meters,

		// Names the programs use.
		Foot = Feet,
		English = Feet,
		Imperial = Feet,
		FeetAndInches = Feet,
		Meter = Meters,
	}

}
