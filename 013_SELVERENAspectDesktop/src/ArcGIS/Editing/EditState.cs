/*
 * Values for whether an edit is untouched, executed or undone.
 */
namespace SELVEREN.Aspect.Desktop.ArcGIS.Editing
{
	public enum EditState
	{
		None,
		Executed,
		Undone,
	}
}
