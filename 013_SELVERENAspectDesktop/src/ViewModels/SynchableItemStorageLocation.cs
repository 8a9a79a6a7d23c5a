/*
 * Where a synchable item is stored: desktop, mobile or both.
 */
namespace SELVEREN.Aspect.Desktop.ViewModels
{
	public enum SynchableItemStorageLocation
	{
		Desktop,
		Mobile,
		Both,
	}
}
