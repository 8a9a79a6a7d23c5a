/*
 * Lets an object report, undo or accept its changes since it was last clean.
 */
namespace SELVEREN.Aspect.Features.Attributes
{
    internal interface IRevertable
    {
        bool IsDirty { get; }

        void Revert();

        void MakeClean();
    }
}
