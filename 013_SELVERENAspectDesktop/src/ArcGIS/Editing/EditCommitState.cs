/*
 * Values for whether nothing, an execute or an undo was committed.
 */
namespace SELVEREN.Aspect.Desktop.ArcGIS.Editing
{
	public enum EditCommitState
	{
		None,
		ExecuteCommitted,
		UndoCommitted,
	}
}
