/*
 * Sync state of an item: synchronized, an update available for one or both sides, or error.
 */
namespace SELVEREN.Aspect.Desktop.ViewModels
{
	public enum SynchableItemSyncState
	{
		Synchronized,
		UpdateAvailableForDesktop,
		UpdateAvailableForMobile,
		UpdateAvailableForBoth,
		Error,
	}
}
