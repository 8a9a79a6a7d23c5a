/*
 * Layer contract exposing a settable attribute filter and its layer key.
 */
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Projects;

namespace SELVEREN.Aspect.Desktop.ArcGIS
{
	public interface IFilterableLayer
	{
		IAttributeFilter Filter { get; set; }
		LayerKey LayerKey { get; }
	}
}
