/*
 * Declares a ProjectExtension that overrides the protected internal lifecycle hooks Initialize,
 * OnOwnerInitialized and Uninitialize.
 */
namespace ESRI.ArcGIS.Mobile.Client.Extensions.DataSourceManager
{
	public class DataSourceManagerExtension : ProjectExtension
	{
		public DataSourceManagerExtension()
		{
		}

		protected internal override void Initialize()
		{
		}

		protected internal override void OnOwnerInitialized()
		{
		}

		protected internal override void Uninitialize()
		{
		}
	}
}
