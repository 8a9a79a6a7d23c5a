using System.Drawing;

namespace SELVEREN.Aspect.Symbology {
	#region Enums

	/// <summary>
	/// Represents the different size types of icons
	/// </summary>
	public enum IconSize { Size16X16, Size10X10, Size24X24, Size48X48, QVGA, VGA }

	/// <summary>
	/// Represents the different types of simple symbols
	/// </summary>
	public enum SimpleSymbolType { Circle, Square, Triangle, Diamond }

	/// <summary>
	/// Represents the different types of symbols
	/// </summary>
	public enum SymbolType { Icon, Simple, Custom }

	/// <summary>
	/// Represents the different types of icons used in SELVEREN Aspect
	/// </summary>
	public enum IconType { MapIcon, PartBrowserIcon, PartUsageIcon };

	#endregion Enums

}
