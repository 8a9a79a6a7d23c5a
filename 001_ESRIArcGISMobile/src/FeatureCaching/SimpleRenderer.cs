using ESRI.ArcGIS.Mobile.CoreApi;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
	/// <summary>
	/// Represents a renderer that renders all features in the same way. All features have the same <seealso cref="Symbol"/>
	/// and the same <seealso cref="Label"/>.
	/// </summary>
	public class SimpleRenderer : FeatureRenderer
	{
		/// <summary>
		/// Created only inside the library. It adds nothing to FeatureRenderer, so all rendering
		/// behavior comes from the base class.
		/// </summary>
		internal SimpleRenderer(FeatureSourceSchema featureSourceSchema, RendererSchemaHandle rendererSchemaHandle)
			: base(featureSourceSchema, rendererSchemaHandle)
		{
		}
	}
}
