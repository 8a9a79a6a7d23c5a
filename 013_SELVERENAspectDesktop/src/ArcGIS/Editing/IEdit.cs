/*
 * Contract for an edit: execute, undo, commit, and report committed state.
 */
namespace SELVEREN.Aspect.Desktop.ArcGIS.Editing
{
    public interface IEdit
    {
        void Execute();
        void Undo();
        void Commit();
        bool Committed { get; }
    }
}
