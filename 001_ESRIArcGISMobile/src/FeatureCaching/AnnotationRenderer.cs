using ESRI.ArcGIS.Mobile.CoreApi;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
	/// <summary>
	/// Represents information about a Annotation (Onglyph) renderer.
	/// </summary>
	public sealed class AnnotationRenderer : FeatureRenderer
	{
		/// <summary>
		/// Adds nothing to the base renderer; it only gives annotation renderers their own type.
		/// </summary>
		internal AnnotationRenderer(FeatureSourceSchema featureSourceSchema, RendererSchemaHandle rendererSchemaHandle) : base(featureSourceSchema, rendererSchemaHandle)
		{
		}
	}
}
