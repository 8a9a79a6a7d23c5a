/*
 * A filter node editing one attribute, an operand and a value.
 */
using SELVEREN.Aspect.Features.Attributes;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
	public interface IEditableAttributeFilter : IFilterNode
	{
		FeatureAttribute Attribute { get; set; }
		object Operand { get; set; }
		object Value { get; set; }
	}
}
