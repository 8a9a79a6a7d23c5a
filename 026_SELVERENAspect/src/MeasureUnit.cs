namespace SELVEREN.Aspect {
	/// <summary>
	/// Represents the units of measure.
	/// </summary>
	public enum MeasureUnit { Feet, Meters }

}
