/*
 * Where an item is deleted: on mobile, desktop or both.
 */
namespace SELVEREN.Aspect.Desktop.Synchronization
{
	public enum ItemDelete
	{
		Mobile,
		Desktop,
		Both,
	}
}
