/*
 * Load states of a synchable item, including in-use, error and update-required cases.
 */
namespace SELVEREN.Aspect.Desktop.ViewModels
{
	public enum SynchableItemLoadState
	{
		Loading,
		Loaded,
		Synchronizing,
		Opening,
		Repairing,
		Error,
		InUse,
		DesktopUpdateRequired,
		MobileUpdateRequired,
	}
}
