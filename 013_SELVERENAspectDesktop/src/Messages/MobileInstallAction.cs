/*
 * Install actions with fixed numeric values: Deploy 0, ChangeSerial 1.
 */
namespace SELVEREN.Aspect.Desktop.Messages
{
	public enum MobileInstallAction
	{
		Deploy = 0,
		ChangeSerial = 1,
	}
}
