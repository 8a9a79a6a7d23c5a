/*
 * Icon sizes named I16 through I128 in ascending order.
 */
namespace SELVEREN.Aspect.Desktop.ViewResources
{
	public enum IconSize
	{
		I16,
		I20,
		I24,
		I32,
		I40,
		I48,
		I64,
		I128,
	}
}
