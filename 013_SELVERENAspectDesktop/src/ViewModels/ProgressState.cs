/*
 * Progress stages for downloading, copying, canceling, synchronizing, completion and error.
 */
namespace SELVEREN.Aspect.Desktop.ViewModels
{
	public enum ProgressState
	{
		Downloading,
		Copying,
		Canceling,
		Canceled,
		CreationComplete,
		Synchronizing,
		Synchronized,
		Error,
	}
}
