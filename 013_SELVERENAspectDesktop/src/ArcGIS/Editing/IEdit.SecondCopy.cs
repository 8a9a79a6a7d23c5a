/*
 * Contract for an edit that can be executed, undone and committed.
 */
namespace SELVEREN.Aspect.Desktop.ArcGIS.Editing
{
	public interface IEdit
	{
		bool Committed { get; }


		void Commit();


		void Execute();


		void Undo();
	}
}
