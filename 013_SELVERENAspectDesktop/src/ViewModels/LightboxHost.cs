/*
 * Hosts a lightbox can appear in: Generic, ProjectViewWindow or ManageCatalogsWindow.
 */
namespace SELVEREN.Aspect.Desktop.ViewModels
{
	public enum LightboxHost
	{
		Generic,
		ProjectViewWindow,
		ManageCatalogsWindow,
	}
}
