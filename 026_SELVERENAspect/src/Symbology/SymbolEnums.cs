using System.Drawing;

namespace SELVEREN.Aspect.Symbology {
	#region Enums

	/// <summary>
	/// Represents the different size types of icons
	/// </summary>
	public enum IconSize {
		Size16X16, Size10X10, Size24X24, Size48X48, QVGA, VGA,

		// Names the programs use, by pixel size: 10 (tiny), 16 (small), 24 (medium), 48 (large),
		// the handheld screen sizes (32 and 64 pixels).
		Small = Size16X16,
		Tiny = Size10X10,
		ExtraSmall = Size10X10,
		Medium = Size24X24,
		Normal = Size24X24,
		Large = Size48X48,
		SizeQvga = QVGA,
		Size32px = QVGA,
		SizeVga = VGA,
		Size64px = VGA,
		ExtraLarge = VGA,
	}

	/// <summary>
	/// Represents the different types of simple symbols
	/// </summary>
	public enum SimpleSymbolType {
		Circle, Square, Triangle, Diamond,

		// Names the programs use.
		Marker = Circle,
		Shape = Square,
	}

	/// <summary>
	/// Represents the different types of symbols
	/// </summary>
	public enum SymbolType {
		Icon, Simple, Custom,

		// Names the programs use.
		Default = Icon,
		IconPack = Icon,
		PointStandard = Icon,
		SimpleMarker = Simple,
		PointSimple = Simple,
		CircleIcon = Simple,
		UserDefined = Custom,
		UserDefinedImage = Custom,
		PointCustom = Custom,
	}

	/// <summary>
	/// Represents the different types of icons used in SELVEREN Aspect
	/// </summary>
	public enum IconType {
		MapIcon, PartBrowserIcon, PartUsageIcon,

		// Names the programs use.
		Default = MapIcon,
		Icon = MapIcon,
		Regular = MapIcon,
		Point = MapIcon,
		MapObject = PartBrowserIcon,
		Unknown = PartBrowserIcon,
		PartTypes = PartUsageIcon,
	};

	#endregion Enums

}
