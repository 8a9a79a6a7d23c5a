/*
 * Export choices: Shape, Gdb, Csv, Kml and Images.
 */
namespace SELVEREN.Aspect.Desktop.ViewModels
{
	public enum ExportFileType
	{
		Shape,
		Gdb,
		Csv,
		Kml,
		Images,
	}
}
