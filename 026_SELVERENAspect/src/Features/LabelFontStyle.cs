namespace SELVEREN.Aspect.Features {
	/// <summary>
	/// Represents the font styles of a feature label.
	/// </summary>
	public enum LabelFontStyle { Regular, Bold, Italic }

}
