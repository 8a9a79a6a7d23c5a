using System;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
	/// <summary>
	/// This type provides annotation information related to <see cref="FeatureLayer"/>
	/// </summary>
	public class AnnotationLayer : FeatureLayer
	{
		/// <summary>
		/// Built only inside the library from a cache and a native handle; all behaviour comes from
		/// FeatureLayer.
		/// </summary>
		internal AnnotationLayer(MobileCache mobileCache, IntPtr nativeHandle) : base(mobileCache, nativeHandle)
		{ }
	}
}
